-- Stand-in for the MRP's ("NG") MySQL database that part 005 reads in GetTableFromNG: the four
-- tables with the columns the code reads, a few rows, and the user the tests connect as.
CREATE DATABASE IF NOT EXISTS ng;
CREATE USER IF NOT EXISTS 'mrp'@'localhost' IDENTIFIED BY 'mrp';
GRANT SELECT ON ng.* TO 'mrp'@'localhost';
USE ng;

DROP TABLE IF EXISTS ClientiMrp, CanoniMRP, RapportiniMrp, MaterialeMrp;

CREATE TABLE ClientiMrp (
  idsubcliente INT PRIMARY KEY,
  nominativo VARCHAR(100),
  piva VARCHAR(20)
);
INSERT INTO ClientiMrp VALUES (101, 'Rossi Srl', '01234567890'), (102, 'Bianchi Spa', '09876543210');

-- meseoff and annooff hold the text NULL while a contract runs.
CREATE TABLE CanoniMRP (
  id INT PRIMARY KEY,
  riferimentocliente INT,
  cliente VARCHAR(100),
  servizio VARCHAR(100),
  importoannuounitario DOUBLE,
  quantita INT,
  mesein VARCHAR(4),
  annoin VARCHAR(4),
  meseoff VARCHAR(4),
  annooff VARCHAR(4),
  unatantum DOUBLE,
  importorata DOUBLE,
  rateanno INT,
  `01` TINYINT UNSIGNED, `02` TINYINT UNSIGNED, `03` TINYINT UNSIGNED, `04` TINYINT UNSIGNED, `05` TINYINT UNSIGNED, `06` TINYINT UNSIGNED,
  `07` TINYINT UNSIGNED, `08` TINYINT UNSIGNED, `09` TINYINT UNSIGNED, `10` TINYINT UNSIGNED, `11` TINYINT UNSIGNED, `12` TINYINT UNSIGNED
);
INSERT INTO CanoniMRP VALUES
  (1, 101, 'Rossi Srl', 'Assistenza laser', 1200, 2, '1', '2024', 'NULL', 'NULL', 150, 600, 2, 1,0,0,0,0,0,1,0,0,0,0,0),
  (2, 102, 'Bianchi Spa', 'Manutenzione pressa', 800, 1, '3', '2023', '2', '2025', 0, 200, 4, 0,0,1,0,0,1,0,0,1,0,0,1);

CREATE TABLE RapportiniMrp (
  numrapportino INT PRIMARY KEY,
  riferimentocliente INT,
  nominativo VARCHAR(100),
  pivacliente VARCHAR(20),
  giorno VARCHAR(2),
  mese VARCHAR(2),
  anno VARCHAR(4),
  entrata1 VARCHAR(5),
  uscita1 VARCHAR(5),
  totore VARCHAR(8),
  taroraria VARCHAR(10),
  iva VARCHAR(4),
  conteggio VARCHAR(10),
  tecnico VARCHAR(50),
  urgenza VARCHAR(2),
  oggetto VARCHAR(100),
  intervento VARCHAR(1000)
);
INSERT INTO RapportiniMrp VALUES
  (501, 101, 'Rossi Srl', ' 01234567890 ', '14', '05', '2024', '08:00', '10:30', '2.50', '45.00', '22', 'ore', 'Verdi', 'no', 'Laser fermo', 'Sostituita lente'),
  (502, 102, 'Bianchi Spa', '09876543210', '03', '06', '2024', '14:00', '15:00', '1.00', '50.00', '22', 'ore', 'Neri', 'si', 'Pressa', 'Taratura');

CREATE TABLE MaterialeMrp (
  id INT PRIMARY KEY,
  numrapportino INT,
  materiale VARCHAR(100),
  quantita DOUBLE,
  importounitario DOUBLE,
  nserie VARCHAR(30),
  nominativo VARCHAR(100),
  pivacliente VARCHAR(20)
);
INSERT INTO MaterialeMrp VALUES
  (1, 501, 'Lente 5"', 1, 85.50, 'LN-001', 'Rossi Srl', '01234567890'),
  (2, 502, 'Olio idraulico', 4, 12.00, NULL, 'Bianchi Spa', '09876543210');
