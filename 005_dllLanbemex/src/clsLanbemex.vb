' Exposes to COM callers a set of helpers: packing files into JSON with Base64 content and
' unpacking them, sending label code to a print endpoint, reading and thresholding images, and
' pulling tables from an Access or a MySQL database as DataTables or ADO recordsets. Every
' database read goes through OpenQuery_AccessDtReader or OpenQuery_MySQLDtReader, which report
' failure in the ByRef vError string and return an empty table instead of throwing. MySQL results
' are renamed to the LANBEMEX column names by the Adjust functions, and ConvertDt2Rcs turns either
' kind of table into an in-memory ADODB.Recordset. The JSON written by FileConv2Json and
' FileConv2JsonWithStream is read back by GetJsonFileData, which FileJson2TextFile uses to
' recreate the file with its saved timestamps. The class keeps no state between calls, and several
' methods can show message boxes or dialogs.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Globalization
Imports System.Drawing
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports ADODB

''' <summary>
''' ComClass with these three GUIDs registers the class, its interface and its events for COM, so
''' the public methods below become callable from COM clients.
''' </summary>
<ComClass(clsLanbemex.ClassId, clsLanbemex.InterfaceId, clsLanbemex.EventsId)>
Public Class clsLanbemex

#Region "COM GUIDs"
    ''' <summary>
    ''' COM clients bind to these identifiers, so changing any of them breaks existing
    ''' registrations.
    ''' </summary>
    Public Const ClassId As String = "c8909f49-31c1-4d54-82b2-61cd052d638b"
    Public Const InterfaceId As String = "6679d098-d34a-4cf1-a1dc-f444fac74268"
    Public Const EventsId As String = "e1ff4631-803e-40d2-aefa-d67e6a094e2d"
#End Region

    ''' <summary>
    ''' COM can only create the class through a public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Chooses the encoding FileConv2Json reads the source file with, through GetEncoding; None
    ''' maps to the system default code page.
    ''' </summary>
    Public Enum EncodeMode
        None
        Ascii
        BigEndianUnicode
        Unicode
        UTF8
        UTF7
        UTF32
    End Enum

    ''' <summary>
    ''' Selects which query GetTableFromLanbemex builds and the name it gives the resulting table;
    ''' None with no SQL returns Nothing.
    ''' </summary>
    Public Enum LanbemexTables
        None
        AllAnag
        Clienti
        Rapportini
        Materiali
        Canoni
        CanoniDett
        CanoniScad
        CanoniPause
    End Enum

    ''' <summary>
    ''' Selects the MySQL query, the probe query that checks custom SQL, and the Adjust function
    ''' applied in GetTableFromNG.
    ''' </summary>
    Public Enum NGTables
        None
        Clienti
        Rapportini
        Materiali
        Canoni
    End Enum

    ''' <summary>
    ''' Delegates to Zip and returns its result unchanged; DeCompress is the counterpart through
    ''' UnZip.
    ''' </summary>
    Public Function Compress(vText As String) As String
        Dim vRes As String

        vRes = Zip(vText)

        Return vRes
    End Function

    Public Function DeCompress(vText As String) As String
        Dim vRes As String

        vRes = UnZip(vText)

        Return vRes
    End Function

    ''' <summary>
    ''' Posts the label code to url and returns the server's response body as text, or the exception
    ''' message on any failure, so a caller can only tell an error from a response by its content.
    ''' </summary>
    Public Function PrintLabel(url As String, zplCode As String) As String
        Dim vRes As String = ""

        ' Creazione di una richiesta HTTP POST
        Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(url)
        request.Method = "POST"

        ' Conversione del codice ZPL in Base64
        Dim base64ZplCode As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(zplCode))

        ' Conversione della stringa Base64 in una byte array
        Dim postData As Byte() = System.Text.Encoding.UTF8.GetBytes(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(base64ZplCode)))
        ' The body is Base64 applied twice: 'abc' becomes 'YWJj' in the step above and 'WVdKag=='
        ' here, so ContentLength is 8. ContentLength has to be set before GetRequestStream is
        ' called.
        request.ContentLength = postData.Length

        Try
            ' Scrittura del contenuto nella richiesta
            Dim requestStream As System.IO.Stream = request.GetRequestStream()
            requestStream.Write(postData, 0, postData.Length)
            ' Closing the request stream completes the body before GetResponse sends for the
            ' answer.
            requestStream.Close()

            ' The inner Catch takes WebException from GetResponse, which also covers HTTP error
            ' statuses; failures while creating or writing the request stream fall to the outer
            ' Catch.
            Try
                ' Ottenimento della risposta del server web
                Dim response As System.Net.WebResponse = request.GetResponse()
                requestStream = response.GetResponseStream()

                ' Lettura della risposta del server web
                Dim reader As StreamReader = New StreamReader(requestStream)
                ' The whole response is read as text and then the response is closed, which
                ' releases the connection.
                vRes = reader.ReadToEnd()
                response.Close()

            Catch ex As System.Net.WebException
                ' An HTTP error or network failure returns its message text in place of the body.
                vRes = ex.Message

            End Try

        Catch ex As Exception
            vRes = ex.Message

        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Sends the label through the generated web service proxy instead of a raw POST; here the code
    ''' is Base64 encoded only once and passed as UTF-8 bytes.
    ''' </summary>
    Public Function PrintLabel2(url As String, zplCode As String) As String
        Dim vRes As String

        Try
            Dim client As New localhost.ZebraWcf
            ' Setting Url points the proxy at the given server instead of the address it was
            ' generated with.
            client.Url = url

            Dim base64ZplCode As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(zplCode))

            client.PrintData(System.Text.Encoding.UTF8.GetBytes(base64ZplCode))
            ' 'OK' only means PrintData returned without raising an exception.
            vRes = "OK"

        Catch ex As Exception
            vRes = ex.Message

        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Packs any file, binary included, into one JSON object with its name, extension, three
    ''' timestamps and content under FileContent. Returns True once the JSON is written, and False
    ''' on any exception or when the user declines to overwrite.
    ''' </summary>
    Public Function FileConv2JsonWithStream(vFileOrig As String, vPathDest As String, Optional vFileDestName As String = "", Optional vAskIfOverWrite As Boolean = True, Optional encodeMode As EncodeMode = EncodeMode.None) As Boolean
        Dim fileData As New Dictionary(Of String, Object)
        Dim vRes As Boolean
        Dim vOverWrite As Boolean = False

        Try
            Dim vContent64 As String
            Dim fileBytes() As Byte = IO.File.ReadAllBytes(vFileOrig)
            ' Base64 of the raw bytes keeps the content byte-exact, unlike FileConv2Json, which
            ' decodes text first.
            vContent64 = Convert.ToBase64String(fileBytes, Base64FormattingOptions.None)

            fileData.Add("FileName", Path.GetFileName(vFileOrig))
            fileData.Add("Extension", Path.GetExtension(vFileOrig))
            ' Json.NET writes these DateTime values as date strings, and GetJsonFileData gets them
            ' back as DateTime when it deserializes the dictionary.
            fileData.Add("CreationTime", IO.File.GetCreationTime(vFileOrig))
            fileData.Add("LastAccessTime", IO.File.GetLastAccessTime(vFileOrig))
            fileData.Add("LastWriteTime", IO.File.GetLastWriteTime(vFileOrig))
            fileData.Add("FileContent", vContent64)

            ' Serializzazione dei dati del file in formato JSON
            Dim json As String = JsonConvert.SerializeObject(fileData)

            ' Percorso del file JSON di destinazione
            Dim vFileJson As String
            ' No separator check is made, so a trailing backslash on vPathDest gives a doubled
            ' one; with no vFileDestName, 'report.pdf' becomes 'report.json' in vPathDest.
            If vFileDestName <> "" Then
                vFileJson = vPathDest & "\" & vFileDestName
            Else
                vFileJson = vPathDest & "\" & Path.GetFileNameWithoutExtension(vFileOrig) & ".json"
            End If

            ' Verifica se il file JSON esiste già
            If IO.File.Exists(vFileJson) Then
                If vAskIfOverWrite = False Then
                    vOverWrite = True
                Else
                    ' The prompt is modal and waits for a user; passing vAskIfOverWrite False
                    ' avoids any dialog.
                    If MsgBox("Vuoi sovrascrivere il file?", vbQuestion + vbYesNo) = vbYes Then
                        vOverWrite = True
                    Else
                        ' Declining returns False before anything is written.
                        Return False
                    End If

                    Try
                        Kill(vFileJson)
                    Catch ex As Exception
                        MsgBox("Non è possibile sovrascrivere il file", vbExclamation)
                        Return False
                    End Try
                End If
            End If

            ' Scrittura del codice JSON nel file di destinazione
            IO.File.WriteAllText(vFileJson, json)

            vRes = True

        Catch ex As Exception
            ' Read, access and write errors all end here as False with no message.
            vRes = False
        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Same JSON layout as FileConv2JsonWithStream, but the file is read as text in the chosen
    ''' encoding and re-encoded as UTF-8 before Base64. FileContent therefore always holds UTF-8
    ''' text whatever the source encoding, and binary content is not kept byte-exact.
    ''' </summary>
    Public Function FileConv2Json(vFileOrig As String, vPathDest As String, Optional vFileDestName As String = "", Optional vAskIfOverWrite As Boolean = True, Optional encodeMode As EncodeMode = EncodeMode.None) As Boolean
        Dim fileData As New Dictionary(Of String, Object)
        Dim vRes As Boolean
        Dim vOverWrite As Boolean = False

        Try
            Dim vContent As String
            Dim vContent64 As String

            ' GetEncoding(None) gives Encoding.Default; ReadAllText still honours a byte order
            ' mark in the file over the encoding passed.
            vContent = IO.File.ReadAllText(vFileOrig, GetEncoding(encodeMode))
            ' UTF-8 here matches GetJsonFileData and ConvertBase64ToText, which both decode
            ' FileContent as UTF-8.
            vContent64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(vContent))

            fileData.Add("FileName", Path.GetFileName(vFileOrig))
            fileData.Add("Extension", Path.GetExtension(vFileOrig))
            fileData.Add("CreationTime", IO.File.GetCreationTime(vFileOrig))
            fileData.Add("LastAccessTime", IO.File.GetLastAccessTime(vFileOrig))
            fileData.Add("LastWriteTime", IO.File.GetLastWriteTime(vFileOrig))
            fileData.Add("FileContent", vContent64)

            ' Serializzazione dei dati del file in formato JSON
            Dim json As String = JsonConvert.SerializeObject(fileData)

            ' Percorso del file JSON di destinazione
            Dim vFileJson As String
            If vFileDestName <> "" Then
                vFileJson = vPathDest & "\" & vFileDestName
            Else
                vFileJson = vPathDest & "\" & Path.GetFileNameWithoutExtension(vFileOrig) & ".json"
            End If

            ' Verifica se il file JSON esiste già
            If IO.File.Exists(vFileJson) Then
                If vAskIfOverWrite = False Then
                    vOverWrite = True
                Else
                    If MsgBox("Vuoi sovrascrivere il file?", vbQuestion + vbYesNo) = vbYes Then
                        vOverWrite = True
                    Else
                        Return False
                    End If

                    Try
                        Kill(vFileJson)
                    Catch ex As Exception
                        MsgBox("Non è possibile sovrascrivere il file", vbExclamation)
                        Return False
                    End Try
                End If
            End If

            ' Scrittura del codice JSON nel file di destinazione
            IO.File.WriteAllText(vFileJson, json)

            vRes = True

        Catch ex As Exception
            vRes = False
        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Returns Width and Height in pixels under those two keys. Disposing the image releases the
    ''' lock Image.FromFile keeps on the file; an exception from FromFile reaches the caller.
    ''' </summary>
    Public Function GetImageSize(FileName As String) As Dictionary(Of String, Integer)
        Dim vImage As Drawing.Image = Drawing.Image.FromFile(FileName)
        Dim sRes As New Dictionary(Of String, Integer)
        Dim ImageSize As Size = vImage.Size()

        sRes.Add("Width", ImageSize.Width)
        sRes.Add("Height", ImageSize.Height)

        vImage.Dispose()
        vImage = Nothing

        Return sRes
    End Function

    ''' <summary>
    ''' FromFile runs before the Try, so a missing or invalid file still raises to the caller; 0
    ''' comes back only when reading Width itself fails.
    ''' </summary>
    Public Function GetImageWidth(FileName As String) As Integer
        Dim vImage As Drawing.Image = Drawing.Image.FromFile(FileName)
        Dim vRes As Integer = 0

        Try
            vRes = vImage.Width

            vImage.Dispose()
            vImage = Nothing

            Return vRes

        Catch ex As Exception
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetImageWidth, for the height.
    ''' </summary>
    Public Function GetImageHeight(FileName As String) As Integer
        Dim vImage As Drawing.Image = Drawing.Image.FromFile(FileName)
        Dim vRes As Integer = 0

        Try
            vRes = vImage.Height()

            vImage.Dispose()
            vImage = Nothing

            Return vRes

        Catch ex As Exception
            Return 0

        End Try

    End Function

    '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    Private Function GetEncoding(encodeFile As EncodeMode) As Encoding
        ' Every EncodeMode member has a case, so Nothing comes back only for a value outside the
        ' enum, and ReadAllText rejects a Nothing encoding.
        Dim vRes As Encoding = Nothing

        Select Case encodeFile
            Case EncodeMode.None
                ' On .NET Framework Encoding.Default is the system ANSI code page, so the same
                ' file can read differently on machines with different regional settings.
                vRes = Encoding.Default

            Case EncodeMode.Ascii
                vRes = Encoding.ASCII

            Case EncodeMode.BigEndianUnicode
                vRes = Encoding.BigEndianUnicode

            Case EncodeMode.Unicode
                vRes = Encoding.Unicode

            Case EncodeMode.UTF32
                vRes = Encoding.UTF32

            Case EncodeMode.UTF7
                vRes = Encoding.UTF7

            Case EncodeMode.UTF8
                vRes = Encoding.UTF8

        End Select

        Return vRes
    End Function

    '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    Private Function FileJson2Dictionary(vFileOrig As String) As Dictionary(Of String, Object)
        ' Json.NET fills the object values with its own types: date strings become DateTime, and
        ' numbers become Int64 or Double.
        Dim jsonCode As String = IO.File.ReadAllText(vFileOrig)
        Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(jsonCode)
    End Function

    ''' <summary>
    ''' Reads a packed JSON file back into a clsFileJson, keeping the Base64 text as Base64FileData
    ''' and the decoded text as FileContent. A missing key raises KeyNotFoundException to the
    ''' caller.
    ''' </summary>
    Public Function GetJsonFileData(vFileOrig As String) As clsFileJson
        Dim sRes As Dictionary(Of String, Object) = FileJson2Dictionary(vFileOrig)
        Dim oRes As New clsFileJson

        ' Stringa contenente le intestazioni delle sezioni
        Const cSections = "<PackData#<Shapes#<Technical#<Block#<Parts#<Plates#<NestInfo#<NestResult#<Geometry2D#<Viewports"
        ' Each entry opens a section. A line containing one starts a block that runs to the line
        ' containing the same name with '</', so '<Parts' closes at '</Parts'. A closing line
        ' never matches an opener, because the slash sits between '<' and the name.
        Dim vSects() As String = cSections.Split("#")

        Dim vCSect As String = ""

        With oRes
            ' The dates arrive as DateTime because Json.NET parsed the date strings when it filled
            ' the dictionary.
            .FileName = sRes("FileName")
            .Extension = sRes("Extension")
            .CreationTime = sRes("CreationTime")
            .LastAccessTime = sRes("LastAccessTime")
            .LastWriteTime = sRes("LastWriteTime")
            .Base64FileData = sRes("FileContent")

            Dim vContent64 As String = sRes("FileContent")
            ' FileContent is decoded as UTF-8, matching how both packing methods fill it; invalid
            ' Base64 raises FormatException.
            Dim vContent64Orig As String = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(vContent64))
            Dim vContent64Formatted As String = ""

            ' The extension checked is that of vFileOrig, the JSON file itself, lowercased, not
            ' the stored Extension; '.nrp' and anything that starts with it, such as '.nrpx',
            ' select the filter.
            If Path.GetExtension(vFileOrig).ToLower.StartsWith(".nrp") Then
                ' The pieces from this split can still carry a CR or LF; the Replace below strips
                ' both so section names are matched on bare text.
                Dim stringLines As String() = vContent64Orig.Split(ControlChars.CrLf)

                Dim vFound As Boolean = False
                Dim vSB As New StringBuilder

                For Each vLine As String In stringLines
                    vLine = vLine.Replace(Chr(13), "").Replace(Chr(10), "")
                    ' Outside a block, only a line holding a section opener starts one, and every
                    ' other line is dropped. The opener line is trimmed here, and the vFound check
                    ' further down appends it.
                    If Not vFound Then
                        For Each vChkSect As String In vSects
                            If vLine.Contains(vChkSect) Then
                                vLine = vLine.Trim
                                vFound = True
                                vCSect = vChkSect.Replace("<", "</")
                                Exit For
                            End If
                        Next
                    Else
                        ' Inside a block, lines are kept untrimmed until the matching closer,
                        ' which is appended trimmed. vFound then turns False, so the check below
                        ' does not append the closer twice. Openers of other sections inside a
                        ' block are kept as plain content.
                        If vLine.Contains(vCSect) Then
                            vSB.AppendLine(vLine.Trim)
                            vCSect = ""
                            vFound = False
                        End If
                    End If

                    ' Example: '  <Parts a=1>', 'x', '  </Parts>', 'y' gives '<Parts a=1>', 'x',
                    ' '</Parts>', and 'y' is dropped. A block with no closer keeps everything to
                    ' the end of the text.
                    If vFound Then
                        vSB.AppendLine(vLine)
                    End If
                Next

                ' AppendLine ends every kept line, the last one included, with the platform
                ' newline.
                vContent64Formatted = vSB.ToString

            Else
                vContent64Formatted = vContent64Orig

            End If

            ' For other extensions FileContent is the full decoded text with no filtering.
            .FileContent = vContent64Formatted

        End With

        Return oRes
    End Function

    ''' <summary>
    ''' Recreates a file from a packed JSON file. The text from GetJsonFileData, filtered when the
    ''' JSON file's extension starts with .nrp, is written to vPathDest, and the three stored
    ''' timestamps are put back. Returns False on any exception or when the user declines to
    ''' overwrite.
    ''' </summary>
    Public Function FileJson2TextFile(vFileOrig As String, vPathDest As String, Optional vFileDestName As String = "", Optional vAskIfOverWrite As Boolean = True) As Boolean
        Dim vRes As Boolean
        Dim vOverWrite As Boolean = False

        Try
            Dim vFileText As String

            ' The packed file is read and decoded once, and the With block reuses that result for
            ' the name, content and timestamps.
            With GetJsonFileData(vFileOrig)
                If vFileDestName <> "" Then
                    vFileText = vPathDest & "\" & vFileDestName
                Else
                    ' Path.GetFileName keeps only the name part of the stored FileName, so the
                    ' output always lands in vPathDest.
                    vFileText = vPathDest & "\" & Path.GetFileName(.FileName)
                End If

                If IO.File.Exists(vFileText) Then
                    If vAskIfOverWrite = False Then
                        vOverWrite = True
                    Else
                        If MsgBox("Vuoi sovrascrivere il file?", vbQuestion + vbYesNo) = vbYes Then
                            vOverWrite = True
                        Else
                            Return False
                        End If

                        Try
                            Kill(vFileText)
                        Catch ex As Exception
                            MsgBox("Non è possibile sovrascrivere il file", vbExclamation)
                            Return False
                        End Try
                    End If
                End If

                ' WriteAllText writes UTF-8 without a byte order mark whatever encoding the source
                ' had, and replaces an existing file.
                IO.File.WriteAllText(vFileText, .FileContent)

                ' The timestamps are set only after the content is written, because writing would
                ' reset them.
                IO.File.SetCreationTime(vFileText, .CreationTime)
                IO.File.SetLastAccessTime(vFileText, .LastAccessTime)
                IO.File.SetLastWriteTime(vFileText, .LastWriteTime)

            End With

            vRes = True

        Catch ex As Exception
            vRes = False
        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Returns the decoded text of one section of a JSON written by StatsConvToJsonFile. The name
    ''' is lowercased, so 'Stat' finds the 'stat' key, and an unknown name returns an empty string;
    ''' the keys written are stat, text, job and data.
    ''' </summary>
    Public Function StatsGetData(vFileName As String, section As String) As String
        Dim sRes As String = ReadFile(vFileName)
        Dim scopeStat As Dictionary(Of String, String)

        ' Values are read as strings, so every key must map to a string, which is how
        ' StatsConvToJsonFile writes them.
        scopeStat = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(sRes)

        ' Verifica se il dizionario contiene la sezione richiesta
        If scopeStat.ContainsKey(section.ToLower) Then
            ' Ottieni il valore associato alla sezione
            Dim statValue As String = scopeStat(section.ToLower)

            Return ConvertBase64ToText(statValue)
        Else
            ' Il dizionario non contiene la sezione richiesta
            Return ""

        End If

    End Function

    ''' <summary>
    ''' Bundles four sibling files that share vFileOrig's base name, with extensions .stat, .txt,
    ''' .job and .tmp, into one JSON object, each stored as Base64 of the file's text. A missing
    ''' sibling is stored as an empty string, since ReadFile returns "" for it. There is no Try, so
    ''' I/O errors propagate to the caller.
    ''' </summary>
    Public Function StatsConvToJsonFile(vFileOrig As String, vPathDest As String, Optional vFileDestName As String = "", Optional vAskIfOverWrite As Boolean = True) As Boolean
        Dim fileData As New Dictionary(Of String, String)
        Dim vRes As Boolean

        ' Only the last extension is removed: 'data\job.v2.nc' gives the base 'data\job.v2', so
        ' the siblings looked for are 'job.v2.stat' and so on.
        Dim vExte As String = vFileOrig.Split(".").Last
        Dim vBaseFileName As String = vFileOrig.Substring(0, vFileOrig.Length - (vExte.Length + 1))
        Dim vFilePath As String = vBaseFileName & ".stat"
        Dim vContent64 As String

        vContent64 = ConvertFileToBase64String(vFilePath)
        fileData.Add("stat", vContent64)

        vFilePath = vBaseFileName & ".txt"
        vContent64 = ConvertFileToBase64String(vFilePath)
        fileData.Add("text", vContent64)

        vFilePath = vBaseFileName & ".job"
        vContent64 = ConvertFileToBase64String(vFilePath)
        fileData.Add("job", vContent64)

        vFilePath = vBaseFileName & ".tmp"
        vContent64 = ConvertFileToBase64String(vFilePath)
        ' The .tmp content is stored under the key 'data', not 'tmp', so StatsGetData has to be
        ' asked for 'data' to read it.
        fileData.Add("data", vContent64)

        ' Serializzazione dei dati del file in formato JSON
        Dim json As String = JsonConvert.SerializeObject(fileData)

        ' Percorso del file JSON di destinazione
        Dim vFileJson As String
        If vFileDestName <> "" Then
            vFileJson = vPathDest & "\" & vFileDestName
        Else
            ' The default JSON name is vFileOrig's name without its last extension, placed in
            ' vPathDest.
            vFileJson = vPathDest & "\" & Path.GetFileNameWithoutExtension(vFileOrig) & ".json"
        End If

        ' Verifica se il file JSON esiste già
        If IO.File.Exists(vFileJson) Then
            ' With vAskIfOverWrite False the existing file is simply replaced by WriteAllText.
            ' With it True, answering No returns False, and a failed delete shows a message and
            ' returns False.
            If vAskIfOverWrite = True Then
                If MsgBox("Vuoi sovrascrivere il file?", vbQuestion + vbYesNo) = vbNo Then
                    Return False
                End If

                Try
                    Kill(vFileJson)
                Catch ex As Exception
                    MsgBox("Non è possibile sovrascrivere il file", vbExclamation)
                    Return False
                End Try

            End If
        End If

        ' Scrittura del codice JSON nel file di destinazione
        IO.File.WriteAllText(vFileJson, json)

        vRes = True

        Return vRes
    End Function

    ''' <summary>
    ''' Decodes Base64 and reads the bytes as UTF-8, the inverse of ConvertTextToBase64: 'YWJj'
    ''' gives 'abc'. Invalid Base64 raises FormatException.
    ''' </summary>
    Public Function ConvertBase64ToText(text64 As String) As String
        Dim vRes As String

        ' Conversione in stringa di bit tramite la codifica indicata
        vRes = Encoding.UTF8.GetString(Convert.FromBase64String(text64))

        Return vRes
    End Function

    Public Function ConvertTextToBase64(text As String) As String
        Dim vRes As String

        ' Conversione in base64 tramite la codifica indicata
        vRes = Convert.ToBase64String(Encoding.UTF8.GetBytes(text))

        Return vRes
    End Function

    ''' <summary>
    ''' Reads the file as text and encodes it as UTF-8 Base64. A missing file yields an empty
    ''' string, because ReadFile returns "" and its Base64 is empty. Binary files are not kept
    ''' byte-exact because of the text read.
    ''' </summary>
    Public Function ConvertFileToBase64String(FileName As String) As String
        Dim vText As String = ReadFile(FileName)
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(vText))
    End Function

    ''' <summary>
    ''' A missing file returns an empty string instead of raising. ReadAllText detects the encoding
    ''' from a byte order mark and otherwise reads UTF-8.
    ''' </summary>
    Public Function ReadFile(FileName As String) As String
        If System.IO.File.Exists(FileName) Then
            Return System.IO.File.ReadAllText(FileName)
        Else
            Return ""

        End If
    End Function

    ''' <summary>
    ''' Any write error returns False instead of raising; an existing file is replaced.
    ''' </summary>
    Public Function WriteFile(FileName As String, text As String) As Boolean
        Try
            ' Scrittura del testo nel file di destinazione
            IO.File.WriteAllText(FileName, text)

            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function

    ' LANBEMEX
    Private Function GetTableCanoni(myPIVA As String, connStr As String, tableName As String, Mese As Integer, ByRef vError As String) As DataTable
        ' Returns the canoni with TCanone=0 whose owner's PartitaIVA matches myPIVA. Anagrafica is
        ' joined a second time, as Anagrafica_1, to add the PartitaIVA of the party referenced by
        ' TAnagR and CAnagR, since both parties come from the same table.
        Dim SQL As String
        Dim Res As DataTable

        ' Mese 0 returns every such canone. A month from 1 to 12 also joins CanoniScad and keeps
        ' only canoni with a CanoniScad row for that month, and a canone with several such rows
        ' appears once per row.
        If Mese = 0 Then ' Fatture Singole
            SQL = "SELECT Canoni.CCanone, Canoni.TCanone, Canoni.DataIni, Canoni.DCanone, Canoni.DataEnd, Canoni.QtaOre, Canoni.Importo, Canoni.FatturaSingola, Canoni.TAnagR, Canoni.CAnagR, Canoni.DataIns, Canoni.Stato, Anagrafica_1.PartitaIVA "
            SQL &= "FROM (Canoni INNER JOIN Anagrafica ON (Canoni.TAnag = Anagrafica.TAnag) AND (Canoni.CAnag = Anagrafica.CAnag)) INNER JOIN Anagrafica AS Anagrafica_1 ON (Canoni.CAnagR = Anagrafica_1.CAnag) AND (Canoni.TAnagR = Anagrafica_1.TAnag) "
            SQL &= "WHERE Anagrafica.PartitaIVA=" & MkStr(myPIVA)
            SQL &= " AND Canoni.TCanone=0"
        Else
            SQL = "SELECT Canoni.CCanone, Canoni.TCanone, Canoni.DataIni, Canoni.DCanone, Canoni.DataEnd, Canoni.QtaOre, Canoni.Importo, Canoni.FatturaSingola, Canoni.TAnagR, Canoni.CAnagR, Canoni.DataIns, Canoni.Stato, Anagrafica_1.PartitaIVA "
            SQL &= "FROM ((Canoni INNER JOIN Anagrafica ON (Canoni.TAnag = Anagrafica.TAnag) AND (Canoni.CAnag = Anagrafica.CAnag)) INNER JOIN CanoniScad ON Canoni.CCanone = CanoniScad.CCanone) INNER JOIN Anagrafica AS Anagrafica_1 ON (Canoni.CAnagR = Anagrafica_1.CAnag) AND (Canoni.TAnagR = Anagrafica_1.TAnag) "
            SQL &= "WHERE Anagrafica.PartitaIVA=" & MkStr(myPIVA)
            ' Mese is concatenated as a number, so CanoniScad.Mese is compared numerically.
            SQL &= " AND CanoniScad.Mese=" & Mese.ToString
            SQL &= " AND Canoni.TCanone=0"
        End If

        ' Errors come back through vError and an empty table, because OpenQuery_AccessDtReader
        ' does not raise.
        Res = OpenQuery_AccessDtReader(connStr, SQL, tableName, vError)

        Return Res
    End Function

    ''' <summary>
    ''' Wraps GetTableFromLanbemex and converts its DataTable to an in-memory ADODB.Recordset for
    ''' COM callers, passing vError through.
    ''' </summary>
    Public Function GetADORSetFromLANBEMEX(myPIVA As String, tblType As LanbemexTables, Optional connStr As String = "", Optional tableName As String = "", Optional SQL As String = "", Optional Anno As Integer = 0, Optional Mese As Integer = 0, Optional ByRef vError As String = "") As ADODB.Recordset
        Dim Res As DataTable = GetTableFromLanbemex(myPIVA, tblType, connStr, tableName, SQL, Anno, Mese, vError)

        Return ConvertDt2Rcs(Res)
    End Function

    ''' <summary>
    ''' Builds the Access query for the chosen LANBEMEX table, filtered by the customer's
    ''' PartitaIVA, or runs SQL as given when it is not empty. vError is cleared first and
    ''' afterwards reflects the last query run.
    ''' </summary>
    Public Function GetTableFromLanbemex(myPIVA As String, tblType As LanbemexTables, Optional connStr As String = "", Optional tableName As String = "", Optional SQL As String = "", Optional Anno As Integer = 0, Optional Mese As Integer = 0, Optional ByRef vError As String = "") As DataTable
        Dim vRes As DataTable
        Dim vTmp As DataTable
        Dim vTmp2 As DataTable
        Dim vSQLWhere As String = ""

        vError = ""

        ' tableName survives only for LanbemexTables.None; every other type overwrites it below.
        Dim vTableName As String = IIf(tableName = "", "table", tableName)

        Select Case tblType
            Case LanbemexTables.Canoni
                vTableName = "canoni"
            Case LanbemexTables.CanoniDett
                vTableName = "canonidett"
            Case LanbemexTables.CanoniScad
                vTableName = "canoniscad"
            Case LanbemexTables.CanoniPause
                vTableName = "canonipause"
            Case LanbemexTables.Clienti
                vTableName = "clienti"
            Case LanbemexTables.AllAnag
                vTableName = "allanag"
            Case LanbemexTables.Materiali
                vTableName = "materiale"
            Case LanbemexTables.Rapportini
                vTableName = "rapportini"

        End Select

        ' An empty connStr falls back to a built-in Jet 4.0 connection to an .mdb file.
        If connStr = "" Then
            connStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=D:\DBases\VelriVan\lanbemex.mdb;"
        End If

        If SQL = "" Then
            Select Case tblType
                Case LanbemexTables.Canoni
                    vRes = GetTableCanoni(myPIVA, connStr, vTableName, Mese, vError)

                Case LanbemexTables.CanoniDett
                    ' Detail tables are built in two steps. The query with CCanone=-1 supplies the
                    ' column layout, and then each parent canone's rows are fetched and imported,
                    ' so the result follows the parent order. Mese narrows only the parents, not
                    ' the detail rows.
                    vTmp = GetTableCanoni(myPIVA, connStr, vTableName, Mese, vError)
                    SQL = "SELECT * FROM CanoniDett WHERE CCanone=-1"
                    vRes = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)

                    For Each vRowCan As DataRow In vTmp.Rows
                        ' CCanone is concatenated unquoted, so it must be numeric; ImportRow
                        ' copies the values into vRes by column name.
                        SQL = "SELECT * FROM CanoniDett WHERE CCanone=" & vRowCan.Item("CCanone")
                        vTmp2 = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)
                        For Each vRow As DataRow In vTmp2.Rows
                            vRes.ImportRow(vRow)
                        Next

                    Next

                Case LanbemexTables.CanoniScad
                    ' Same two-step build as CanoniDett, for CanoniScad; CanoniPause below follows
                    ' it too.
                    vTmp = GetTableCanoni(myPIVA, connStr, vTableName, Mese, vError)
                    SQL = "SELECT * FROM CanoniScad WHERE CCanone=-1"
                    vRes = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)

                    For Each vRowCan As DataRow In vTmp.Rows
                        SQL = "SELECT * FROM CanoniScad WHERE CCanone=" & vRowCan.Item("CCanone")
                        vTmp2 = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)
                        For Each vRow As DataRow In vTmp2.Rows
                            vRes.ImportRow(vRow)
                        Next

                    Next

                Case LanbemexTables.CanoniPause
                    vTmp = GetTableCanoni(myPIVA, connStr, vTableName, Mese, vError)
                    SQL = "SELECT * FROM CanoniPause WHERE CCanone=-1"
                    vRes = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)

                    For Each vRowCan As DataRow In vTmp.Rows
                        SQL = "SELECT * FROM CanoniPause WHERE CCanone=" & vRowCan.Item("CCanone")
                        vTmp2 = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)
                        For Each vRow As DataRow In vTmp2.Rows
                            vRes.ImportRow(vRow)
                        Next
                    Next

                ' Collects the TAnag/CAnag pairs of every party referenced by a canone or a
                ' prestazione of the customer, drops duplicates, and returns those parties' full
                ' Anagrafica rows sorted by TAnag and then CAnag.
                Case LanbemexTables.Clienti
                    SQL = "SELECT Anagrafica.TAnag, Anagrafica.CAnag "
                    SQL &= "FROM (Canoni INNER JOIN Anagrafica ON (Canoni.TAnagR = Anagrafica.TAnag) AND (Canoni.CAnagR = Anagrafica.CAnag)) INNER JOIN Anagrafica AS Anagrafica_1 ON (Canoni.TAnag = Anagrafica_1.TAnag) AND (Canoni.CAnag = Anagrafica_1.CAnag) "
                    SQL &= "WHERE (((Anagrafica_1.PartitaIVA)=" & MkStr(myPIVA) & ")) "
                    SQL &= "GROUP BY Anagrafica.TAnag, Anagrafica.CAnag; "
                    vTmp = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)
                    ' vTmp2 holds only the two key columns, copied from the first query's schema,
                    ' so pairs from the second query can be imported into it.
                    vTmp2 = New DataTable
                    With vTmp2
                        .Columns.Add(vTmp.Columns.Item(0).ColumnName, vTmp.Columns.Item(0).DataType)
                        .Columns.Add(vTmp.Columns.Item(1).ColumnName, vTmp.Columns.Item(1).DataType)
                    End With

                    For Each vRowCan As DataRow In vTmp.Rows
                        vTmp2.ImportRow(vRowCan)
                    Next

                    vTmp = Nothing

                    SQL = "SELECT Anagrafica.TAnag, Anagrafica.CAnag "
                    SQL &= "FROM (Prestazioni INNER JOIN Anagrafica AS Anagrafica_1 ON (Prestazioni.CCliente = Anagrafica_1.CAnag) AND (Prestazioni.TCliente = Anagrafica_1.TAnag)) INNER JOIN Anagrafica ON (Prestazioni.CAnagR = Anagrafica.CAnag) AND (Prestazioni.TAnagR = Anagrafica.TAnag) "
                    SQL &= "GROUP BY Anagrafica.TAnag, Anagrafica.CAnag, Anagrafica_1.PartitaIVA "
                    SQL &= "HAVING (((Anagrafica_1.PartitaIVA)=" & MkStr(myPIVA) & ")); "
                    vTmp = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)

                    For Each vRowCanOut As DataRow In vTmp.Rows
                        ' A pair already collected from the canoni query is skipped. The filter
                        ' concatenates the values unquoted, so TAnag and CAnag must be numeric;
                        ' column lookup in Select ignores case, so 'Canag' finds CAnag.
                        Dim vRowss() As DataRow = vTmp2.Select("TAnag=" & vRowCanOut.Item("TAnag") & " AND CAnag=" & vRowCanOut.Item("Canag"))
                        If vRowss.Length = 0 Then
                            vTmp2.ImportRow(vRowCanOut)
                        End If

                    Next

                    vTmp = Nothing

                    SQL = "SELECT * "
                    SQL &= "FROM Anagrafica; "
                    ' The whole Anagrafica table is read once and filtered in memory for each
                    ' collected pair, instead of being queried once per pair.
                    vTmp = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)
                    vRes = New DataTable
                    For Each vCol As DataColumn In vTmp.Columns
                        vRes.Columns.Add(vCol.ColumnName, vCol.DataType)
                    Next

                    ' An empty filter with the sort 'Tanag,Canag' returns all collected pairs in
                    ' order, and that order decides the output order.
                    For Each vRowCanOut As DataRow In vTmp2.Select("", "Tanag,Canag")
                        Dim vRows() As DataRow = vTmp.Select("TAnag=" & vRowCanOut.Item("TAnag") & " AND CAnag=" & vRowCanOut.Item("Canag"))
                        For Each vRowCan As DataRow In vRows
                            vRes.ImportRow(vRowCan)
                        Next
                    Next

                Case LanbemexTables.AllAnag
                    SQL = "SELECT * "
                    SQL &= "FROM Anagrafica "
                    ' AllAnag applies no PartitaIVA filter: it returns every Anagrafica row with
                    ' TAnag below 3.
                    SQL &= "WHERE TAnag<3 "
                    vRes = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)

                Case LanbemexTables.Materiali
                    vRes = Nothing

                Case LanbemexTables.Rapportini
                    SQL = "SELECT Anagrafica_1.PartitaIVA, Prestazioni.ID, Prestazioni.CPrestazione, Prestazioni.NPrestazione, Prestazioni.CSoggetto, Prestazioni.TCliente, Prestazioni.CCliente, Prestazioni.Data, Prestazioni.Ore, Prestazioni.Minuti, Prestazioni.Tariffa, Prestazioni.Note, Prestazioni.CValutaP, Prestazioni.Uscita, Prestazioni.TariffaU, Prestazioni.TipoDocRif, Prestazioni.NDocRif, Prestazioni.Costo, Prestazioni.TAnagR, Prestazioni.CAnagR, Prestazioni.Bool1, Prestazioni.nrapp, Prestazioni.Closed, Prestazioni.IDRif, Prestazioni.CCommessa "
                    SQL &= "FROM (Prestazioni INNER JOIN Anagrafica ON (Prestazioni.TCliente = Anagrafica.TAnag) AND (Prestazioni.CCliente = Anagrafica.CAnag)) INNER JOIN Anagrafica AS Anagrafica_1 ON (Prestazioni.TAnagR = Anagrafica_1.TAnag) AND (Prestazioni.CAnagR = Anagrafica_1.CAnag) "
                    SQL &= "WHERE Anagrafica.PartitaIVA=" & MkStr(myPIVA)

                    ' A month filter applies only together with a year: Anno > 0 with Mese 0
                    ' selects the whole year, and Mese is ignored when Anno is 0.
                    If Anno > 0 Then
                        ' Year() and Month() with the [Table]![Field] form are Access SQL, so this
                        ' query depends on the Jet provider.
                        SQL &= " AND Year([Prestazioni]![Data])=" & Anno.ToString
                        If Mese > 0 Then
                            SQL &= " AND Month([Prestazioni]![Data])=" & Mese.ToString
                        End If
                    End If

                    vRes = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)

                Case LanbemexTables.None
                    Return Nothing
            End Select
        Else
            ' Custom SQL runs unchanged against connStr, with no PartitaIVA filter added.
            vRes = OpenQuery_AccessDtReader(connStr, SQL, vTableName, vError)
        End If

        Return vRes

    End Function

    ''' <summary>
    ''' Same wrapping as GetADORSetFromLANBEMEX, for the MySQL source.
    ''' </summary>
    Public Function GetADORSetFromNG(tblType As NGTables, Optional connStr As String = "", Optional tableName As String = "", Optional SQL As String = "", Optional Anno As Integer = 0, Optional Mese As Integer = 0, Optional ByRef vError As String = "") As ADODB.Recordset
        Dim Res As DataTable = GetTableFromNG(tblType, connStr, tableName, SQL, Anno, Mese, vError)

        Return ConvertDt2Rcs(Res)
    End Function

    ''' <summary>
    ''' Reads one MySQL table, or custom SQL, and maps typed results to the LANBEMEX column names
    ''' through the Adjust functions. Custom SQL with a typed tblType must return every column of
    ''' that table, which a probe query checks; otherwise vError explains and Nothing is returned.
    ''' </summary>
    Public Function GetTableFromNG(tblType As NGTables, Optional connStr As String = "", Optional tableName As String = "", Optional SQL As String = "", Optional Anno As Integer = 0, Optional Mese As Integer = 0, Optional ByRef vError As String = "") As DataTable
        Dim vRes As DataTable
        Dim sSQLTest As String = ""

        vError = ""

        Dim vTableName As String = "table"

        ' An empty connStr falls back to a built-in MySQL connection string.
        If connStr = "" Then
            connStr = "server=203.0.113.10;user=mrp;database=test;port=3306;password=YOUR_PASSWORD;"
        End If

        If SQL = "" Then
            Select Case tblType
                Case NGTables.Canoni
                    SQL = "SELECT * FROM `CanoniMRP` "
                    ' The month columns are named '01' to '12' and hold 1 when the month applies,
                    ' so Mese 3 adds WHERE `03` = 1; Mese 0 returns all canoni.
                    If Mese > 0 Then
                        SQL &= "WHERE `" & Mese.ToString("00") & "` = 1"
                    End If
                Case NGTables.Clienti
                    SQL = "SELECT idsubcliente, nominativo as ragsoc1, piva as partitaiva FROM `ClientiMrp`"
                Case NGTables.Materiali
                    ' With a year, materials are joined to their reports and filtered by the
                    ' report's anno and mese, which are compared as text, so Mese 7 is matched as
                    ' '07'. This form selects only seven columns, which AdjustMateriale then
                    ' renames.
                    If Anno = 0 Then
                        SQL = "SELECT * FROM `MaterialeMrp`"
                    Else
                        SQL = "SELECT MaterialeMrp.numrapportino, MaterialeMrp.materiale, MaterialeMrp.quantita, MaterialeMrp.importounitario, MaterialeMrp.nserie, MaterialeMrp.nominativo, MaterialeMrp.pivacliente "
                        SQL &= "FROM RapportiniMrp INNER JOIN MaterialeMrp ON RapportiniMrp.numrapportino = MaterialeMrp.numrapportino "
                        SQL &= "WHERE RapportiniMrp.anno='" & Anno.ToString & "'"
                        If Mese > 0 Then
                            SQL &= " AND RapportiniMrp.mese='" & Mese.ToString("00") & "'"
                        End If
                    End If
                Case NGTables.Rapportini
                    SQL = "SELECT * FROM `RapportiniMrp` "
                    If Anno > 0 Then
                        SQL &= "WHERE anno='" & Anno.ToString & "'"
                        If Mese > 0 Then
                            SQL &= " AND mese='" & Mese.ToString("00") & "'"
                        End If
                    End If
                Case NGTables.None
                    Return Nothing
            End Select
        Else
            ' For custom SQL each typed tblType gets a probe query on the real table, with a
            ' condition meant to match no row, used only to read the table's full column list.
            Select Case tblType
                Case NGTables.Canoni
                    sSQLTest = "SELECT * FROM `CanoniMRP` "
                    sSQLTest &= "WHERE id=0"
                Case NGTables.Clienti
                    sSQLTest = "SELECT * FROM `ClientiMrp` "
                    sSQLTest &= "WHERE idsubcliente=0"
                Case NGTables.Materiali
                    sSQLTest = "SELECT * FROM `MaterialeMrp` "
                    sSQLTest &= "WHERE numrapportino=0"
                Case NGTables.Rapportini
                    sSQLTest = "SELECT * FROM `RapportiniMrp` "
                    sSQLTest &= "WHERE numrapportino=0"
                Case NGTables.None
                    sSQLTest = ""
            End Select
        End If

        ' Typed tables get fixed names; None keeps tableName, or uses 'nonamed' when it is empty.
        Select Case tblType
            Case NGTables.Canoni
                vTableName = "canoni"
            Case NGTables.Clienti
                vTableName = "clienti"
            Case NGTables.Materiali
                vTableName = "materiale"
            Case NGTables.Rapportini
                vTableName = "rapportini"
            Case NGTables.None
                If tableName = "" Then
                    vTableName = "nonamed"
                Else
                    vTableName = tableName
                End If
        End Select

        ' The main query runs before the probe, and each call resets vError.
        vRes = OpenQuery_MySQLDtReader(connStr, SQL, vTableName, vError)

        ' Every probe column must appear, by exact name, in the custom result. If the probe query
        ' itself fails, its empty table has no columns and the check passes.
        If sSQLTest <> "" Then
            Dim vCtrTable As DataTable = OpenQuery_MySQLDtReader(connStr, sSQLTest, vTableName, vError)
            For Each vCol As DataColumn In vCtrTable.Columns
                Dim vFound As Boolean = False

                For Each vColChk As DataColumn In vRes.Columns
                    If vColChk.ColumnName = vCol.ColumnName Then
                        vFound = True
                        Exit For
                    End If
                Next

                If Not vFound Then
                    vError = "ATTENZIONE: La query personalizzata di tipo '" & vTableName & "' deve riportare tutte le colonne della tabella!"
                    vError &= vbNewLine & "Per query libere impostare 'tblType = NGTables.None'"
                    Return Nothing
                End If
            Next

            vCtrTable = Nothing
        End If

        ' Each typed result goes through its Adjust function, which renames columns to the LANBEMEX
        ' names. Clienti and None come back as read.
        If tblType = NGTables.Rapportini Then
            Return AdjustRapportini(vRes)

        ElseIf tblType = NGTables.Materiali Then
            Return AdjustMateriale(vRes)

        ElseIf tblType = NGTables.Canoni Then
            Return AdjustCanoni(vRes, connStr)

        ElseIf tblType = NGTables.Clienti Then
            Return vRes

        Else
            Return vRes

        End If

    End Function

    ''' <summary>
    ''' Copies the rows into a new table of the same name. importounitario is renamed importo as
    ''' Double, pivacliente becomes partitaiva and nominativo becomes ragsoc1, and each renamed
    ''' column stays in its original position; every other column keeps its name and type.
    ''' </summary>
    Private Function AdjustMateriale(dt As DataTable) As DataTable
        Dim dtRes As New DataTable(dt.TableName)
        With dtRes
            For Each vCol As DataColumn In dt.Columns
                If vCol.ColumnName = "importounitario" Then
                    .Columns.Add("importo", GetType(Double))
                ElseIf vCol.ColumnName = "pivacliente" Then
                    .Columns.Add("partitaiva", GetType(String))
                ElseIf vCol.ColumnName = "nominativo" Then
                    .Columns.Add("ragsoc1", GetType(String))
                Else
                    .Columns.Add(vCol.ColumnName, vCol.DataType)
                End If
            Next
        End With

        For Each vRow As DataRow In dt.Rows
            Dim vRowN As DataRow = dtRes.NewRow

            For Each vCol As DataColumn In dt.Columns
                If vCol.ColumnName <> "importounitario" And vCol.ColumnName <> "pivacliente" And vCol.ColumnName <> "nominativo" Then
                    vRowN.Item(vCol.ColumnName) = vRow.Item(vCol.ColumnName)
                End If
            Next

            ' CDbl converts with the current culture, and a DBNull value raises
            ' InvalidCastException to the GetTableFromNG caller.
            vRowN.Item("importo") = CDbl(vRow.Item("importounitario"))
            vRowN.Item("partitaiva") = vRow.Item("pivacliente")
            vRowN.Item("ragsoc1") = vRow.Item("nominativo")

            dtRes.Rows.Add(vRowN)
        Next

        Return dtRes
    End Function

    ''' <summary>
    ''' Renames the CanoniMRP columns to the LANBEMEX names and adds partitaiva, dtini and dtend. The
    ''' source must carry id, riferimentocliente, cliente, servizio, importoannuounitario, quantita,
    ''' mesein, annoin, meseoff, annooff, unatantum, importorata, rateanno and the month columns.
    ''' </summary>
    Private Function AdjustCanoni(dt As DataTable, connStr As String) As DataTable
        ' All clients are read once, so each canone can look up its PartitaIVA in memory.
        Dim sSQL As String = "SELECT * FROM `ClientiMrp`"
        Dim vTableName As String = "clienti"
        Dim vError As String = ""
        Dim dtClienti As DataTable = OpenQuery_MySQLDtReader(connStr, sSQL, vTableName, vError)

        Dim dtRes As New DataTable(dt.TableName)
        With dtRes
            For Each vCol As DataColumn In dt.Columns
                If vCol.ColumnName = "riferimentocliente" Then
                    .Columns.Add("idsubcliente", GetType(Long))
                ElseIf vCol.ColumnName = "importoannuounitario" Then
                    .Columns.Add("importotot", GetType(Double))
                ElseIf vCol.ColumnName = "cliente" Then
                    .Columns.Add("ragsoc1", GetType(String))
                ElseIf vCol.ColumnName = "mesein" Then
                    .Columns.Add("meseini", GetType(Integer))
                ElseIf vCol.ColumnName = "annoin" Then
                    .Columns.Add("annoini", GetType(Integer))
                ElseIf vCol.ColumnName = "meseoff" Then
                    .Columns.Add("meseend", GetType(Integer))
                ElseIf vCol.ColumnName = "annooff" Then
                    .Columns.Add("annoend", GetType(Integer))
                ElseIf vCol.ColumnName = "unatantum" Then
                    .Columns.Add("unatantum", GetType(Double))
                ElseIf vCol.ColumnName = "importorata" Then
                    .Columns.Add("rata", GetType(Double))
                ElseIf vCol.ColumnName = "rateanno" Then
                    .Columns.Add("nrrate", GetType(Integer))

                Else
                    .Columns.Add(vCol.ColumnName, vCol.DataType)
                End If
            Next
            ' The three added columns follow all the source columns; dtend allows DBNull so an
            ' open-ended canone can leave it empty.
            .Columns.Add("partitaiva", GetType(String))
            .Columns.Add("dtini", GetType(Date))
            .Columns.Add("dtend", GetType(Date))

            .Columns("dtend").AllowDBNull = True

        End With

        For Each vRow As DataRow In dt.Rows
            ' riferimentocliente is concatenated unquoted into the filter, so it must be numeric.
            Dim vRows() As DataRow = dtClienti.Select("idsubcliente=" & vRow("riferimentocliente"))
            Dim vRowN As DataRow = dtRes.NewRow

            ' Columns are filled by name, so a source missing any of them raises ArgumentException
            ' to the GetTableFromNG caller.
            vRowN("id") = vRow("id")
            vRowN("idsubcliente") = vRow("riferimentocliente")
            vRowN("ragsoc1") = vRow("cliente")
            vRowN("servizio") = vRow("servizio")
            vRowN("importotot") = vRow("importoannuounitario")
            vRowN("quantita") = vRow("quantita")
            vRowN("meseini") = vRow("mesein")
            vRowN("annoini") = vRow("annoin")
            ' The source marks a missing end with the text 'NULL', which becomes 0 in meseend and
            ' annoend and DBNull in dtend.
            vRowN("meseend") = IIf(vRow("meseoff") = "NULL", 0, vRow("meseoff"))
            vRowN("annoend") = IIf(vRow("annooff") = "NULL", 0, vRow("annooff"))
            ' dtini and dtend hold the last day of the start and end months, computed by
            ' GetDtCanone.
            vRowN("dtini") = GetDtCanone(vRowN("annoini"), vRowN("meseini"))
            If vRow("annooff") = "NULL" Then
                vRowN("dtend") = DBNull.Value
            Else
                vRowN("dtend") = GetDtCanone(vRowN("annoend"), vRowN("meseend"))
            End If
            vRowN("unatantum") = CDbl(vRow("unatantum"))
            ' rata is the instalment per unit: importorata 120 with quantita 4 gives 30.
            vRowN("rata") = CDbl(vRow("importorata") / vRow("quantita"))
            vRowN("nrrate") = vRow("rateanno")

            Dim vMonth As Integer = 1

            ' Copies the twelve month flags, columns '01' to '12', as Integer; the loop runs
            ' exactly twelve times.
            Do

                Dim vMonthField As String = Format(vMonth, "00")
                vRowN(vMonthField) = CInt(vRow(vMonthField))

                vMonth += 1
            Loop Until vMonth > 12

            ' partitaiva is filled only when exactly one client matches; no match or several
            ' matches leave it empty.
            If vRows.Count = 1 Then
                vRowN("partitaiva") = vRows(0).Item("piva")
            Else
                vRowN("partitaiva") = ""
            End If

            dtRes.Rows.Add(vRowN)

        Next

        Return dtRes

    End Function

    ''' <summary>
    ''' Returns the last day of the given month. One is added to the month, with 12 wrapping to
    ''' January of the next year, and one day is taken from the first of that month. Month 12 gives
    ''' 31 December of vAnno, and month 2 gives 28 or 29 February.
    ''' </summary>
    Private Function GetDtCanone(vAnno As Integer, vMese As Integer) As Date
        ' Definisci la data iniziale
        Const gg As Integer = 1

        ' Crea una variabile intermedia
        Dim mm, aa As Integer
        If vMese = 12 Then
            mm = 1
            aa = vAnno + 1
        Else
            aa = vAnno
            mm = vMese + 1
        End If

        Dim data As Date = DateSerial(aa, mm, gg)

        ' Ottieni l'ultimo giorno del mese
        Dim ultimoGiorno As Date = DateAdd(DateInterval.Day, -1, data)

        ' Restituisci il risultato
        Return ultimoGiorno
    End Function

    ''' <summary>
    ''' Maps RapportiniMrp rows to the LANBEMEX layout. giorno, mese, the entrata and uscita columns,
    ''' iva, conteggio and tecnico are dropped. anno becomes the date column data, and totore is
    ''' split into ore and min. Only the columns assigned below are filled; any other source column
    ''' kept in the schema stays DBNull.
    ''' </summary>
    Private Function AdjustRapportini(dt As DataTable) As DataTable
        Dim dtRes As New DataTable(dt.TableName)
        With dtRes
            For Each vCol As DataColumn In dt.Columns
                If vCol.ColumnName = "riferimentocliente" Then
                    .Columns.Add("idsubcliente", GetType(Long))
                ElseIf vCol.ColumnName = "pivacliente" Then
                    .Columns.Add("partitaiva", GetType(String))
                ElseIf vCol.ColumnName = "nominativo" Then
                    .Columns.Add("ragsoc1", GetType(String))
                ElseIf vCol.ColumnName = "giorno" Or vCol.ColumnName = "mese" Then
                    ' skip
                ElseIf vCol.ColumnName = "anno" Then
                    .Columns.Add("data", GetType(Date))
                ElseIf vCol.ColumnName.StartsWith("entrata") Or vCol.ColumnName.StartsWith("uscita") Then
                    ' skip
                ElseIf vCol.ColumnName = "totore" Then
                    ' totore is replaced, in its position, by two Integer columns.
                    .Columns.Add("ore", GetType(Integer))
                    .Columns.Add("min", GetType(Integer))
                ElseIf vCol.ColumnName = "taroraria" Then
                    .Columns.Add("tariffa", GetType(Double))
                ElseIf vCol.ColumnName = "iva" Or vCol.ColumnName = "conteggio" Or vCol.ColumnName = "tecnico" Then
                    ' skip
                ElseIf vCol.ColumnName = "urgenza" Then
                    .Columns.Add("urgenza", GetType(Boolean))
                Else
                    .Columns.Add(vCol.ColumnName, vCol.DataType)
                End If
            Next
        End With

        For Each vRow As DataRow In dt.Rows
            Dim vRowN As DataRow = dtRes.NewRow

            vRowN.Item("numrapportino") = vRow.Item("numrapportino")
            vRowN.Item("idsubcliente") = vRow.Item("riferimentocliente")
            vRowN.Item("ragsoc1") = vRow.Item("nominativo")
            vRowN.Item("partitaiva") = vRow.Item("pivacliente").ToString.Trim
            ' DateSerial rolls over out-of-range parts, so a mese of 13 would land in January of
            ' the following year instead of raising.
            vRowN.Item("data") = DateSerial(vRow.Item("anno"), vRow.Item("mese"), vRow.Item("giorno"))

            Dim h As Integer = 0
            Dim m As Integer = 0

            Try
                ' totore is read as hours and hundredths of an hour: '8.25' gives h 8 and m
                ' 60*25/100 = 15. A value with no dot raises when vArr(1) is read, and the empty
                ' Catch keeps h with m 0; a part that is not numeric leaves 0 in whatever was not
                ' yet set.
                Dim vArr() As String = Split(vRow.Item("totore"), ".")
                h = vArr(0)
                If vArr.Length > 0 Then
                    m = 60 * CInt(vArr(1)) / 100
                End If

            Catch ex As Exception

            End Try

            vRowN.Item("ore") = h
            vRowN.Item("min") = m

            ' Val reads the leading number with a dot as the decimal separator whatever the
            ' culture, and gives 0 for text that does not start with a number.
            vRowN.Item("tariffa") = Val(vRow.Item("taroraria"))

            ' Only the exact text 'no' gives False; any other value, including 'NO' or an empty
            ' string, gives True.
            vRowN.Item("urgenza") = IIf(vRow.Item("urgenza") = "no", False, True)

            ' oggetto and intervento must exist in the source; the schema loop kept them under
            ' their source names and types.
            vRowN.Item("oggetto") = vRow.Item("oggetto")
            vRowN.Item("intervento") = vRow.Item("intervento")

            dtRes.Rows.Add(vRowN)
        Next

        Return dtRes

    End Function

    '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    Private Function ConvertDt2Rcs(dt As DataTable, Optional CopyData As Boolean = True) As ADODB.Recordset
        ' Builds a disconnected ADODB.Recordset. Fields are appended to mirror the DataTable
        ' columns, Open with no source creates the recordset in memory, and the rows are then
        ' copied one by one with AddNew and Update.
        Dim vRes As New ADODB.Recordset

        Dim strLen As Integer = 65535

        With vRes
            For Each vCol As DataColumn In dt.Columns
                Select Case vCol.DataType
                    Case GetType(String)
                        ' String fields are capped at 4000 characters; a smaller MaxLength is used
                        ' as it is.
                        If vCol.MaxLength > 4000 Then
                            strLen = 4000
                        Else
                            strLen = vCol.MaxLength
                        End If
                        ' Strings are the only fields marked nullable; the copy loop below turns
                        ' DBNull into 0 or Nothing for the other types.
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adVarWChar, strLen, FieldAttributeEnum.adFldIsNullable)

                    Case GetType(Date)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adDate, 32, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Boolean)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adBoolean, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Byte)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adTinyInt, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Integer)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Short)
                        ' Short maps to adInteger and Decimal to adDouble, and Long maps to
                        ' adBigInt.
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Int32)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adBigInt, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Long)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adBigInt, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Single)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adSingle, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Double)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adDouble, 0, FieldAttributeEnum.adFldUnspecified)

                    Case GetType(Decimal)
                        .Fields.Append(vCol.ColumnName, DataTypeEnum.adDouble, 0, FieldAttributeEnum.adFldUnspecified)
                End Select
            Next
            ' Open with no source or connection creates an empty recordset from the appended
            ' fields, and no fields can be appended after this point.
            .Open()

        End With

        If CopyData Then
            For Each vRow As DataRow In dt.Rows
                vRes.AddNew()

                For Each vCol As DataColumn In dt.Columns
                    Select Case vCol.DataType
                        Case GetType(String)
                            vRes.Fields(vCol.ColumnName).Value = vRow(vCol.ColumnName)
                        Case GetType(Date)
                            ' DBNull dates become Nothing, and DBNull numbers and booleans become
                            ' 0, so consumers see 0 instead of Null for missing numbers. Strings
                            ' are copied as they are, DBNull included, which the nullable
                            ' attribute allows.
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), Nothing, vRow(vCol.ColumnName))
                        Case GetType(Boolean)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Byte)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Integer)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Short)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Int32)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Long)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Single)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Double)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case GetType(Decimal)
                            vRes.Fields(vCol.ColumnName).Value = IIf(IsDBNull(vRow(vCol.ColumnName)), 0, vRow(vCol.ColumnName))
                        Case Else
                            vRes.Fields(vCol.ColumnName).Value = vRow(vCol.ColumnName)
                    End Select
                Next

                ' Update commits the row buffered by AddNew before the next one starts.
                vRes.Update()

            Next
        End If

        ' After the copy loop the cursor sits on the last added row; this returns it to the first
        ' record whenever there is one.
        If vRes.RecordCount > 0 Then
            vRes.MoveFirst()
        End If


        Return vRes
    End Function

    ''' <summary>
    ''' Opens a fresh connection for each call, runs SQL with no parameters, loads every row into a
    ''' new DataTable through DataTable.Load, and then closes the reader and the connection, so
    ''' nothing stays open between calls.
    ''' </summary>
    Public Function OpenQuery_MySQLDtReader(connString As String, SQL As String, Tablename As String, ByRef vError As String) As DataTable
        Dim vRes As New DataTable

        vError = ""

        Dim myConnection As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Try
            myConnection = New MySql.Data.MySqlClient.MySqlConnection(connString)

            With myConnection
                .ConnectionString = connString
                .Open()
            End With

            ' Create a command object to execute the database query
            Dim myCommand As New MySql.Data.MySqlClient.MySqlCommand(SQL, myConnection)

            ' Execute the command
            Dim myReader As MySql.Data.MySqlClient.MySqlDataReader = myCommand.ExecuteReader()

            ' Read the resultset
            vRes.Load(myReader)
            myReader.Close()
            myReader = Nothing

            myCommand = Nothing

            myConnection.Close()
            myConnection = Nothing

        Catch ex As Exception
            ' A failure gives an empty DataTable and its message in vError, shown as well under a
            ' debugger; the connection is closed.
            vError = ex.Message & " - " & ex.TargetSite.ToString
            If Diagnostics.Debugger.IsAttached Then
                MsgBox(vError)
            End If
            If Not IsNothing(myConnection) Then myConnection.Close()
        End Try


        Return vRes
    End Function

    ''' <summary>
    ''' Same flow as OpenQuery_MySQLDtReader over OLE DB, used for the Access database with a Jet
    ''' provider string.
    ''' </summary>
    Public Function OpenQuery_AccessDtReader(connString As String, SQL As String, Tablename As String, ByRef vError As String) As DataTable
        Dim vRes As New DataTable

        vError = ""

        Dim myConnection As OleDb.OleDbConnection = Nothing
        Try
            myConnection = New OleDb.OleDbConnection(connString)

            With myConnection
                .ConnectionString = connString
                .Open()
            End With

            ' Create a command object to execute the database query
            Dim myCommand As New OleDb.OleDbCommand(SQL, myConnection)

            ' Execute the command
            Dim myReader As OleDb.OleDbDataReader = myCommand.ExecuteReader()

            ' Read the resultset
            vRes.Load(myReader)
            myReader.Close()
            myReader = Nothing

            myCommand = Nothing

            myConnection.Close()
            myConnection = Nothing

        Catch ex As Exception
            ' As in the MySQL reader, a failure returns an empty DataTable with its message in
            ' vError, and the connection is closed.
            vError = ex.Message & " - " & ex.TargetSite.ToString
            If Diagnostics.Debugger.IsAttached Then
                MsgBox(vError)
            End If
            If Not IsNothing(myConnection) Then myConnection.Close()
        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Appends the rows of a JSON array of objects to an open, updatable recordset. Each object
    ''' becomes one new record, and each key must name an existing field. On the first failure the
    ''' loop stops and vError is set; rows already updated stay in rcsW, which is returned either
    ''' way.
    ''' </summary>
    Public Function GetJSON2ADORcs(rcsW As ADODB.Recordset, vTxt As String, ByRef vError As String) As ADODB.Recordset
        Dim vField As String = ""
        Dim vFieldType As String = ""

        vError = ""

        Try
            ' The text must be a JSON array; a single object, or null, fails here or in the loop
            ' and sets vError.
            Dim jsonData As List(Of Dictionary(Of String, Object)) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(vTxt)

            For Each row As Dictionary(Of String, Object) In jsonData
                With rcsW
                    .AddNew()

                    For Each field As KeyValuePair(Of String, Object) In row
                        vField = field.Key
                        ' The field type is read before the assignment so the error message can
                        ' show it; an unknown key makes Fields() raise and lands in the Catch.
                        vFieldType = rcsW.Fields(vField).Type.ToString

                        If rcsW.Fields(vField).Type = ADODB.DataTypeEnum.adDouble Or rcsW.Fields(vField).Type = ADODB.DataTypeEnum.adSingle Then
                            .Fields(field.Key).Value = CDbl(field.Value)

                        ElseIf rcsW.Fields(vField).Type = ADODB.DataTypeEnum.adDate Then
                            vTxt = row(rcsW.Fields(vField).Name)
                            ' CDate parses strings with the current culture; a value Json.NET has
                            ' already turned into DateTime passes through unchanged.
                            .Fields(field.Key).Value = CDate(field.Value)

                        ElseIf rcsW.Fields(vField).Type = ADODB.DataTypeEnum.adBoolean Then
                            .Fields(field.Key).Value = CBool(field.Value)

                        Else
                            .Fields(field.Key).Value = field.Value

                        End If

                    Next

                    ' Update commits each object as it is processed, so a later failure does not
                    ' undo earlier rows.
                    .Update()
                End With

            Next

        Catch ex As Exception
            ' vField and vFieldType hold the key being processed when the failure happened.
            vError = ex.Message & ": " & vField & " - " & vFieldType

        End Try

        Return rcsW
    End Function

    ''' <summary>
    ''' Saves the clipboard image as a JPEG at quality 100 to ImageFileName and returns 'OK', or 'No
    ''' image to paste!' when the clipboard holds no image. Exceptions from Save are not caught and
    ''' reach the caller.
    ''' </summary>
    Public Function SaveImageFromClipBoard(ImageFileName As String) As String
        Dim vImage As Image = Clipboard.GetImage
        Dim vRes As String

        If Not IsNothing(vImage) Then
            ' An existing file is removed first; if that fails, the exception text is returned
            ' instead of 'OK'.
            If IO.File.Exists(ImageFileName) Then
                Try
                    Kill(ImageFileName)
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If

            ' The Quality parameter takes a Long value, which the 100L literal provides.
            Dim encoderParameter As New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L) ' Imposta la qualità desiderata (da 0 a 100)
            Dim imageCodec As ImageCodecInfo = GetEncoderInfo("image/jpeg") ' Specifica il formato JPEG
            Dim encoderParameters As New EncoderParameters(1)
            encoderParameters.Param(0) = encoderParameter

            vImage.Save(ImageFileName, imageCodec, encoderParameters)
            vRes = "OK"
        Else
            vRes = "No image to paste!"
        End If

        Return vRes
    End Function

    ''' <summary>
    ''' Scans the installed GDI+ encoders for an exact MIME type match and returns Nothing when none
    ''' matches.
    ''' </summary>
    Private Shared Function GetEncoderInfo(mimeType As String) As ImageCodecInfo
        Dim encoders() As ImageCodecInfo
        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        Dim j As Integer
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next j
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows a folder browser and returns the chosen path, or an empty string when the user cancels
    ''' or any error occurs. ShowEditBox only toggles the new-folder button; without InitDir the
    ''' dialog starts in the user's Documents folder.
    ''' </summary>
    Public Function GetFolderPath(Optional ShowEditBox As Boolean = False, Optional InitDir As String = "", Optional vDescription As String = "") As String
        Try
            ' Browse for folder
            Dim fbdFolder As New FolderBrowserDialog()
            If vDescription <> "" Then
                fbdFolder.Description = vDescription
            Else
                fbdFolder.Description = "Scegli una cartella..."
            End If

            If InitDir = "" Then
                fbdFolder.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            Else
                fbdFolder.SelectedPath = InitDir
            End If

            fbdFolder.ShowNewFolderButton = ShowEditBox

            If fbdFolder.ShowDialog() = DialogResult.OK Then
                Return fbdFolder.SelectedPath
            End If

        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Turns the image into two colours in place: pixels whose red, green and blue are all below 96
    ''' become white and all others black, so dark content ends up white on black. Any error returns
    ''' False.
    ''' </summary>
    Public Function ImageNegative(vFileName As String) As Boolean

        Dim flg As Boolean = True
        Dim x, y As Integer
        Const limite As Integer = 96

        Try
            Dim canvas As Bitmap

            ' Apriamo lo stream di lettura per caricare il file
            Using Stream = New FileStream(vFileName, FileMode.Open)
                ' Closing the stream after loading releases the file, which is what lets the
                ' Delete below succeed.
                canvas = CType(Image.FromStream(stream:=Stream), Bitmap)
                Stream.Close()
            End Using ' Una volta caricata l'immmagine chiudiamo lo stream e liberiamo le risorse

            y = 0
            ' GetPixel and SetPixel visit every pixel row by row, so a 100 by 50 image takes 5000
            ' calls of each.
            While y <= canvas.Height - 1
                x = 0
                While (x <= canvas.Width - 1)
                    Dim cor As Color = canvas.GetPixel(x, y)

                    ' All three channels must be under the limit: RGB 90,90,90 becomes white,
                    ' while 90,90,100 becomes black.
                    If cor.R < limite And cor.G < limite And cor.B < limite Then
                        cor = Color.White
                    Else
                        cor = Color.Black
                    End If
                    canvas.SetPixel(x, y, cor)
                    x += 1
                End While
                y += 1
            End While

            ' The file is deleted before the image is saved under the same name, so if Save fails
            ' the method returns False and nothing is left at that path.
            System.IO.File.Delete(vFileName)

            canvas.Save(vFileName)

            canvas = Nothing

        Catch ex As Exception
            flg = False
        End Try

        Return flg
    End Function

    ''' <summary>
    ''' Same in-place thresholding as ImageNegative, with the colours reversed and a limit of 196: a
    ''' pixel with all channels below it becomes black and any other white. RGB 150,150,150 becomes
    ''' black and 200,150,150 white, so light marks are turned white.
    ''' </summary>
    Public Function ImageClean(vFileName As String) As Boolean

        Dim flg As Boolean = True
        Dim x, y As Integer
        Const limite As Integer = 196

        Try
            Dim canvas As Bitmap

            ' Apriamo lo stream di lettura per caricare il file
            Using Stream = New FileStream(vFileName, FileMode.Open)
                canvas = CType(Image.FromStream(stream:=Stream), Bitmap)
                Stream.Close()
            End Using ' Una volta caricata l'immmagine chiudiamo lo stream e liberiamo le risorse

            y = 0
            While y <= canvas.Height - 1
                x = 0
                While (x <= canvas.Width - 1)
                    Dim cor As Color = canvas.GetPixel(x, y)

                    If cor.R < limite And cor.G < limite And cor.B < limite Then
                        cor = Color.Black
                    Else
                        cor = Color.White
                    End If
                    canvas.SetPixel(x, y, cor)
                    x += 1
                End While
                y += 1
            End While

            System.IO.File.Delete(vFileName)

            canvas.Save(vFileName)

            canvas = Nothing

        Catch ex As Exception
            flg = False
        End Try

        Return flg
    End Function

    ''' <summary>
    ''' Returns the date part of the time read from the configured web site's HTTP Date header,
    ''' which is UTC, by formatting the DateTimeOffset as text and reading year, month and day back
    ''' from that text.
    ''' </summary>
    Public Function GetInternetDate() As Date
        Dim vInternetTime As String = GetCurrentTime.ToString

        Dim dtData As Date = DateSerial(Year(vInternetTime), Month(vInternetTime), Microsoft.VisualBasic.Day(vInternetTime))

        Return dtData

    End Function

    ''' <summary>
    ''' Same source as GetInternetDate, but keeps only hours, minutes and seconds; the returned Date
    ''' carries just the time of day.
    ''' </summary>
    Public Function GetInternetTime() As Date
        Dim vInternetTime As String = GetCurrentTime.ToString

        Dim dtTime As Date = TimeSerial(Hour(vInternetTime), Minute(vInternetTime), Second(vInternetTime))
        Return dtTime

    End Function

    ''' <summary>
    ''' Any failure, from the network to parsing, yields Nothing; the site address comes from the
    ''' InternetTimeSite setting.
    ''' </summary>
    Private Function GetCurrentTime() As DateTimeOffset?
        Try
            Dim result As DateTimeOffset? = GetTimeFromSite(My.MySettings.Default.InternetTimeSite)
            If result.HasValue Then Return result

        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Only the response headers are used. The Date header is parsed with the invariant culture in
    ''' the fixed form 'ddd, dd MMM yyyy HH:mm:ss GMT' and taken as UTC; a missing header or any
    ''' other format raises to GetCurrentTime.
    ''' </summary>
    Private Shared Function GetTimeFromSite(site As String) As DateTimeOffset?
        Dim request As WebRequest = WebRequest.Create(site)
        Dim response As WebResponse = request.GetResponse()
        Dim dateString As String = response.Headers("date")
        response.Close()
        Dim dateTime As DateTimeOffset = DateTimeOffset.ParseExact(dateString, "ddd, dd MMM yyyy HH:mm:ss 'GMT'", System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat, DateTimeStyles.AssumeUniversal)

        Return dateTime
    End Function

    ''' <summary>
    ''' Lists installed printers through the WMI Win32_Printer class and returns, joined by
    ''' semicolons, the names of those not flagged WorkOffline, for example 'A;B'; an empty string
    ''' means none.
    ''' </summary>
    Public Function LoadPrintersOnLine() As String
        Dim vRes As String = ""

        Using searcher As New Management.ManagementObjectSearcher("SELECT Name, PortName, WorkOffline FROM Win32_Printer")
            For Each printer As Management.ManagementObject In searcher.Get()
                Dim printerName As String = CStr(printer("Name"))
                Dim isOffline As Boolean = False

                ' WMI can return Nothing for WorkOffline, and that case leaves isOffline False, so
                ' the printer counts as online.
                If printer("WorkOffline") IsNot Nothing Then
                    isOffline = CBool(printer("WorkOffline"))
                End If

                If Not isOffline Then
                    If vRes = "" Then
                        vRes = printerName
                    Else
                        vRes &= ";" & printerName
                    End If
                End If
            Next
        End Using


        Return vRes

    End Function

End Class
