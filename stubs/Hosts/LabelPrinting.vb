' Stand-ins for label printing, used by part 005: a Zebra printer on raw TCP (clsZebra) that keeps
' every label it receives, one file a connection in a folder of its own; and the label print web
' service, both its ZebraWcf SOAP operations (clsLanbemex.PrintLabel2) and the plain HTTP POST of
' clsLanbemex.PrintLabel, each decoding what it receives and keeping it as a printed label.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class ZebraPrinter

    Public Const DefaultPort As Integer = 6101

    ''' <summary>The folder holding one label-N.zpl file for each connection received.</summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zebra-printer-" & Guid.NewGuid().ToString("N"))
    Private listener As TcpListener
    Private count As Integer

    Public Shared Function Start(port As Integer) As ZebraPrinter
        Dim printer As New ZebraPrinter()
        Directory.CreateDirectory(printer.Folder)
        printer.listener = New TcpListener(IPAddress.Loopback, port)
        printer.listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Try
                    Do
                        Using client As TcpClient = printer.listener.AcceptTcpClient(), received As New MemoryStream()
                            client.GetStream().CopyTo(received)
                            File.WriteAllBytes(Path.Combine(printer.Folder, "label-" & (printer.count + 1) & ".zpl"), received.ToArray())
                            printer.count += 1
                        End Using
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
        Return printer
    End Function

    ''' <summary>The labels received so far, in order.</summary>
    Public Function Labels() As String()
        Return Enumerable.Range(1, count).Select(Function(n) File.ReadAllText(Path.Combine(Folder, "label-" & n & ".zpl"))).ToArray()
    End Function

    Public Sub [Stop]()
        listener.Stop()
    End Sub

End Class

<ServiceContract(Namespace:="http://tempuri.org/"), XmlSerializerFormat>
Public Interface IZebraWcf
    <OperationContract(Action:="http://tempuri.org/IZebraWcf/PrintData")>
    Function PrintData(data As Byte()) As String
    <OperationContract(Action:="http://tempuri.org/IZebraWcf/PrintLabel")>
    Function PrintLabel(data As String) As String
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class LabelPrintService
    Implements IZebraWcf

    Public Const DefaultSoapAddress As String = "http://localhost:8093/ZebraWcf/"
    Public Const DefaultPostUrl As String = "http://localhost:8094/print/"

    ''' <summary>The ZPL of every label printed, in order.</summary>
    Public ReadOnly Printed As New List(Of String)
    Private host As ServiceHost
    Private listener As HttpListener

    Public Shared Function Start(soapAddress As String, postUrl As String) As LabelPrintService
        Dim service As New LabelPrintService()
        service.host = OpenHost(service, GetType(IZebraWcf), soapAddress)
        service.listener = ServeHttp(postUrl, Function(body, response) service.Keep(FromBase64(FromBase64(body))))
        Return service
    End Function

    Public Sub [Stop]()
        host.Close()
        listener.Close()
    End Sub

    Private Shared Function FromBase64(text As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(text))
    End Function

    Private Function Keep(zpl As String) As String
        SyncLock Printed
            Printed.Add(zpl)
            Return "Printed label " & Printed.Count
        End SyncLock
    End Function

    ''' <summary>data is the UTF-8 bytes of the label's ZPL in Base64.</summary>
    Public Function PrintData(data As Byte()) As String Implements IZebraWcf.PrintData
        Return Keep(FromBase64(Encoding.UTF8.GetString(data)))
    End Function

    ''' <summary>data is the label's ZPL in Base64.</summary>
    Public Function PrintLabel(data As String) As String Implements IZebraWcf.PrintLabel
        Return Keep(FromBase64(data))
    End Function

End Class
