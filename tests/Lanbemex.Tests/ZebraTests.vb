Imports System.IO
Imports System.Text.RegularExpressions
Imports dllLanbemex

''' <summary>Part 005's label printing against the printer and print-service stand-ins, on ports of their own.</summary>
Public Class ZebraTests
    Implements IClassFixture(Of ZebraTests.Stands)

    ''' <summary>
    ''' The fixture's objects listen on these three ports, so each test reaches them without
    ''' touching a real device or service.
    ''' </summary>
    Private Const PrinterPort As Short = 16101
    Private Const SoapAddress As String = "http://localhost:18093/ZebraWcf/"
    Private Const PostUrl As String = "http://localhost:18094/print/"

    ''' <summary>
    ''' xUnit builds one Stands per test class and shares it across every test in it; Dispose stops
    ''' the printer and the service once the class's tests are done.
    ''' </summary>
    Public Class Stands
        Implements IDisposable
        Public ReadOnly Printer As ZebraPrinter = ZebraPrinter.Start(PrinterPort)
        Public ReadOnly Service As LabelPrintService = LabelPrintService.Start(SoapAddress, PostUrl)
        Public Sub Dispose() Implements IDisposable.Dispose
            Printer.Stop()
            Service.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' The printer and the service keep what they received across tests, so the tests count from
    ''' what is already held rather than from zero.
    ''' </summary>
    Private ReadOnly standIns As Stands
    Private ReadOnly zebra As New clsZebra()
    ''' <summary>
    ''' xUnit makes a new instance for each test, so this template file is rewritten before every
    ''' test.
    ''' </summary>
    Private ReadOnly template As String = Path.Combine(Ind40Tests.TempFolder(), "label.zpl")
    Private Const Params As String = "{""CODICE"":""LAM-01"",""QTA"":""12""}"

    Public Sub New(fixture As Stands)
        ' With no synchronization context on this thread, awaits started from it resume on the
        ' thread pool instead of being posted back to the test runner's context.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        standIns = fixture
        File.WriteAllText(template, "^XA" & vbCrLf & "^FO50,50^FDCodice <%CODICE%>^FS" & vbCrLf & "^FO50,100^FDPezzi <%QTA%>^FS" & vbCrLf & "^FX IMAGE" & vbCrLf & "^XZ")
    End Sub

    ''' <summary>Waits for the printer stand-in to hold count labels.</summary>
    Private Function PrinterLabels(count As Integer) As String()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Polls every 20 ms for up to 5 s. On timeout it returns the shorter array, so the
        ' caller's indexing fails rather than the test hanging.
        While standIns.Printer.Labels().Length < count AndAlso watch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        End While
        Return standIns.Printer.Labels()
    End Function

    ''' <summary>A picture of 200 x 100 pixels, black on its left half, written as PNG.</summary>
    Private Shared Function Picture() As String
        Dim file As String = Path.Combine(Ind40Tests.TempFolder(), "logo.png")
        Using bmp As New Drawing.Bitmap(200, 100)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
                g.Clear(Drawing.Color.White)
                ' Only the left 100 columns are black, so each row's packed bits begin with set
                ' bytes, which is the FF the test expects.
                g.FillRectangle(Drawing.Brushes.Black, 0, 0, 100, 100)
            End Using
            bmp.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub TemplateIsFilledFromJson()
        Assert.Equal("^XA" & vbCrLf & "^FO50,50^FDCodice LAM-01^FS" & vbCrLf & "^FO50,100^FDPezzi 12^FS" & vbCrLf & "^FX IMAGE" & vbCrLf & "^XZ", zebra.GetZPLLabel(template, Params))
        ' With QTA absent, the whole line holding its placeholder is dropped, not left with an
        ' empty value.
        Assert.Equal("^XA" & vbCrLf & "^FO50,50^FDCodice LAM-01^FS" & vbCrLf & "^FX IMAGE" & vbCrLf & "^XZ", zebra.GetZPLLabel(template, "{""CODICE"":""LAM-01""}"))
        ' 200 x 100 pixels at 96 dpi fit a 4 x 4 cm box as 4 x 2 cm: 151 x 76 pixels, 19 bytes a row.
        Dim label As String = zebra.GetZPLLabel(template, Params, Picture(), 10, 20, 4, 4)
        ' Each row of 151 pixels packs into 19 bytes (151 / 8 rounded up), and 19 × 76 rows gives
        ' 1444 bytes. The image is placed after the last field line, where the FX IMAGE line was.
        Assert.Contains("^FO50,100^FDPezzi 12^FS" & vbCrLf & "^FO10,20^GFA,1444,1444,19,FF", label)
        Assert.DoesNotContain("^FX IMAGE", label)
        ' No box given: the picture keeps its own size, 200 x 100 pixels, 25 bytes a row.
        Assert.Contains("^FO10,20^GFA,2500,2500,25,", zebra.GetZPLLabel(template, Params, Picture(), 10, 20))
    End Sub

    <Fact>
    Public Sub LabelsReachThePrinter()
        ' Earlier tests may already have sent labels to the shared printer, so every index below
        ' is offset by this count.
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
        Assert.Equal("OK", zebra.PrintLabelOld("127.0.0.1", template, Params, Picture(), 4, 4, False, PrinterPort))
        ' Expects a download command carrying a decimal byte count, then hex data that starts with
        ' the file's first four bytes and runs up to ^XZ.
        Dim download As Match = Regex.Match(PrinterLabels(before + 4)(before + 3), "^\^XA\^MNN~DYE:LOGO,P,P,(\d+),,(89504E47[0-9A-F]+)\^XZ")
        Assert.True(download.Success)
        ' Two hex digits encode one byte, so the data must be twice the declared count.
        Assert.Equal(2 * CInt(download.Groups(1).Value), download.Groups(2).Length)
        ' Nothing listens on port 1, so the send fails and the result is something other than OK.
        Assert.NotEqual("OK", zebra.PrintLabel("127.0.0.1", template, Params, "", 0, 0, 0, 0, False, 1))
    End Sub

    <Fact>
    Public Sub PrintServiceTakesTheLabel()
        Dim lan As New clsLanbemex()
        For Each label As String In {"^XA^FDuno^FS^XZ", "^XA^FDtre^FS^XZ", "^XA^FDquattro^FS^XZ"}
            ' The expected number follows from the service's current count, so it holds however
            ' many labels earlier runs left there.
            Assert.Equal("Printed label " & (standIns.Service.Printed.Count + 1), lan.PrintLabel(PostUrl, label))
            Assert.Equal(label, standIns.Service.Printed.Last())
        Next
        Assert.Equal("OK", lan.PrintLabel2(SoapAddress, "^XA^FDdue^FS^XZ"))
        Assert.Equal("^XA^FDdue^FS^XZ", standIns.Service.Printed.Last())
        ' Port 1 has no listener, so both calls must report an error text instead of success.
        Assert.NotEqual("OK", lan.PrintLabel2("http://localhost:1/ZebraWcf/", "^XA^XZ"))
        Assert.NotEqual("", lan.PrintLabel("http://localhost:1/print/", "^XA^XZ"))
    End Sub

End Class
