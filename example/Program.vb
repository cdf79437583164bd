' The ERP host's part: one short use of each part, run against the stand-ins of stubs/Hosts.
Imports dllMZ4Lanbemex.ServiceReference1
Imports dllLanbemexLic.net.mimeza.server
Imports dllHypCut
Imports SMRemoteCom

Module Program

    Sub Main()
        ' 001: a channel to the shipment service moves a pack into a shipment, then advances it.
        Dim sator As ILanbemex2Sator = New ChannelFactory(Of ILanbemex2Sator)(New BasicHttpBinding(),
            New EndpointAddress("http://localhost:8091/Lanbemex2Sator/")).CreateChannel()
        Dim shipment As String = "SP" & Now.ToString("HHmmss")
        Console.WriteLine("001 LanbemexMovePack: " & sator.LanbemexMovePack("example", "PK1", shipment))
        Console.WriteLine("001 LanbemexAvanzaSped: " & sator.LanbemexAvanzaSped("example", shipment))
        Console.WriteLine("001 SyncroMaga: " & sator.SyncroMaga("example"))

        ' 002: the licence server, at the part's own default address.
        Dim lic As New Service1()
        Console.WriteLine("002 TestPassword: " & lic.TestPassword("PID", "password"))
        Console.WriteLine("002 GetLanbemexLic: """ & lic.GetLanbemexLic("pi", "ll") & """ (refused)")

        ' 003: ctrlInd40 adds a laser to the Industry 4.0 job service, lists the lasers, removes it.
        ' This thread runs no message loop, so the controls must not install a WinForms context on it.
        Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        Dim ind40 As New dllCRM.ctrlInd40()
        Console.WriteLine("003 AddLaser: " & ind40.AddLaser(1, "Laser1", "127.0.0.1", IO.Path.GetTempPath(), 8080, 30))
        Dim lasers As ADODB.Recordset = ind40.GetLasers()
        While Not lasers.EOF
            Console.WriteLine("003 laser: " & lasers.Fields("IDMachine").Value & " " & lasers.Fields("Name").Value & " " & lasers.Fields("IPAddress").Value)
            lasers.MoveNext()
        End While

        ' 003: the statistics of a job's .ldo log, computed by GetFileData, and the report written.
        Dim jobFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "lanbemex-example")
        IO.Directory.CreateDirectory(jobFolder)
        IO.File.WriteAllText(IO.Path.Combine(jobFolder, "part1.nc"), "G01 X10 Y10")
        IO.File.WriteAllLines(IO.Path.Combine(jobFolder, "part1.ldo"), {
            "{""MachineType"":""Penta"",""MachineName"":""Laser1"",""CurrentProgram"":""part1.nc"",""DateTime"":""10/05/2024 08:00:00"",""MachineStatus"":70,""ProgramStatus"":2,""LaserStatus"":2,""LaserPower"":2000,""GasPressure"":10}",
            "{""DateTime"":""10/05/2024 08:01:40"",""LaserPower"":2600}",
            "{""DateTime"":""10/05/2024 08:02:30"",""MachineStatus"":100}",
            "{""DateTime"":""10/05/2024 08:02:40""}"})
        Dim sent As String = ind40.SendFileJob(IO.Path.Combine(jobFolder, "part1.nc"), 1, "erp", 0, True, "127.0.0.1")
        Dim stat As ADODB.Recordset = ind40.GetFileData(1, CShort(sent.Split("#"c)(1)), "part1.nc", jobFolder)
        Console.WriteLine("003 GetFileData OK: " & stat.Fields("OK").Value)
        Console.WriteLine(IO.File.ReadAllText(IO.Path.Combine(jobFolder, "part1.txt")))
        Console.WriteLine("003 RemoveLaser: " & ind40.RemoveLaser(1))

        ' 003: ctrlCRM reads a customer's contracts and the items to invoice from the CRM web API.
        Dim crm As New dllCRM.ctrlCRM()
        Console.WriteLine("003 GetContracts 001000042: " & crm.GetContracts("http://localhost:9941/crm/", "001000042"))
        Dim items As ADODB.Recordset = crm.GetCRM4Fatt("http://localhost:9941/crm/")
        items.MoveFirst()
        While Not items.EOF
            Console.WriteLine("003 GetCRM4Fatt: " & items.Fields("TAnag").Value & "/" & items.Fields("CAnag").Value & " " & items.Fields("DArt").Value & " " &
                              items.Fields("Qta").Value & " " & items.Fields("um").Value & " x " & items.Fields("Costo").Value)
            items.MoveNext()
        End While

        ' 004: a one-line invoice written as FatturaPA XML, loaded back and read as a recordset.
        Dim fe As New dllFE.dllFE()
        Dim body As New dllFE.FatturaElettronicaBody With {.DatiGenerali = New dllFE.DatiGenerali With {.DatiGeneraliDocumento = New dllFE.DatiGeneraliDocumento With {
            .TipoDocumento = "TD01", .Divisa = "EUR", .Data = Today.ToString("yyyy-MM-dd"), .Numero = "1", .ImportoTotaleDocumento = "122.00"}},
            .DatiBeniServizi = New dllFE.DatiBeniServizi()}
        fe.AddDettaglioLinee2DatiBeniServizi(body.DatiBeniServizi, New dllFE.DettaglioLinee With {.NumeroLinea = "1", .Descrizione = "Taglio laser lamiera S235 sp. 3",
            .Quantita = "10.00", .PrezzoUnitario = "10.00", .PrezzoTotale = "100.00", .AliquotaIVA = "22.00"})
        fe.AddDatiRiepilogo2DatiBeniServizi(body.DatiBeniServizi, New dllFE.DatiRiepilogo With {.AliquotaIVA = "22.00", .ImponibileImporto = "100.00", .Imposta = "22.00", .EsigibilitaIVA = "I"})
        Dim xml As String = IO.Path.Combine(IO.Path.GetTempPath(), "IT01234567890_00001.xml")
        fe.WriteFatturaPE(xml, New dllFE.FatturaElettronica With {.FatturaElettronicaBody = body, .FatturaElettronicaHeader = New dllFE.FatturaElettronicaHeader With {
            .DatiTrasmissione = New dllFE.DatiTrasmissione With {.ProgressivoInvio = "00001", .FormatoTrasmissione = "FPR12", .CodiceDestinatario = "0000000"}}})
        Dim invoiceLines As ADODB.Recordset = fe.GetDettaglioFE(fe.LoadFE(xml), 1)
        While Not invoiceLines.EOF
            Console.WriteLine("004 line " & invoiceLines.Fields("Riga").Value & ": " & invoiceLines.Fields("Descr").Value & " " & invoiceLines.Fields("Qta").Value & " x " & invoiceLines.Fields("PzUn").Value & " = " & invoiceLines.Fields("PzTot").Value)
            invoiceLines.MoveNext()
        End While

        ' 005: a text compressed and back; a file packed into JSON and unpacked again.
        Dim lan As New dllLanbemex.clsLanbemex()
        Dim packed As String = lan.Compress("Lamiera S235 sp. 3 mm, 10 pezzi, taglio laser")
        Console.WriteLine("005 Compress: " & packed & " -> DeCompress: " & lan.DeCompress(packed))
        Dim packFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "lanbemex-example")
        IO.File.WriteAllText(IO.Path.Combine(packFolder, "nota.txt"), "Consegna entro venerdi 12")
        lan.FileConv2Json(IO.Path.Combine(packFolder, "nota.txt"), packFolder, "nota.json", False, dllLanbemex.clsLanbemex.EncodeMode.UTF8)
        IO.Directory.CreateDirectory(IO.Path.Combine(packFolder, "out"))
        Console.WriteLine("005 FileJson2TextFile: " & lan.FileJson2TextFile(IO.Path.Combine(packFolder, "nota.json"), IO.Path.Combine(packFolder, "out"), "", False) &
                          " -> " & IO.File.ReadAllText(IO.Path.Combine(packFolder, "out", "nota.txt")))

        ' 005: one label filled from JSON and sent to the Zebra printer.
        Dim template As String = IO.Path.Combine(packFolder, "etichetta.zpl")
        IO.File.WriteAllText(template, "^XA" & vbCrLf & "^FO50,50^FDCodice <%CODICE%>^FS" & vbCrLf & "^FO50,100^FDPezzi <%QTA%>^FS" & vbCrLf & "^XZ")
        Console.WriteLine("005 clsZebra.PrintLabel: " & New dllLanbemex.clsZebra().PrintLabel("127.0.0.1", template, "{""CODICE"":""LAM-01"",""QTA"":""12""}"))
        ' The host's configuration (App.config) points the part's InternetTimeSite at the date web site.
        Console.WriteLine("005 GetInternetDate: " & lan.GetInternetDate().ToString("dd/MM/yyyy") & ", GetInternetTime: " & lan.GetInternetTime().ToString("HH:mm:ss") & " (UTC)")

        ' 006: the HCService at its fixed address keeps a laser, then takes a nesting file for it.
        Dim hc As New clsHypCut()
        Console.WriteLine("006 SaveLaserData: " & hc.SaveLaserData(1, "Laser1", "127.0.0.1", "/lasers/1", "", "ERP", "", ""))
        Console.WriteLine("006 GetRestPath: " & hc.GetRestPath(1))
        Dim vError As String = ""
        Console.WriteLine("006 SendNestingFile: " & hc.SendNestingFile(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("G01 X10 Y10")), "sheet1.nc", "/lasers/1", "127.0.0.1", "", vError) & " " & vError)

        ' 007: a CommandHandler on the laser machine reads the sheets plan and loads a program.
        Dim laser As New CommandHandler()
        Console.WriteLine("007 Connect: " & laser.Connect("127.0.0.1", 9950, 2000))
        For Each sheet As SheetInfo In laser.GetSheetsPlan().NextSheets
            Console.WriteLine("007 next sheet: " & sheet.ProgramName & " " & sheet.MaterialId & " " & sheet.Thickness & " mm")
        Next
        Dim programPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "example.nc")
        IO.File.WriteAllText(programPath, "G01 X10 Y10")
        laser.BeginLoadProgram(programPath)
        Dim waited As Integer = 0
        While laser.LoadingStatus = LoadingStatusType.None AndAlso waited < 5000
            Threading.Thread.Sleep(50)
            waited += 50
        End While
        Console.WriteLine("007 LoadingStatus: " & laser.LoadingStatus.ToString() & ", current program " & laser.Status.CurrentProgram)
        laser.Disconnect()
    End Sub

End Module
