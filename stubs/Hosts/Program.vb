' Stand-in hosts: starts every stand-in server of this repository on loopback and runs until
' stopped. Each stand-in's own file says what it stands in for.
Module Program

    ''' <summary>Opens a BasicHttpBinding service host for one stand-in at the given address.</summary>
    Public Function OpenHost(service As Object, contract As Type, address As String) As ServiceHost
        Dim host As New ServiceHost(service, New Uri(address))
        ' Calls are served on the host's own threads, whatever thread opened it.
        host.Description.Behaviors.Find(Of ServiceBehaviorAttribute)().UseSynchronizationContext = False
        host.AddServiceEndpoint(contract, New BasicHttpBinding() With {.MaxReceivedMessageSize = Integer.MaxValue}, "")
        host.Open()
        Return host
    End Function

    ''' <summary>
    ''' Serves url on a thread of its own until the listener returned is closed: answer gets each
    ''' request's body and the response (for its headers and status), and what it returns is sent back
    ''' as UTF-8.
    ''' </summary>
    Public Function ServeHttp(url As String, answer As Func(Of String, Net.HttpListenerResponse, String)) As Net.HttpListener
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim serve As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim context As Net.HttpListenerContext = listener.GetContext()
                        Dim reply As Byte() = Text.Encoding.UTF8.GetBytes(answer(New IO.StreamReader(context.Request.InputStream).ReadToEnd(), context.Response))
                        context.Response.ContentLength64 = reply.Length
                        context.Response.OutputStream.Write(reply, 0, reply.Length)
                        context.Response.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        serve.Start()
        Return listener
    End Function

    Sub Main()
        Console.WriteLine("licence server    " & LicenceServer.Start(LicenceServer.DefaultAddress).BaseAddresses(0).ToString())
        Console.WriteLine("shipment service  " & ShipmentService.Start(ShipmentService.DefaultAddress).BaseAddresses(0).ToString())
        Console.WriteLine("HCService         " & HCService.Start(HCService.DefaultAddress).BaseAddresses(0).ToString())
        Console.WriteLine("job service       " & JobService.Start(JobService.DefaultAddress).BaseAddresses(0).ToString())
        CrmApi.Start(CrmApi.DefaultUrl).Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "crm.json"))
        Console.WriteLine("CRM web API       " & CrmApi.DefaultUrl & " (with crm.json)")
        Console.WriteLine("Zebra printer     127.0.0.1:" & ZebraPrinter.DefaultPort & " (labels in " & ZebraPrinter.Start(ZebraPrinter.DefaultPort).Folder & ")")
        LabelPrintService.Start(LabelPrintService.DefaultSoapAddress, LabelPrintService.DefaultPostUrl)
        Console.WriteLine("label print       " & LabelPrintService.DefaultSoapAddress & " (SOAP), " & LabelPrintService.DefaultPostUrl & " (POST)")
        DateSite.Start(DateSite.DefaultUrl)
        Console.WriteLine("date web site     " & DateSite.DefaultUrl)
        Dim laserLog As String = IO.Path.Combine(IO.Path.GetTempPath(), "laser-machine.log")
        LaserMachine.Start(LaserMachine.DefaultPort, New IO.StreamWriter(laserLog, True))
        Console.WriteLine("laser machine     127.0.0.1:" & LaserMachine.DefaultPort & " (log in " & laserLog & ")")
        Console.WriteLine("stand-ins running; stop with Ctrl+C")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
