' The ERP host's part: one short use of each part, run against the stand-ins of stubs/Hosts.
Imports dllMZ4Lanbemex.ServiceReference1
Imports dllLanbemexLic.net.mimeza.server
Imports dllHypCut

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

        ' 006: the HCService at its fixed address keeps a laser, then takes a nesting file for it.
        Dim hc As New clsHypCut()
        Console.WriteLine("006 SaveLaserData: " & hc.SaveLaserData(1, "Laser1", "127.0.0.1", "/lasers/1", "", "ERP", "", ""))
        Console.WriteLine("006 GetRestPath: " & hc.GetRestPath(1))
        Dim vError As String = ""
        Console.WriteLine("006 SendNestingFile: " & hc.SendNestingFile(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("G01 X10 Y10")), "sheet1.nc", "/lasers/1", "127.0.0.1", "", vError) & " " & vError)
    End Sub

End Module
