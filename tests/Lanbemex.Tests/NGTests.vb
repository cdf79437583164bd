Imports dllLanbemex
Imports NGTables = dllLanbemex.clsLanbemex.NGTables

''' <summary>Part 005's MRP tables, read from MariaDB on this machine loaded with stubs/ng.sql.</summary>
Public Class NGTests
    ''' <summary>
    ''' Connection to a local database named ng. The values the assertions expect come from the rows
    ''' loaded there.
    ''' </summary>
    Private Const ConnStr As String = "server=localhost;port=3306;user=mrp;password=mrp;database=ng;SslMode=Disabled;"
    Private ReadOnly lan As New clsLanbemex()

    ''' <summary>
    ''' Runs a test on a thread of its own: the runner's threads may carry a completed ambient
    ''' TransactionScope, which MySqlConnection.Open reads and fails on.
    ''' </summary>
    Private Shared Sub OnOwnThread(test As Action)
        ' The worker writes failure, and this thread reads it only after Join, which makes the
        ' worker's write visible here.
        Dim failure As Exception = Nothing
        Dim worker As New Threading.Thread(Sub()
                                               Try
                                                   test()
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                           End Sub)
        worker.Start()
        worker.Join()
        ' The original exception becomes the inner exception so its stack trace is kept, while the
        ' runner reports its message.
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    <Fact>
    Public Sub TablesAreRenamedToTheLanbemexColumns()
        ' Each test body runs inside OnOwnThread so the database connection opens on a thread with
        ' no ambient transaction from the runner.
        OnOwnThread(
            Sub()
                ' Source columns come back under new names such as ragsoc1, so callers read every
                ' table through the same column names.
                Dim clienti As DataTable = lan.GetTableFromNG(NGTables.Clienti, ConnStr)
                Assert.Equal({"Rossi Srl", "Bianchi Spa"}, clienti.Rows.Cast(Of DataRow)().Select(Function(row) row("ragsoc1")))

                ' Anno and Mese filter by year and month, and for the fifth month only one report
                ' remains.
                Dim rapportini As DataTable = lan.GetTableFromNG(NGTables.Rapportini, ConnStr, Anno:=2024, Mese:=5)
                Assert.Equal(1, rapportini.Rows.Count)
                Dim r As DataRow = rapportini.Rows(0)
                Assert.Equal(101L, r("idsubcliente"))
                Assert.Equal("01234567890", r("partitaiva"))
                Assert.Equal(#5/14/2024#, r("data"))
                ' Hours and minutes come back as separate columns, for example 2 and 30 for two
                ' and a half hours.
                Assert.Equal({2, 30}, {r("ore"), r("min")})
                Assert.Equal(45.0, r("tariffa"))
                Assert.Equal(False, r("urgenza"))

                Dim materiale As DataTable = lan.GetTableFromNG(NGTables.Materiali, ConnStr)
                Assert.Equal(85.5, materiale.Rows(0)("importo"))
                Assert.Equal("Rossi Srl", materiale.Rows(0)("ragsoc1"))
                ' Filtering materials by month changes which row comes first. The row for the
                ' sixth month belongs to the second customer and carries that customer's VAT
                ' number.
                materiale = lan.GetTableFromNG(NGTables.Materiali, ConnStr, Anno:=2024, Mese:=6)
                Assert.Equal(1, materiale.Rows.Count)
                Assert.Equal({"Olio idraulico", "Bianchi Spa", "09876543210"}, {materiale.Rows(0)("materiale"), materiale.Rows(0)("ragsoc1"), materiale.Rows(0)("partitaiva")})
                Assert.Equal(12.0, materiale.Rows(0)("importo"))

                ' Mese can be given without Anno, and here it leaves one fee row. Its missing end
                ' date comes back as DBNull.
                Dim canoni As DataTable = lan.GetTableFromNG(NGTables.Canoni, ConnStr, Mese:=7)
                Assert.Equal(1, canoni.Rows.Count)
                Dim c As DataRow = canoni.Rows(0)
                Assert.Equal({"Rossi Srl", "01234567890"}, {c("ragsoc1"), c("partitaiva")})
                Assert.Equal(300.0, c("rata"))
                Assert.Equal(#1/31/2024#, c("dtini"))
                Assert.Equal(DBNull.Value, c("dtend"))
                ' With no filters every fee row is returned, and Select picks the row with id 2 to
                ' check its end date.
                Assert.Equal(#2/28/2025#, lan.GetTableFromNG(NGTables.Canoni, ConnStr).Select("id=2")(0)("dtend"))
            End Sub)
    End Sub

    <Fact>
    Public Sub RecordsetHoldsTheSameRows()
        OnOwnThread(
            Sub()
                ' The recordset holds the same rows as the DataTable form, so filtering by year
                ' alone gives both reports.
                Dim rs As ADODB.Recordset = lan.GetADORSetFromNG(NGTables.Rapportini, ConnStr, Anno:=2024)
                Assert.Equal(2, rs.RecordCount)
                rs.MoveFirst()
                Assert.Equal("Rossi Srl", rs.Fields("ragsoc1").Value)
                Assert.Equal(#5/14/2024#, rs.Fields("data").Value)
                Dim canoni As ADODB.Recordset = lan.GetADORSetFromNG(NGTables.Canoni, ConnStr)
                Assert.Equal(2, canoni.RecordCount)
                ' The fee recordset has one column per month, named "01" to "12". On the current
                ' row, months 1 and 7 hold 1 and the rest hold 0.
                Assert.Equal({1, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0}, Enumerable.Range(1, 12).Select(Function(m) CInt(canoni.Fields(m.ToString("00")).Value)))
            End Sub)
    End Sub

    <Fact>
    Public Sub CustomQueries()
        OnOwnThread(
            Sub()
                Dim vError As String = Nothing
                ' NGTables.None runs the given SQL as written, under the table name passed, with
                ' no renaming.
                Dim free As DataTable = lan.GetTableFromNG(NGTables.None, ConnStr, "mia", "SELECT nominativo FROM ClientiMrp WHERE idsubcliente=102", vError:=vError)
                Assert.Equal("Bianchi Spa", free.Rows(0)(0))
                Assert.Equal(1, lan.OpenQuery_MySQLDtReader(ConnStr, "SELECT * FROM MaterialeMrp WHERE nserie IS NULL", "m", vError).Rows.Count)
                ' Passing SQL together with a predefined table is refused: the result is Nothing
                ' and vError starts with ATTENZIONE.
                Assert.Null(lan.GetTableFromNG(NGTables.Clienti, ConnStr, SQL:="SELECT nominativo FROM ClientiMrp", vError:=vError))
                Assert.StartsWith("ATTENZIONE", vError)
                ' A query on a missing table gives an empty table and names that table in vError.
                Assert.Equal(0, lan.OpenQuery_MySQLDtReader(ConnStr, "SELECT * FROM Nessuna", "m", vError).Rows.Count)
                Assert.Contains("Nessuna", vError)
            End Sub)
    End Sub

    <Fact>
    Public Sub NothingListeningGivesAnEmptyTable()
        OnOwnThread(
            Sub()
                Dim vError As String = Nothing
                ' Nothing listens on port 1, so the connection fails. The result is still an empty
                ' table, with the error in vError.
                Assert.Equal(0, lan.GetTableFromNG(NGTables.Clienti, "server=127.0.0.1;port=1;user=mrp;password=mrp;database=ng;SslMode=Disabled;", vError:=vError).Rows.Count)
                Assert.NotEqual("", vError)
            End Sub)
    End Sub

End Class
