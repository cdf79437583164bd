Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports dllLanbemex

' libgdiplus crashes when two threads measure text at once (WinForms controls built by tests side by side).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Part 005's clsLanbemex: compression, files packed as JSON, helpers, images and recordsets.</summary>
Public Class LanbemexTests
    ''' <summary>
    ''' xUnit builds a new test-class instance for each test, so every test gets its own clsLanbemex
    ''' and sees no state left by another test.
    ''' </summary>
    Private ReadOnly lan As New clsLanbemex()

    <Fact>
    Public Sub CompressedTextComesBack()
        ' The 500 repeated characters make the input compressible enough for the shorter-length
        ' check. The accented and euro characters check that non-ASCII text survives the round
        ' trip.
        Dim text As String = New String("a"c, 500) & " lamiera àèì €"
        Dim packed As String = lan.Compress(text)
        Assert.True(packed.Length < text.Length)
        Assert.Equal(text, lan.DeCompress(packed))
    End Sub

    <Fact>
    Public Sub FilePackedAsJsonComesBackWithItsTimes()
        Dim folder As String = Ind40Tests.TempFolder()
        Dim original As String = Path.Combine(folder, "piece.txt")
        File.WriteAllText(original, "riga 1" & vbCrLf & "àèì")
        ' A fixed last-write time gives an exact value to compare after both conversions. The
        ' creation time cannot be set here, so the next line reads it before conversion and
        ' compares it as found.
        File.SetLastWriteTime(original, #1/2/2024 3:04:05 AM#)
        Dim created As Date = File.GetCreationTime(original)

        ' An empty name makes the output take the source's base name, so piece.txt becomes
        ' piece.json in the same folder, as the next lines expect.
        Assert.True(lan.FileConv2Json(original, folder, "", False, clsLanbemex.EncodeMode.UTF8))
        Dim json As String = Path.Combine(folder, "piece.json")
        Dim data As clsFileJson = lan.GetJsonFileData(json)
        Assert.Equal("piece.txt", data.FileName)
        Assert.Equal(".txt", data.Extension)
        Assert.Equal(created, data.CreationTime)
        Assert.Equal(#1/2/2024 3:04:05 AM#, data.LastWriteTime)
        Assert.Equal("riga 1" & vbCrLf & "àèì", data.FileContent)

        Dim outFolder As String = Ind40Tests.TempFolder()
        ' Unpacking writes a new file named from the stored FileName and puts back its content and
        ' times.
        Assert.True(lan.FileJson2TextFile(json, outFolder, "", False))
        Dim copy As String = Path.Combine(outFolder, "piece.txt")
        ' Access time is compared only to the second, through the sortable "s" format, so a
        ' difference finer than that does not fail the test.
        Assert.Equal(data.LastAccessTime.ToString("s"), File.GetLastAccessTime(copy).ToString("s"))
        Assert.Equal(#1/2/2024 3:04:05 AM#, File.GetLastWriteTime(copy))
        Assert.Equal("riga 1" & vbCrLf & "àèì", File.ReadAllText(copy))

        ' Bytes that are not valid text check that the stream variant stores the raw data in
        ' Base64FileData. Here the explicit "raw.json" name replaces the default.
        Dim bytes As Byte() = {0, 1, 2, 255, 254}
        File.WriteAllBytes(original, bytes)
        Assert.True(lan.FileConv2JsonWithStream(original, folder, "raw.json", False))
        Assert.Equal(Convert.ToBase64String(bytes), lan.GetJsonFileData(Path.Combine(folder, "raw.json")).Base64FileData)
        ' A missing source gives False rather than an exception.
        Assert.False(lan.FileConv2Json(Path.Combine(folder, "missing.txt"), folder, "", False))
    End Sub

    <Fact>
    Public Sub StatisticsFilesArePackedBySection()
        Dim folder As String = Ind40Tests.TempFolder()
        For Each ext As String In {"stat", "txt", "job", "tmp"}
            File.WriteAllText(Path.Combine(folder, "job1." & ext), "content of " & ext)
        Next
        ' job1.nc itself is never created. The conversion uses only its base name to gather
        ' job1.stat, job1.txt, job1.job and job1.tmp into job1.json.
        Assert.True(lan.StatsConvToJsonFile(Path.Combine(folder, "job1.nc"), folder, "", False))
        Dim json As String = Path.Combine(folder, "job1.json")
        ' Sections are read by name: STAT for the .stat file, text for .txt, job for .job and data
        ' for .tmp. An unknown section name gives an empty string.
        Assert.Equal("content of stat", lan.StatsGetData(json, "STAT"))
        Assert.Equal("content of txt", lan.StatsGetData(json, "text"))
        Assert.Equal("content of job", lan.StatsGetData(json, "job"))
        Assert.Equal("content of tmp", lan.StatsGetData(json, "data"))
        Assert.Equal("", lan.StatsGetData(json, "other"))
    End Sub

    <Fact>
    Public Sub Base64AndTextHelpers()
        ' The same literal is checked in both directions and against a file written with the same
        ' text, so string and file encodings must agree.
        Assert.Equal("bGFtaWVyYSDDoA==", lan.ConvertTextToBase64("lamiera à"))
        Assert.Equal("lamiera à", lan.ConvertBase64ToText("bGFtaWVyYSDDoA=="))
        Dim file As String = Path.Combine(Ind40Tests.TempFolder(), "t.txt")
        Assert.True(lan.WriteFile(file, "lamiera à"))
        Assert.Equal("lamiera à", lan.ReadFile(file))
        Assert.Equal("bGFtaWVyYSDDoA==", lan.ConvertFileToBase64String(file))
        ' A missing file reads as an empty string. Writing under a path whose folder does not
        ' exist returns False.
        Assert.Equal("", lan.ReadFile(file & ".missing"))
        Assert.False(lan.WriteFile(Path.Combine(file & ".missing", "x.txt"), ""))
    End Sub

    ''' <summary>
    ''' Draws a 40 by 20 image with three vertical bands, saved as PNG in a fresh folder: dark gray
    ''' in columns 0 to 9, mid gray in 10 to 19 and light gray in 20 to 39.
    ''' </summary>
    Private Shared Function DrawPng() As String
        Dim file As String = Path.Combine(Ind40Tests.TempFolder(), "img.png")
        Using bmp As New Bitmap(40, 20)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.FromArgb(230, 230, 230))
                g.FillRectangle(New SolidBrush(Color.FromArgb(50, 50, 50)), 0, 0, 10, 20)
                g.FillRectangle(New SolidBrush(Color.FromArgb(150, 150, 150)), 10, 0, 10, 20)
            End Using
            bmp.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Samples one pixel from each band, at x 5, 15 and 30. The Using releases the file so the next
    ''' operation can overwrite it.
    ''' </summary>
    Private Shared Function Pixels(file As String) As Color()
        Using bmp As New Bitmap(file)
            Return {bmp.GetPixel(5, 5), bmp.GetPixel(15, 5), bmp.GetPixel(30, 5)}
        End Using
    End Function

    <Fact>
    Public Sub ImagesAreMeasuredAndTurnedBlackAndWhite()
        Dim file As String = DrawPng()
        Assert.Equal(40, lan.GetImageSize(file)("Width"))
        Assert.Equal(20, lan.GetImageHeight(file))
        Assert.Equal(40, lan.GetImageWidth(file))
        ' ImageNegative rewrites the file in place: the dark band (50) becomes white and both
        ' lighter bands (150 and 230) become black.
        Assert.True(lan.ImageNegative(file))
        Assert.Equal({Color.White.ToArgb(), Color.Black.ToArgb(), Color.Black.ToArgb()}, Pixels(file).Select(Function(c) c.ToArgb()))
        ' A fresh drawing is needed because the first operation overwrote the file.
        file = DrawPng()
        ' ImageClean maps the bands another way: gray 50 and 150 become black and 230 becomes
        ' white. A missing file gives False.
        Assert.True(lan.ImageClean(file))
        Assert.Equal({Color.Black.ToArgb(), Color.Black.ToArgb(), Color.White.ToArgb()}, Pixels(file).Select(Function(c) c.ToArgb()))
        Assert.False(lan.ImageClean(file & ".missing"))
    End Sub

    ''' <summary>Mono's clipboard gives no image back (GetImage is Nothing after SetImage), so only this path runs here.</summary>
    <Fact>
    Public Sub NothingIsPastedWithoutAnImageOnTheClipboard()
        Dim file As String = Path.Combine(Ind40Tests.TempFolder(), "paste.jpg")
        ' Putting text on the clipboard ensures no image is there, so the call returns its message
        ' and must not create the file.
        Clipboard.SetText("testo")
        Assert.Equal("No image to paste!", lan.SaveImageFromClipBoard(file))
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub FolderPathIsEmptyWhenTheDialogIsCancelled()
        ' The dialog is modal and blocks this thread. Its message loop still runs this WinForms
        ' timer, which cancels every open form until the dialog closes and the call returns.
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    ' The open forms are copied into a list first, because closing
                                    ' a form changes Application.OpenForms while it is being
                                    ' walked.
                                    For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        open.DialogResult = DialogResult.Cancel
                                    Next
                                End Sub
        closer.Start()
        Assert.Equal("", lan.GetFolderPath(False, Path.GetTempPath(), "Cartella"))
        closer.Stop()
    End Sub

    <Fact>
    Public Sub MissingAccessDatabaseGivesItsError()
        Dim vError As String = Nothing
        ' An unreachable database gives an empty table rather than an exception, and the error
        ' text comes back through the ByRef vError argument.
        Assert.Equal(0, lan.OpenQuery_AccessDtReader("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=nessuno.mdb;", "SELECT * FROM Anagrafica", "a", vError).Rows.Count)
        Assert.NotEqual("", vError)
    End Sub

    <Fact>
    Public Sub JsonRowsAreAddedToAnOpenRecordset()
        ' A disconnected recordset must have its fields appended before Open. The JSON rows are
        ' then added into these columns.
        Dim rs As New ADODB.Recordset()
        rs.Fields.Append("Codice", ADODB.DataTypeEnum.adVarChar, 10)
        rs.Fields.Append("Qta", ADODB.DataTypeEnum.adDouble)
        rs.Fields.Append("Data", ADODB.DataTypeEnum.adDate)
        rs.Fields.Append("Attivo", ADODB.DataTypeEnum.adBoolean)
        rs.Open()
        Dim vError As String = Nothing
        ' Numbers, ISO date strings and booleans in the JSON are converted to the column types, as
        ' the Qta and Data checks show.
        lan.GetJSON2ADORcs(rs, "[{""Codice"":""A1"",""Qta"":2.5,""Data"":""2024-05-10T00:00:00"",""Attivo"":true},{""Codice"":""B2"",""Qta"":1,""Data"":""2024-05-11T00:00:00"",""Attivo"":false}]", vError)
        Assert.Equal("", vError)
        Assert.Equal(2, rs.RecordCount)
        rs.MoveFirst()
        Assert.Equal(2.5, rs.Fields("Qta").Value)
        Assert.Equal(#5/10/2024#, rs.Fields("Data").Value)

        ' A key with no matching column is reported in vError by name, and text that is not JSON
        ' also sets vError.
        lan.GetJSON2ADORcs(rs, "[{""Codice"":""C3"",""Colore"":""rosso""}]", vError)
        Assert.Contains("Colore", vError)
        lan.GetJSON2ADORcs(rs, "not json", vError)
        Assert.NotEqual("", vError)
    End Sub

End Class

''' <summary>Part 005's internet date and time, read from the date web site stand-in.</summary>
Public Class InternetTimeTests

    <Fact>
    Public Sub DateAndTimeComeFromTheDateHeader()
        ' The host's App.config points the part's InternetTimeSite setting at a site; a test run reads
        ' testhost's configuration, so the setting is pointed at the stand-in here.
        Dim settings As Global.System.Configuration.ApplicationSettingsBase = CType(Type.GetType("dllLanbemex.My.MySettings, dllLanbemex").GetProperty("Default").GetValue(Nothing), Global.System.Configuration.ApplicationSettingsBase)
        settings("InternetTimeSite") = "http://localhost:18095/"
        Dim site As DateSite = DateSite.Start("http://localhost:18095/")
        ' Try/Finally stops the local site even when an assertion fails, which frees its port.
        Try
            ' The offset is zero, and the checks expect the same date and clock values back.
            site.FixedTime = New DateTimeOffset(2024, 5, 10, 14, 30, 15, TimeSpan.Zero)
            Dim lan As New clsLanbemex()
            Assert.Equal(#5/10/2024#, lan.GetInternetDate())
            Assert.Equal(New TimeSpan(14, 30, 15), lan.GetInternetTime().TimeOfDay)
            ' Changing the served time between calls shows that each call asks the site again
            ' rather than reusing an earlier answer.
            site.FixedTime = New DateTimeOffset(2024, 5, 11, 8, 0, 0, TimeSpan.Zero)
            Assert.Equal(#5/11/2024#, lan.GetInternetDate())
        Finally
            site.Stop()
        End Try
    End Sub

End Class
