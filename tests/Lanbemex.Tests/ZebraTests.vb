Imports System.IO
Imports dllLanbemex

''' <summary>Part 005's label printing against the printer and print-service stand-ins, on ports of their own.</summary>
Public Class ZebraTests
    Implements IClassFixture(Of ZebraTests.Stands)

    Private Const PrinterPort As Short = 16101
    Private Const SoapAddress As String = "http://localhost:18093/ZebraWcf/"
    Private Const PostUrl As String = "http://localhost:18094/print/"

    Public Class Stands
        Implements IDisposable
        Public ReadOnly Printer As ZebraPrinter = ZebraPrinter.Start(PrinterPort)
        Public ReadOnly Service As LabelPrintService = LabelPrintService.Start(SoapAddress, PostUrl)
        Public Sub Dispose() Implements IDisposable.Dispose
            Printer.Stop()
            Service.Stop()
        End Sub
    End Class

    Private ReadOnly standIns As Stands
    Private ReadOnly zebra As New clsZebra()
    Private ReadOnly template As String = Path.Combine(Ind40Tests.TempFolder(), "label.zpl")
    Private Const Params As String = "{""CODICE"":""LAM-01"",""QTA"":""12""}"

    Public Sub New(fixture As Stands)
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        standIns = fixture
        File.WriteAllText(template, "^XA" & vbCrLf & "^FO50,50^FDCodice <%CODICE%>^FS" & vbCrLf & "^FO50,100^FDPezzi <%QTA%>^FS" & vbCrLf & "^FX IMAGE" & vbCrLf & "^XZ")
    End Sub

    ''' <summary>Waits for the printer stand-in to hold count labels.</summary>
    Private Function PrinterLabels(count As Integer) As String()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While standIns.Printer.Labels().Length < count AndAlso watch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        End While
        Return standIns.Printer.Labels()
    End Function

    ''' <summary>
    ''' Only without a picture: libgdiplus gives every new Bitmap a resolution of 0 dpi, so the image
    ''' scaling of GetImageForZplNew overflows here.
    ''' </summary>
    <Fact>
    Public Sub TemplateIsFilledFromJson()
        Assert.Equal("^XA" & vbCrLf & "^FO50,50^FDCodice LAM-01^FS" & vbCrLf & "^FO50,100^FDPezzi 12^FS" & vbCrLf & "^FX IMAGE" & vbCrLf & "^XZ", zebra.GetZPLLabel(template, Params))
        Assert.Equal("^XA" & vbCrLf & "^FO50,50^FDCodice LAM-01^FS" & vbCrLf & "^FX IMAGE" & vbCrLf & "^XZ", zebra.GetZPLLabel(template, "{""CODICE"":""LAM-01""}"))
    End Sub

    <Fact>
    Public Sub LabelsReachThePrinter()
        Dim before As Integer = standIns.Printer.Labels().Length
        Assert.Equal("OK", zebra.PrintLabel("127.0.0.1", template, Params, "", 0, 0, 0, 0, False, PrinterPort))
        Assert.Equal(zebra.GetZPLLabel(template, Params), PrinterLabels(before + 1)(before))
        Assert.Equal("OK", zebra.PrintLabelOld("127.0.0.1", template, Params, "", 0, 0, False, PrinterPort))
        Assert.Equal(vbCrLf.Substring(2) & zebra.GetZPLLabel(template, Params), PrinterLabels(before + 2)(before + 1))
        zebra.PrintLabel107("127.0.0.1", "{""CLIENTE"":""Rossi Srl"",""BARCODE"":""8001234""}", "", 0, 0, False, PrinterPort)
        Dim label107 As String = PrinterLabels(before + 3)(before + 2)
        Assert.StartsWith("^XA", label107)
        Assert.Contains("Rossi Srl", label107)
        Assert.Contains("8001234", label107)
        Assert.DoesNotContain("<%", label107)
        Assert.NotEqual("OK", zebra.PrintLabel("127.0.0.1", template, Params, "", 0, 0, 0, 0, False, 1))
    End Sub

    <Fact>
    Public Sub PrintServiceTakesTheLabel()
        Dim lan As New clsLanbemex()
        For Each label As String In {"^XA^FDuno^FS^XZ", "^XA^FDtre^FS^XZ", "^XA^FDquattro^FS^XZ"}
            Assert.Equal("Printed label " & (standIns.Service.Printed.Count + 1), lan.PrintLabel(PostUrl, label))
            Assert.Equal(label, standIns.Service.Printed.Last())
        Next
        Assert.Equal("OK", lan.PrintLabel2(SoapAddress, "^XA^FDdue^FS^XZ"))
        Assert.Equal("^XA^FDdue^FS^XZ", standIns.Service.Printed.Last())
        Assert.NotEqual("OK", lan.PrintLabel2("http://localhost:1/ZebraWcf/", "^XA^XZ"))
        Assert.NotEqual("", lan.PrintLabel("http://localhost:1/print/", "^XA^XZ"))
    End Sub

End Class
