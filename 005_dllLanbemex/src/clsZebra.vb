' Builds ZPL label text from a template whose lines hold <%NAME%> placeholders, fills them from a
' JSON object of string values, and can add a picture turned into a monochrome bitmap; it then
' either sends the label over a raw TCP connection or returns the text. Every public print or
' build method runs the template through AdjustLabel first. The picture then either goes out as a
' separate stored-graphic download ahead of the label (PrintLabelOld, PrintLabel107) or replaces a
' ^FX IMAGE marker inside the label (PrintLabel, GetZPLLabel). Both picture paths share the same
' fit-to-box scaling and optional Sobel edge filter, and both write temp.png under the user's
' local application data folder. The trailing module holds separate string helpers: single-quote
' literal quoting and a GZip plus Base64 round trip with a length prefix.
Imports System.IO
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Windows


''' <summary>
''' ComClass lets COM clients call the public methods; the class keeps no fields, so each call
''' stands alone and callers need no call order.
''' </summary>
<ComClass(clsZebra.ClassId, clsZebra.InterfaceId, clsZebra.EventsId)>
Public Class clsZebra

#Region "COM GUID"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "5E57BC52-6FA9-476A-8675-D744190A9BB5"
    Public Const InterfaceId As String = "61EE632E-E126-418F-9B8D-9E515006E5E3"
    Public Const EventsId As String = "F6BDCFEB-8C63-47CC-9E44-49E3F8C79568"
#End Region

    ''' <summary>
    ''' COM creation needs a public constructor that takes no parameters.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Reads the ZPL template file, fills it, and sends it to ipAddress:port, preceded by a
    ''' separate format that downloads the picture as a stored PNG; returns "OK" or the message of
    ''' the send exception.
    ''' </summary>
    Public Function PrintLabelOld(ipAddress As String, LabelFileName As String, JsonParams As String, Optional ImageFileName As String = "", Optional imgWidthCm As Single = 0, Optional imgHeightCm As Single = 0, Optional UseEdge As Boolean = False, Optional port As Short = 6101, Optional EdgeSN As String = "") As String

        Dim ris As String

        Dim ZPLImage As String = ""
        If ImageFileName <> "" Then
            Dim imageForZpl As Dictionary(Of Object, Object) = GetImageForZpl(ImageFileName, imgWidthCm, imgHeightCm, UseEdge, EdgeSN)
            Dim datalenght As Integer = imageForZpl.Item("datalenght")
            Dim datastring As String = imageForZpl.Item("datastring")
            ' ~DY stores the PNG, sent as hex, on the printer's E: drive under the name LOGO, in
            ' its own ^XA...^XZ format, so the label's ^IME:LOGO.PNG line can recall it; the count
            ' given is the PNG byte count, not the hex length.
            ZPLImage = "^XA^MNN~DYE:LOGO,P,P," & datalenght & ",," & datastring & "^XZ"
        End If

        Dim ZPLLabel As String = File.ReadAllText(LabelFileName)
        ' The file name is passed on so that AdjustLabel keeps the logo-recall line only when a
        ' picture is sent.
        ZPLLabel = AdjustLabel(ZPLLabel, JsonParams, ImageFileName)

        ' Only connect and write failures become the returned message; reading the file, parsing
        ' the JSON and loading the picture run before Try and raise to the caller.
        Try
            Dim VarSocket As New System.Net.Sockets.TcpClient
            ' The timeout covers sends only, not Connect; a write blocked longer than 10 seconds
            ' throws and is caught below.
            VarSocket.SendTimeout = 10000
            VarSocket.Connect(ipAddress, port)
            Dim NetStrm As New StreamWriter(VarSocket.GetStream, System.Text.Encoding.UTF8)
            ' The picture format is written and flushed before the label, so the logo is stored
            ' before the label asks for it; with no picture ZPLImage is empty and only the label
            ' goes out.
            NetStrm.Write(ZPLImage)
            NetStrm.Flush()
            NetStrm.Write(ZPLLabel)
            NetStrm.Flush()
            NetStrm.Close()
            VarSocket.Close()
            ris = "OK"
        Catch ex As Exception
            ris = ex.Message
        End Try

        Return ris

    End Function

    ''' <summary>
    ''' Builds the same text that PrintLabel would send and returns it instead, so a caller can
    ''' inspect or send the ZPL itself.
    ''' </summary>
    Public Function GetZPLLabel(LabelFileName As String, JsonParams As String, Optional ImageFileName As String = "", Optional imgPosX As Integer = 0, Optional imgPosY As Integer = 0, Optional imgWidthCm As Single = 0, Optional imgHeightCm As Single = 0, Optional UseEdge As Boolean = False, Optional EdgeSN As String = "") As String

        Dim ZPLLabel As String = File.ReadAllText(LabelFileName)
        ZPLLabel = AdjustLabel(ZPLLabel, JsonParams, ImageFileName)

        Dim ZPLImage As String = ""
        If ImageFileName <> "" Then
            ZPLImage = GetImageForZplNew(imgPosX, imgPosY, ImageFileName, imgWidthCm, imgHeightCm, UseEdge, EdgeSN)
            ' AdjustLabel has already run, so placeholders are never searched inside the image
            ' text; every ^FX IMAGE occurrence is replaced, and a template without that marker
            ' gets no picture.
            ZPLLabel = ZPLLabel.Replace(Chr(94) & "FX IMAGE", ZPLImage)
        End If

        Return ZPLLabel

    End Function

    ''' <summary>
    ''' Like PrintLabelOld, but the picture becomes ZPL text placed inside the label at
    ''' imgPosX/imgPosY where ^FX IMAGE stood, so a single write sends everything.
    ''' </summary>
    Public Function PrintLabel(ipAddress As String, LabelFileName As String, JsonParams As String, Optional ImageFileName As String = "", Optional imgPosX As Integer = 0, Optional imgPosY As Integer = 0, Optional imgWidthCm As Single = 0, Optional imgHeightCm As Single = 0, Optional UseEdge As Boolean = False, Optional port As Short = 6101, Optional EdgeSN As String = "") As String

        Dim ris As String

        Dim ZPLLabel As String = File.ReadAllText(LabelFileName)
        ZPLLabel = AdjustLabel(ZPLLabel, JsonParams, ImageFileName)

        Dim ZPLImage As String = ""
        If ImageFileName <> "" Then
            ZPLImage = GetImageForZplNew(imgPosX, imgPosY, ImageFileName, imgWidthCm, imgHeightCm, UseEdge, EdgeSN)
            ZPLLabel = ZPLLabel.Replace(Chr(94) & "FX IMAGE", ZPLImage)
        End If

        Try
            Dim VarSocket As New System.Net.Sockets.TcpClient
            VarSocket.SendTimeout = 10000
            VarSocket.Connect(ipAddress, port)
            Dim NetStrm As New StreamWriter(VarSocket.GetStream, System.Text.Encoding.UTF8)
            NetStrm.Write(ZPLLabel)
            NetStrm.Flush()
            NetStrm.Close()
            VarSocket.Close()
            ris = "OK"
        Catch ex As Exception
            ris = ex.Message
        End Try

        Return ris

    End Function

    ''' <summary>
    ''' Prints the built-in template from GetLabelCode10_7 with the same separate logo download as
    ''' PrintLabelOld, and reports nothing back to the caller.
    ''' </summary>
    Public Sub PrintLabel107(ipAddress As String, JsonParams As String, Optional ImageFileName As String = "", Optional imgWidthCm As Single = 0, Optional imgHeightCm As Single = 0, Optional UseEdge As Boolean = False, Optional port As Short = 6101, Optional EdgeSN As String = "")

        Dim ZPLImage As String = ""
        If ImageFileName <> "" Then
            Dim imageForZpl As Dictionary(Of Object, Object) = GetImageForZpl(ImageFileName, imgWidthCm, imgHeightCm, UseEdge, EdgeSN)
            Dim datalenght As Integer = imageForZpl.Item("datalenght")
            Dim datastring As String = imageForZpl.Item("datastring")
            ZPLImage = "^XA^MNN~DYE:LOGO,P,P," & datalenght & ",," & datastring & "^XZ"
        End If

        ' With this template the JSON keys to give are BARCODE, AZIENDA, NDOC, CODTESTO,
        ' DESCRIZIONE, PD01 to PD07, PV08 to PV14 and CLIENTE; a line whose key is missing is left
        ' out.
        Dim ZPLLabel As String = GetLabelCode10_7()
        ZPLLabel = AdjustLabel(ZPLLabel, JsonParams, ImageFileName)

        Try
            Dim VarSocket As New System.Net.Sockets.TcpClient
            VarSocket.Connect(ipAddress, port)
            Dim NetStrm As New StreamWriter(VarSocket.GetStream, System.Text.Encoding.UTF8)
            NetStrm.Write(ZPLImage)
            NetStrm.Flush()
            NetStrm.Write(ZPLLabel)
            NetStrm.Flush()
            NetStrm.Close()
            VarSocket.Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills the template line by line: logo lines are kept or dropped, placeholder lines are
    ''' filled or dropped, and all other lines pass through; kept lines are joined with CRLF.
    ''' </summary>
    Private Function AdjustLabel(ZPLLabel As String, JsonParams As String, ImageFileName As String) As String

        ' JsonParams must be a single JSON object; its keys are matched case-sensitively against
        ' the placeholder names.
        Dim valoriVar As Dictionary(Of String, String) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(JsonParams)


        Dim ris As String = ""
        Dim fineRiga As String = Chr(13) + Chr(10)
        ' Splits on CRLF when the template has any, otherwise on LF, so templates saved with
        ' either line ending work.
        If ZPLLabel.Contains(vbCrLf) Then
            fineRiga = vbCrLf
        Else
            fineRiga = vbLf
        End If
        Dim righe = Strings.Split(ZPLLabel, fineRiga)
        For Each s As String In righe
            ' This test runs before the placeholder test, so a logo line is never filled; without
            ' a picture it is dropped, so the label does not recall a stored logo that was never
            ' sent.
            If s.Contains("IME:LOGO.PNG") Then
                If ImageFileName <> "" Then
                    ris = ris & vbCrLf & s
                End If
            ElseIf s.Contains("<%") And s.Contains("%>") Then
                ' Every placeholder of the line is filled, left to right; a line naming a value
                ' that is not given is dropped.
                Dim riga As String = ""
                Dim stfin As String = s
                ' A missing key sets riga to Nothing, which ends the loop at once.
                While Not IsNothing(riga) AndAlso stfin.Contains("<%") AndAlso stfin.Contains("%>")
                    Dim posiv1 As Integer = stfin.IndexOf("<%")
                    Dim posiv2 As Integer = stfin.IndexOf("%>")
                    Dim nomevar = stfin.Substring(posiv1 + 2, posiv2 - posiv1 - 2)
                    Dim stini = stfin.Substring(0, posiv1)
                    stfin = stfin.Substring(posiv2 + 2, stfin.Length - (posiv2 + 2))
                    ' Example: ^FD<%NDOC%>^FS with NDOC = 34 gives nomevar NDOC, stini ^FD, riga
                    ' ^FD34 and stfin ^FS, which is appended below to produce ^FD34^FS.
                    riga = If(valoriVar.ContainsKey(nomevar), riga & stini & valoriVar.Item(nomevar).ToString, Nothing)
                End While
                If Not IsNothing(riga) Then
                    ris = ris & vbCrLf & riga & stfin
                End If

            Else
                ' Only a plain line can start the result without a leading CRLF; the other
                ' branches always prefix one.
                If ris = "" Then
                    ris = s
                Else
                    ris = ris & vbCrLf & s
                End If
            End If
        Next

        Return ris

    End Function

    ''' <summary>
    ''' Builds the template as one CRLF-separated line per field, so AdjustLabel can drop each
    ''' placeholder line on its own; the second line recalls the stored logo.
    ''' </summary>
    Private Function GetLabelCode10_7()

        Dim nrPar As Integer = 0
        Dim nomePar As String = ""

        Dim ZPLLabel As String = Chr(94) & "XA "

        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,310" & Chr(94) & "IME:LOGO.PNG" & Chr(94) & "FS"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX ******* Bar code *******"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "BY2,3,100" & Chr(94) & "FO400,50" & Chr(94) & "BC" & Chr(94) & "FD<%BARCODE%>" & Chr(94) & "FS"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX ****** Top section with logo, name and address. ******"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,50" & Chr(94) & "FO50,50" & Chr(94) & "FD<%AZIENDA%>" & Chr(94) & "FS"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,20 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,120" & Chr(94) & "FDOrdine" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,155" & Chr(94) & "FDArt." & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,190" & Chr(94) & "FDDescr." & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,30 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO120,113" & Chr(94) & "FD<%NDOC%>" & Chr(94) & "FS"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO120,149" & Chr(94) & "FD<%CODTESTO%>" & Chr(94) & "FS"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,25 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FB600,5,,, "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FT120,278" & Chr(94) & "AAN,18,10" & Chr(94) & "FH\" & Chr(94) & "FD<%DESCRIZIONE%>" & Chr(94) & "FS"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX ******* Riga *******"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,290" & Chr(94) & "GB700,3,3" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX ******* Corpo *******"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,20 "
        ' Seven rows, y = 303, 333, ... 483, named PD01 to PD07 because nrPar counts from 1.
        For passo = 303 To 483 Step 30
            nrPar = nrPar + 1
            nomePar = "PD" & nrPar.ToString("00")
            ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO450," & passo.ToString & Chr(94) & "FD<%" & nomePar & "%>" & Chr(94) & "FS "
        Next
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,25 "
        ' nrPar is not reset, so these seven rows at y = 300 to 480 are named PV08 to PV14, not
        ' PV01 to PV07.
        For passo = 300 To 480 Step 30
            nrPar = nrPar + 1
            nomePar = "PV" & nrPar.ToString("00")
            ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO570," & passo.ToString & Chr(94) & "FD<%" & nomePar & "%>" & Chr(94) & "FS "
        Next
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX ******* Lines *******"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,505" & Chr(94) & "GB700,3,3" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX ******* Cliente *******"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,65 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FB725,1,,C,"
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,515" & Chr(94) & "FD<%CLIENTE%>" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "XZ "

        Return ZPLLabel

    End Function

    ''' <summary>
    ''' Builds a label with literal field text and a logo recall but no &lt;% %&gt; placeholders, so
    ''' AdjustLabel would only keep or drop its logo line.
    ''' </summary>
    Private Function GetLabelCode10_10()

        Dim ZPLLabel As String = Chr(94) & "XA "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "XA" & Chr(94) & "FO50,500" & Chr(94) & "IME:LOGO.PNG" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX Bar code. "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "BY2,3,100 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO400,50" & Chr(94) & "BC" & Chr(94) & "FD0123456789123" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX Top section with logo, name and address. "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,60 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,50" & Chr(94) & "FDITATEK srl" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,20 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,120" & Chr(94) & "FDOrdine" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,155" & Chr(94) & "FDArt." & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,190" & Chr(94) & "FDDescr." & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,30 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO120,113" & Chr(94) & "FD34/2003" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO120,149" & Chr(94) & "FDXZ023RT512" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CF0,25 "
        ZPLLabel = ZPLLabel & vbCrLf + Chr(94) & "FB600,5,,, "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FT120,278" & Chr(94) & "AAN,18,10" & Chr(94) & "FH\" & Chr(94) & "FDSecond section with reci ient address and permit information. Second section with recipient address and permit information. Second section with recipient address and permit information. Second section with recipient address and permit.^FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,290" & Chr(94) & "GB700,3,3^FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FX Second sec tion with recip ient add ress and per mit infor mation. "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CFA,30 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,300" & Chr(94) & "FDJohn Doe" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,340" & Chr(94) & "FD100 Main Street" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,380" & Chr(94) & "FDSpringfield TN 39021" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,420" & Chr(94) & "FDUnited States (USA)" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "CFA,15 "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO600,300" & Chr(94) & "GB150,150,3" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO638,340" & Chr(94) & "FDPermit" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO638,390" & Chr(94) & "FD123456" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "FO50,460" & Chr(94) & "GB700,3,3" & Chr(94) & "FS "
        ZPLLabel = ZPLLabel & vbCrLf & Chr(94) & "XZ "

        Return ZPLLabel

    End Function

    ''' <summary>
    ''' Fits the picture into the box, reduces it to 1 bit per pixel, encodes it as PNG, and returns
    ''' the PNG bytes as uppercase hex under "datastring" with their count under "datalenght", the
    ''' two values the ~DY command needs.
    ''' </summary>
    Private Function GetImageForZpl(vFileName As String, imgWidthCm As Double, imgHeightCm As Double, UseEdge As Boolean, EdgeSN As String) As Dictionary(Of Object, Object)

        Dim maxWidthCm As Double = imgWidthCm
        Dim maxHeightCm As Double = imgHeightCm
        Dim hexString As String = String.Empty
        Dim img As Image
        Dim fileName As String = vFileName
        img = Image.FromFile(fileName)
        Dim bmp As New Bitmap(img)
        ' A resolution of 0 would make the cm sizes below infinite, so 96 dpi is set in that case.
        If bmp.HorizontalResolution = 0 Then bmp.SetResolution(96, 96)
        Dim widthCm As Double = bmp.Width / bmp.HorizontalResolution * 2.54
        Dim heightCm As Double = bmp.Height / bmp.VerticalResolution * 2.54
        ' A box side left at 0 takes the picture's own.
        If maxWidthCm = 0 Then maxWidthCm = widthCm
        If maxHeightCm = 0 Then maxHeightCm = heightCm
        Dim scale As Double = 1
        Dim ratioW As Double = widthCm / maxWidthCm
        Dim ratioH As Double = heightCm / maxHeightCm
        ' Scaling by the side that overflows more keeps the aspect ratio and fits both sides in
        ' the box; it also enlarges a picture that is smaller than the box.
        If ratioW > ratioH Then
            scale = maxWidthCm / widthCm
        Else
            scale = maxHeightCm / heightCm
        End If
        Dim newWidthCm As Double = widthCm * scale
        Dim newHeightCm As Double = heightCm * scale
        ' Example: 400x200 px at 96 dpi is 10.58x5.29 cm; in a 5x5 cm box ratioW 2.12 beats ratioH
        ' 1.06, so scale is 0.472, giving 5x2.5 cm, and CInt gives 189x94 px.
        Dim newWidthPx As Integer = CInt(newWidthCm * bmp.HorizontalResolution / 2.54)
        Dim newHeightPx As Integer = CInt(newHeightCm * bmp.VerticalResolution / 2.54)
        ' The 4-bit indexed copy reduces the picture to a 16-color palette before resizing; New
        ' Bitmap(image, size) returns a full-color bitmap, on which the edge filter can use
        ' SetPixel.
        Dim bmp4 As Bitmap = bmp.Clone(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.PixelFormat.Format4bppIndexed)
        Dim resized As Image = New Bitmap(bmp4, New Size(newWidthPx, newHeightPx))
        Dim edged As Bitmap
        If UseEdge Then
            edged = Edge(resized, EdgeSN)
        Else
            edged = resized
        End If
        ' The 1-bit indexed copy is the monochrome picture that gets encoded.
        Dim bmp1 As Bitmap = edged.Clone(New Rectangle(0, 0, edged.Width, edged.Height), System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
        ' The PNG bytes come from saving to a fixed temp.png and reading it back; an existing file
        ' is deleted first, so each call replaces the previous one.
        Dim tempFile As String = IO.Path.Combine(System.Windows.Forms.Application.LocalUserAppDataPath, "temp.png")
        If File.Exists(tempFile) Then File.Delete(tempFile)
        bmp1.Save(tempFile, ImageFormat.Png)
        Dim bytes As Byte() = File.ReadAllBytes(tempFile)
        Dim risultato As Dictionary(Of Object, Object)
        Try
            ' Each byte becomes two uppercase hex digits, e.g. 10 gives "A", padded to "0A", so
            ' the string is twice the byte count.
            For Each b As Byte In bytes
                Dim hexByte As String = String.Format("{0:X}", b)
                If hexByte.Length = 1 Then hexByte = "0" & hexByte
                hexString &= hexByte
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
        risultato = New Dictionary(Of Object, Object)
        risultato.Add("datastring", hexString)
        ' The key spelling "datalenght" must match what the callers read.
        risultato.Add("datalenght", bytes.Length)
        Return risultato

    End Function

    ''' <summary>
    ''' Same fit-to-box, optional edge filter and 1-bit reduction as GetImageForZpl, but the bitmap
    ''' goes to Image2ZPL.Convert.BitmapToZPLII with the given position, and the returned ZPL text
    ''' is spliced into the label.
    ''' </summary>
    Private Function GetImageForZplNew(imgPosX As Integer, imgPosY As Integer, vFileName As String, imgWidthCm As Double, imgHeightCm As Double, UseEdge As Boolean, EdgeSN As String) As String

        Dim maxWidthCm As Double = imgWidthCm
        Dim maxHeightCm As Double = imgHeightCm
        Dim hexString As String = String.Empty
        Dim img As Image
        Dim fileName As String = vFileName
        img = Image.FromFile(fileName)
        Dim bmp As New Bitmap(img)
        If bmp.HorizontalResolution = 0 Then bmp.SetResolution(96, 96)
        Dim widthCm As Double = bmp.Width / bmp.HorizontalResolution * 2.54
        Dim heightCm As Double = bmp.Height / bmp.VerticalResolution * 2.54
        ' A box side left at 0 takes the picture's own.
        If maxWidthCm = 0 Then maxWidthCm = widthCm
        If maxHeightCm = 0 Then maxHeightCm = heightCm
        Dim scale As Double = 1
        Dim ratioW As Double = widthCm / maxWidthCm
        Dim ratioH As Double = heightCm / maxHeightCm
        If ratioW > ratioH Then
            scale = maxWidthCm / widthCm
        Else
            scale = maxHeightCm / heightCm
        End If
        Dim newWidthCm As Double = widthCm * scale
        Dim newHeightCm As Double = heightCm * scale
        Dim newWidthPx As Integer = CInt(newWidthCm * bmp.HorizontalResolution / 2.54)
        Dim newHeightPx As Integer = CInt(newHeightCm * bmp.VerticalResolution / 2.54)
        Dim bmp4 As Bitmap = bmp.Clone(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.PixelFormat.Format4bppIndexed)
        Dim resized As Image = New Bitmap(bmp4, New Size(newWidthPx, newHeightPx))
        Dim edged As Bitmap
        If UseEdge Then
            edged = Edge(resized, EdgeSN)
        Else
            edged = resized
        End If
        Dim bmp1 As Bitmap = edged.Clone(New Rectangle(0, 0, edged.Width, edged.Height), System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
        Dim tempFile As String = System.Windows.Forms.Application.LocalUserAppDataPath & "\temp.png"
        If File.Exists(tempFile) Then File.Delete(tempFile)
        bmp1.Save(tempFile, ImageFormat.Png)
        Return Image2ZPL.Convert.BitmapToZPLII(bmp1, imgPosX, imgPosY)

    End Function

    ''' <summary>
    ''' Sobel edge filter that returns a black outline on white; it runs only when EdgeSN matches a
    ''' fixed key or before a fixed cutoff day, and otherwise returns the input image unchanged.
    ''' </summary>
    Private Function Edge(img As Image, Optional EdgeSN As String = "") As Bitmap

        If EdgeSN = "EDGEciT#-F?djarebyry7VxCY" Or Date.Today < DateSerial(2023, 5, 1) Then
            Dim source As Bitmap, edgeBmp As Bitmap
            Dim width As Integer, height As Integer
            Dim gx(,) As Integer, gy(,) As Integer, redArr(,) As Integer, greenArr(,) As Integer, blueArr(,) As Integer
            Dim limit As Integer
            Dim newRX As Integer, newRY As Integer, newGX As Integer, newGY As Integer, newBX As Integer, newBY As Integer
            Dim rc As Integer, gc As Integer, bc As Integer
            Dim msg As String

            ' Without the key, a modal information box appears on each call and waits until it is
            ' dismissed.
            If EdgeSN <> "EDGEciT#-F?djarebyry7VxCY" Then
                msg = "'EdgeFilterClass' trial module expires " & Format(DateSerial(2023, 5, 1), "dd/MM/yyyy") & "!"
                MsgBox(msg, MsgBoxStyle.Information, System.Windows.Forms.Application.ProductName)
            End If

            source = New Bitmap(img)
            edgeBmp = New Bitmap(img)
            width = source.Width
            height = source.Height
            ' gx and gy are the Sobel kernels indexed (row, column) as (yOff + 1, xOff + 1): gx
            ' responds to change from left to right, gy to change from top to bottom.
            gx = New Integer(,) {{-1, 0, 1}, {-2, 0, 2}, {-1, 0, 1}}
            gy = New Integer(,) {{1, 2, 1}, {0, 0, 0}, {-1, -2, -1}}
            redArr = New Integer(width - 1, height - 1) {}
            greenArr = New Integer(width - 1, height - 1) {}
            blueArr = New Integer(width - 1, height - 1) {}
            ' 16384 is 128 squared, so a pixel is an edge when any channel's gradient magnitude
            ' exceeds 128, which avoids a square root; e.g. red going from 0 to 255 across a
            ' vertical edge gives newRX = (1+2+1)*255 = 1020, whose square 1,040,400 passes, while
            ' a flat area gives 0.
            limit = 16384

            Dim x As Integer, y As Integer
            ' Each channel is read once into an array, so the 3x3 loop reads integers and does not
            ' call GetPixel nine times per pixel.
            For x = 0 To width - 1
                For y = 0 To height - 1
                    redArr(x, y) = source.GetPixel(x, y).R
                    greenArr(x, y) = source.GetPixel(x, y).G
                    blueArr(x, y) = source.GetPixel(x, y).B
                Next
            Next

            newRX = 0
            newRY = 0
            newGX = 0
            newGY = 0
            newBX = 0
            newBY = 0

            Dim px As Integer, py As Integer, yOff As Integer, xOff As Integer
            ' The outer one-pixel ring is skipped because its 3x3 window would fall outside the
            ' image; those pixels keep their copied colors until the pass below.
            For px = 1 To source.Width - 2
                For py = 1 To source.Height - 2
                    newRX = 0
                    newRY = 0
                    newGX = 0
                    newGY = 0
                    newBX = 0
                    newBY = 0
                    rc = 0
                    gc = 0
                    bc = 0
                    For yOff = -1 To 1
                        For xOff = -1 To 1
                            rc = redArr(px + xOff, py + yOff)
                            newRX = newRX + gx(yOff + 1, xOff + 1) * rc
                            newRY = newRY + gy(yOff + 1, xOff + 1) * rc
                            gc = greenArr(px + xOff, py + yOff)
                            newGX = newGX + gx(yOff + 1, xOff + 1) * gc
                            newGY = newGY + gy(yOff + 1, xOff + 1) * gc
                            bc = blueArr(px + xOff, py + yOff)
                            newBX = newBX + gx(yOff + 1, xOff + 1) * bc
                            newBY = newBY + gy(yOff + 1, xOff + 1) * bc
                        Next
                    Next
                    ' One channel over the limit is enough to mark the pixel black; otherwise it
                    ' becomes Color.Transparent, whose stored red value is 255.
                    If newRX * newRX + newRY * newRY > limit OrElse newGX * newGX + newGY * newGY > limit OrElse newBX * newBX + newBY * newBY > limit Then
                        edgeBmp.SetPixel(px, py, Color.Black)
                    Else
                        edgeBmp.SetPixel(px, py, Color.Transparent)
                    End If
                Next
            Next

            ' Makes the result pure black and white: non-edges (red 255) become white and edges
            ' (red 0) black, while the untouched border ring is judged by its own red value
            ' against 96.
            For ix As Integer = 0 To width - 1
                For iy As Integer = 0 To height - 1
                    If edgeBmp.GetPixel(ix, iy).R > 96 Then
                        edgeBmp.SetPixel(ix, iy, Color.White)
                    Else
                        edgeBmp.SetPixel(ix, iy, Color.Black)
                    End If
                Next
            Next

            Return edgeBmp
        Else
            Return img
        End If

    End Function

End Class


Module modStrings
    ''' <summary>
    ''' Wraps text in single quotes and doubles each inner single quote, e.g. it's becomes 'it''s';
    ''' if Replace throws, the message is shown and an empty string is returned.
    ''' </summary>
    Public Function MkStr(ByVal vTxt As String) As String
        Dim stRit As String = ""
        Try
            stRit = "'" & Replace(vTxt, "'", "''") & "'"
        Catch ex As Exception
            MsgBox(ex.Message + " - " + ex.TargetSite.ToString())
        End Try
        Return stRit
    End Function
    ''' <summary>
    ''' Compresses the text's UTF-16 bytes with GZip and returns Base64 of a 4-byte uncompressed
    ''' length followed by the GZip data, which is the exact layout UnZip reads; e.g. "abc" is 6
    ''' bytes, so the prefix holds 6.
    ''' </summary>
    Public Function Zip(ByVal text As String) As String

        Dim buffer As Byte() = System.Text.Encoding.Unicode.GetBytes(text)

        Dim ms As New MemoryStream()
        ' leaveOpen = True keeps ms usable after this block; disposing the GZip stream is what
        ' writes its last compressed bytes, so ms is read only after End Using.
        Using zipStream As New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Compress, True)
            zipStream.Write(buffer, 0, buffer.Length)
        End Using

        ' Rewinds first, or Read would start at the end of the stream and copy nothing.
        ms.Position = 0

        Dim compressed(ms.Length - 1) As Byte
        ms.Read(compressed, 0, compressed.Length)

        ' An upper bound of Length + 3 gives Length + 4 bytes: 4 for the prefix, with the
        ' compressed data from index 4.
        Dim gzBuffer(compressed.Length + 3) As Byte
        System.Buffer.BlockCopy(compressed, 0, gzBuffer, 4, compressed.Length)
        ' The prefix is the UTF-16 byte count, not the character count, stored in BitConverter's
        ' machine byte order.
        System.Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, gzBuffer, 0, 4)

        Return Convert.ToBase64String(gzBuffer)

    End Function

    ''' <summary>
    ''' Reverses Zip: reads the 4-byte length, decompresses the bytes after it, and decodes the
    ''' result as UTF-16.
    ''' </summary>
    Public Function UnZip(ByVal compressedText As String) As String

        Dim gzBuffer() As Byte = Convert.FromBase64String(compressedText)
        Using ms As New MemoryStream()
            Dim msgLength As Integer = BitConverter.ToInt32(gzBuffer, 0)
            ms.Write(gzBuffer, 4, gzBuffer.Length - 4)

            ' The buffer is sized from the prefix, so an empty original (prefix 0) gives an empty
            ' array and an empty string.
            Dim buffer(msgLength - 1) As Byte

            ms.Position = 0
            Using zipStream As New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Decompress)
                ' A read may give only part of the text, so reading goes on until the buffer is full
                ' or the stream ends.
                Dim offset As Integer = 0
                Dim count As Integer
                Do
                    count = zipStream.Read(buffer, offset, buffer.Length - offset)
                    offset += count
                Loop While count > 0 AndAlso offset < buffer.Length
            End Using

            Return System.Text.Encoding.Unicode.GetString(buffer, 0, buffer.Length)
        End Using

    End Function
End Module
