Imports System.IO
Imports System.Text
Imports dllHypCut

''' <summary>Part 006 against the HCService stand-in, which clsHypCut finds at its fixed address.</summary>
Public Class HypCutTests
    Implements IClassFixture(Of HypCutTests.Server)

    ''' <summary>
    ''' Through IClassFixture, xUnit builds one Server before the first test of this class and
    ''' disposes of it after the last. Every test here therefore talks to the same running HCService
    ''' and sees what earlier tests left in it.
    ''' </summary>
    Public Class Server
        Implements IDisposable
        Public ReadOnly Host As ServiceHost = HCService.Start(HCService.DefaultAddress)
        Public ReadOnly Property Service As HCService
            Get
                ' The host's singleton is the object answering the calls, so tests can inspect
                ' what clsHypCut sent to it.
                Return CType(Host.SingletonInstance, HCService)
            End Get
        End Property
        Public Sub Dispose() Implements IDisposable.Dispose
            Host.Close()
        End Sub
    End Class

    Private ReadOnly hc As Server

    Public Sub New(fixture As Server)
        hc = fixture
    End Sub

    ''' <summary>
    ''' File contents given to clsHypCut and to the client below are base64 of UTF-8 text.
    ''' </summary>
    Private Shared Function Base64(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    <Fact>
    Public Sub SendNestingFileReachesTheLaser()
        Dim vError As String = Nothing
        Assert.True(New clsHypCut().SendNestingFile(Base64("G01 X10 Y20"), "part.nc", "jobs", "127.0.0.1", "", vError))
        Assert.Equal("", vError)
        ' The service is expected to store the decoded content under the laser's IP. It keys the
        ' entry by folder and file name joined with a backslash.
        Assert.Contains(hc.Service.LaserFiles("127.0.0.1"), Function(f) f.Key = "jobs\part.nc" AndAlso f.Value = "G01 X10 Y20")
    End Sub

    <Fact>
    Public Sub SendNestingFileErrors()
        Dim vError As String = Nothing
        ' An empty laser IP fails with an error text starting "Error", and vError is overwritten
        ' on each call.
        Assert.False(New clsHypCut().SendNestingFile(Base64("x"), "part.nc", "jobs", "", "", vError))
        Assert.StartsWith("Error", vError)
        ' A service address that nothing answers fails with the "DLLHypcut Error (" prefix
        ' instead.
        Assert.False(New clsHypCut().SendNestingFile(Base64("x"), "part.nc", "jobs", "127.0.0.1", "127.0.0.1:1/x", vError))
        Assert.StartsWith("DLLHypcut Error (", vError)
    End Sub

    <Fact>
    Public Sub SavedLaserIsReadBack()
        Dim hc As New clsHypCut()
        ' The laser saved as ID 7 is read back two ways: GetRestPath gives its REST path alone,
        ' and GetDataLaser joins its fields with semicolons. Eight values were saved but seven
        ' come back, because the empty fifth argument does not appear in that line.
        Assert.Equal("Saved laser 7", hc.SaveLaserData(7, "Laser7", "127.0.0.1", "/rest/laser7", "", "ERP", "/erp", "free"))
        Assert.Equal("/rest/laser7", hc.GetRestPath(7))
        Assert.Equal("7;Laser7;127.0.0.1;/rest/laser7;ERP;/erp;free", hc.GetDataLaser(7, ""))
    End Sub

    <Fact>
    Public Sub JobResultFilesBecomeRecordsets()
        Dim folder As String = Ind40Tests.TempFolder()
        ' The job result file is base64 of a JSON object with a Job array and a JobDett array,
        ' holding one job and two detail rows for it.
        File.WriteAllText(Path.Combine(folder, "jobres1.dat"), Base64(
            "{""Job"":[{""JobName"":""J1"",""FileName"":""a.nc"",""Count"":2,""IDMachine"":1,""IDStatus"":3,""Status"":""Done"",""RunningTime"":""00:12:30""}]," &
            """JobDett"":[{""IDDett"":5,""JobName"":""J1"",""JobID"":7,""DateAndTime"":""2024-05-06T10:20:30"",""Type"":""T"",""Key"":""K"",""Value"":""V"",""ExtraData"":""""}," &
            "{""IDDett"":6,""JobName"":""J1"",""JobID"":7,""DateAndTime"":""2024-05-06T10:25:00"",""Type"":""T"",""Key"":""K2"",""Value"":""V2"",""ExtraData"":""x""}]}"))
        Dim hc As New clsHypCut()
        Dim jobs As ADODB.Recordset = hc.GetJobData(folder, Nothing)
        Assert.Equal(1, jobs.RecordCount)
        jobs.MoveFirst()
        Assert.Equal("a.nc", jobs.Fields("FileName").Value)
        Assert.Equal(2, jobs.Fields("Count").Value)
        ' The RunningTime text 00:12:30 becomes a Date whose time of day is 12 minutes 30 seconds.
        Assert.Equal(New TimeSpan(0, 12, 30), CDate(jobs.Fields("RunningTime").Value).TimeOfDay)

        Dim vMsg As String = Nothing
        Dim dett As ADODB.Recordset = hc.GetJobDataDett(folder, vMsg)
        Assert.Equal(2, dett.RecordCount)
        dett.MoveFirst()
        dett.MoveNext()
        ' IDDett is held as a 64-bit integer, so the expected value must be a Long for
        ' Assert.Equal to match.
        Assert.Equal(6L, dett.Fields("IDDett").Value)
        Assert.Equal(#5/6/2024 10:25:00 AM#, dett.Fields("DateAndTime").Value)
        ' vMsg reports the number of detail records read, here 2, as a JSON entry.
        Assert.Contains("""RECORDS001"":""2""", vMsg)
    End Sub

    <Fact>
    Public Sub JobDettErrorsAreReported()
        Dim vMsg As String = Nothing
        ' Call is needed because a Visual Basic statement cannot start with a New expression. The
        ' recordset is discarded and only vMsg is checked.
        Call New clsHypCut().GetJobDataDett(Path.Combine(Path.GetTempPath(), "no-such-folder"), vMsg)
        Assert.Contains("""PathNameExist"":""FALSE""", vMsg)

        Dim folder As String = Ind40Tests.TempFolder()
        File.WriteAllText(Path.Combine(folder, "jobres1.dat"), Base64("{""Job"":[]}"))
        ' A file whose Job array is empty and which has no JobDett array gives an empty recordset
        ' and an ERROR entry in the overwritten vMsg.
        Assert.Equal(0, New clsHypCut().GetJobDataDett(folder, vMsg).RecordCount)
        Assert.Contains("""ERROR"":", vMsg)
    End Sub

    <Fact>
    Public Sub Utf8FilesAreRead()
        Dim file As String = Path.Combine(Ind40Tests.TempFolder(), "conf.nrp2")
        ' The file is written with a UTF-8 byte-order mark, and both readers are expected to
        ' return the accented letters and the euro sign unchanged.
        IO.File.WriteAllText(file, "Lamiera àèì €", New UTF8Encoding(True))
        Assert.Equal("Lamiera àèì €", New clsHypCut().ReadNRP2File(file))
        Assert.Equal("Lamiera àèì €", New clsHypCut().GetFileConfigContent(file))
    End Sub

    <Fact>
    Public Sub DataServiceClientOtherOperations()
        ' A plain WCF client covers service operations the clsHypCut tests above do not reach, and
        ' it is closed at the end.
        Dim cli As New HCS_Service.DataServiceClient(New BasicHttpBinding(), New EndpointAddress(HCService.DefaultAddress))
        Assert.True(cli.SendData(Base64("data"), "from-erp.txt", "erp-host", Now, Now, Now))
        ' GetFilesToSend takes a base64 list of names the caller already has and returns a waiting
        ' file not in that list. Once the list contains it, the result is "".
        Assert.Equal("from-erp.txt", cli.GetFilesToSend(Base64("other.txt"), "laser-host"))
        Assert.Equal("", cli.GetFilesToSend(Base64("from-erp.txt"), "laser-host"))
        ' The laser saved as ID 8 is found by its host name, so the file sent to that host is
        ' listed in the job data for 8.
        cli.SaveLaser(8, "Laser8", "laser8-host", "/rest/8", "", "", "")
        cli.SendDataToLaser(Base64("N1"), "job8.nc", "laser8-host")
        Assert.Equal("job8.nc", cli.GetDataJobs(8))
        cli.Close()
    End Sub

End Class
