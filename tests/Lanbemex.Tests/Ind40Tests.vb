Imports System.IO
Imports dllCRM

''' <summary>The job service stand-in at the address that ctrlInd40 calls, shared by the tests that need it.</summary>
Public Class JobServiceFixture
    Implements IDisposable
    ''' <summary>
    ''' The host is not ReadOnly because ServiceDownOrRefusing closes it and stores a new one here,
    ''' so the rest of the collection still has a running service.
    ''' </summary>
    Public Host As ServiceHost = JobService.Start(JobService.DefaultAddress)
    Public ReadOnly Property Service As JobService
        Get
            Return CType(Host.SingletonInstance, JobService)
        End Get
    End Property
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Close()
    End Sub
End Class

''' <summary>
''' Every test class marked Collection("JobService") shares one JobServiceFixture, and xUnit runs
''' the tests of one collection one after another, never in parallel.
''' </summary>
<CollectionDefinition("JobService")>
Public Class JobServiceCollection
    Implements ICollectionFixture(Of JobServiceFixture)
End Class

''' <summary>Part 003's ctrlInd40 against the job service stand-in.</summary>
<Collection("JobService")>
Public Class Ind40Tests
    Private ReadOnly fixture As JobServiceFixture
    ''' <summary>
    ''' Each test gets a new ctrlInd40, but the service state it reads is shared, which is why every
    ''' test uses its own machine IDs.
    ''' </summary>
    Private ReadOnly ind40 As New ctrlInd40()

    Public Sub New(fixture As JobServiceFixture)
        ' Field initialisers, ind40 among them, run before this line. Clearing the thread's
        ' synchronization context makes awaited work resume on thread-pool threads rather than
        ' being posted to a context set on the test thread.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Me.fixture = fixture
    End Sub

    Public Shared Function TempFolder() As String
        ' A GUID in "N" format is 32 hex digits with no separators, so each call gives a new
        ' folder.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function

    <Fact>
    Public Sub LaserRegistry()
        ' A successful add returns text starting "OK#", and an ID already taken returns "KO#" even
        ' under another name.
        Assert.StartsWith("OK#", ind40.AddLaser(11, "Laser11", "127.0.0.1", "/lasers/11", 8080, 30))
        Assert.StartsWith("KO#", ind40.AddLaser(11, "Again", "127.0.0.1", "/lasers/11", 8080, 30))
        Dim lasers As ADODB.Recordset = ind40.GetLasers()
        ' The filter limits the recordset to machine 11, so RecordCount counts only its rows.
        lasers.Filter = "IDMachine=11"
        Assert.Equal(1, lasers.RecordCount)
        Assert.Equal("Laser11", lasers.Fields("Name").Value)
        Assert.Equal(30, lasers.Fields("TimeOut").Value)
        Assert.StartsWith("OK#", ind40.AddRobotSald(12, "Robot12", "127.0.0.1", "/robots/12", "{}"))
        ' The robot call also works without its last argument, and this second call is refused
        ' because ID 12 already exists.
        Assert.StartsWith("KO#", ind40.AddRobotSald(12, "Robot12", "127.0.0.1", "/robots/12"))
        Assert.True(ind40.RemoveLaser(11))
        ' Removing the same laser a second time reports False.
        Assert.False(ind40.RemoveLaser(11))
        lasers = ind40.GetLasers()
        lasers.Filter = "IDMachine=11"
        Assert.Equal(0, lasers.RecordCount)
    End Sub

    <Fact>
    Public Sub JobFiles()
        Dim laserFolder As String = TempFolder()
        Dim source As String = Path.Combine(TempFolder(), "Part21.nc")
        File.WriteAllText(source, "G01 X1")
        File.WriteAllText(Path.Combine(laserFolder, "free.nc"), "G01")
        File.WriteAllText(Path.Combine(laserFolder, "linked.nc"), "G01")
        ' The laser is registered with the temporary folder as its path argument, the folder that
        ' holds free.nc and linked.nc.
        ind40.AddLaser(21, "Laser21", "127.0.0.1", laserFolder, 8080, 30)

        ' A "success#" result has the new job ID as its second "#"-separated field.
        Dim sent As String = ind40.SendFileJob(source, 21, "erp", 0, False, "127.0.0.1")
        Assert.StartsWith("success#", sent)
        Dim idJob As Integer = CInt(sent.Split("#"c)(1))
        ' Sending the same file again to the same machine returns "askifoverwrite#". Sending to
        ' machine 29, which was never registered, returns an error.
        Assert.StartsWith("askifoverwrite#", ind40.SendFileJob(source, 21, "erp", 0, False, "127.0.0.1"))
        Assert.StartsWith("error#", ind40.SendFileJob(source, 29, "erp", 0, False, "127.0.0.1"))

        Dim jobs As ADODB.Recordset = ind40.GetFileJobs(21)
        Assert.Equal(1, jobs.RecordCount)
        ' ProjectName is the file name without its extension, so Part21.nc gives Part21.
        Assert.Equal("Part21", jobs.Fields("ProjectName").Value)
        Assert.Equal(Date.Today, CDate(jobs.Fields("CreationDate").Value).Date)
        Dim status As ADODB.Recordset = ind40.GetFileJobsStatus(21, jobs)
        ' FileStat is the lower-case project name with a .txt extension, and EndDate is DBNull
        ' while the job is open.
        Assert.Equal("part21.txt", status.Fields("FileStat").Value)
        Assert.Equal(DBNull.Value, status.Fields("EndDate").Value)

        Assert.Equal(1, ind40.GetFileJobUnCommissioned(21).RecordCount)
        ' Once the job has commessa 77, it drops out of the uncommissioned list.
        Assert.True(ind40.UpdateIDLanbemexCommessa(idJob, 77))
        Assert.Equal(0, ind40.GetFileJobUnCommissioned(21).RecordCount)

        Dim linked As Integer = ind40.LinkFileToMachine("linked.nc", 21, "127.0.0.1", "erp", 78)
        ' The test expects each later job to get a larger ID than the jobs before it.
        Assert.True(linked > idJob)
        Dim unlinked As ADODB.Recordset = ind40.GetFileJobUnlinked(21)
        ' Of the two files in the laser folder, linked.nc now belongs to a job, so only free.nc is
        ' listed as unlinked.
        Assert.Equal(1, unlinked.RecordCount)
        Assert.Equal("free", unlinked.Fields("ProjectName").Value)

        ' The out folder does not exist yet, so the read below works only if WriteFileResultDat
        ' creates it.
        Dim dat As String = Path.Combine(TempFolder(), "out", "result.dat")
        Assert.True(ind40.WriteFileResultDat(source, dat, 21, "127.0.0.1", "erp", 79) > linked)
        ' The .dat file is a flat JSON object whose FileContent is the source file in base64, and
        ' a .log file of the same name sits beside it.
        Dim written = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(File.ReadAllText(dat))
        Assert.Equal("G01 X1", Text.Encoding.UTF8.GetString(Convert.FromBase64String(written("FileContent"))))
        Assert.Contains("idjob", File.ReadAllText(Path.ChangeExtension(dat, ".log")))

        ' The job is closed on the service directly, not through ind40, and then appears in the
        ' closed list with a Date as its end.
        fixture.Service.CloseJob(idJob, Now)
        Dim closed As ADODB.Recordset = ind40.GetFileJobsClosed(21)
        Assert.Equal(1, closed.RecordCount)
        Assert.IsType(Of Date)(closed.Fields("EndDate").Value)
        ' RemoveFileJobs matches by machine and by file name with its extension, and a second
        ' removal finds nothing and returns False.
        Assert.True(ind40.RemoveFileJobs(21, "Part21.nc"))
        Assert.Equal(0, ind40.GetFileJobsClosed(21).RecordCount)
        Assert.False(ind40.RemoveFileJobs(21, "Part21.nc"))
    End Sub

    <Fact>
    Public Sub PressBrakeStations()
        ' The service answers with two machines at this station, neither one linked yet, so
        ' IDLanbemex is 0.
        Dim machines As ADODB.Recordset = ind40.AddStationREM(31, "brakes-server", "user", "pwd")
        Assert.Equal(2, machines.RecordCount)
        Assert.Equal(0, machines.Fields("IDLanbemex").Value)
        ' Machine 1 of station 31 is linked to ID 39, under which its orders are read below.
        ' Machine 9 is not at the station, so linking it fails.
        Assert.True(ind40.LinkMachineRemToLANBEMEX(31, 1, 39))
        Assert.False(ind40.LinkMachineRemToLANBEMEX(31, 9, 39))
        Assert.True(ind40.AddCommesseREM(31, 1234, 5, "PRG31", 10))
        ' The list overload takes one dictionary per row with commessa, codtesto and quantita
        ' keys. A commessa may be a zero-padded number with a suffix or a plain number as text.
        Assert.True(ind40.AddCommesseREM(31, New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"commessa", "0000001234-0006"}, {"codtesto", "PRG32"}, {"quantita", 2}},
            New Dictionary(Of String, Object) From {{"commessa", "1234"}, {"codtesto", "PRG32"}, {"quantita", 1}}}))

        Dim work As ADODB.Recordset = ind40.GetDataFromCommesseREM(39, "1234", False)
        ' The three rows are the one added singly and the two from the list. Only one of them has
        ' IDCommessaDett 0, and it still carries order 1234 as a Long.
        Assert.Equal(3, work.RecordCount)
        work.MoveFirst()
        Assert.Equal(1234L, work.Fields("IDCommessa").Value)
        Assert.Equal(5, work.Fields("IDCommessaDett").Value)
        ' "na" comes back for an operator name that was never given.
        Assert.Equal("na", work.Fields("NomeUtente").Value)
        Assert.Equal(10, work.Fields("PezziProdotti").Value)
        work.Filter = "IDCommessaDett=0"
        Assert.Equal(1, work.RecordCount)
        Assert.Equal(1234L, work.Fields("IDCommessa").Value)

        Assert.Equal(2, ind40.GetTableProgrammiREM(39).RecordCount)
        Dim dest As String = TempFolder()
        ' Each program is downloaded into dest as its code plus .prg. Download is True when a file
        ' was written, and False on the second call into the same folder.
        Dim programs As ADODB.Recordset = ind40.GetTableAndFilesProgrammiREM(39, dest)
        Assert.Equal(2, programs.RecordCount)
        Assert.Equal(True, programs.Fields("Download").Value)
        Assert.True(File.Exists(Path.Combine(dest, "PRG31.prg")))
        programs = ind40.GetTableAndFilesProgrammiREM(39, dest)
        Assert.Equal(False, programs.Fields("Download").Value)

        Dim conf As ADODB.Recordset = ind40.GetPressBreakConf()
        ' The press-brake configuration recordset has three columns.
        Assert.Equal(3, conf.Fields.Count)
    End Sub

    <Fact>
    Public Sub FilesAddressAndNulls()
        Dim folder As String = TempFolder()
        File.WriteAllText(Path.Combine(folder, "a.nc"), "")
        File.WriteAllText(Path.Combine(folder, "b.txt"), "")
        ' The pattern filters by extension, so b.txt is left out, and FileShortName is the name
        ' without its folder.
        Dim files As ADODB.Recordset = ind40.GetFileInFolder(folder, "*.nc")
        Assert.Equal(1, files.RecordCount)
        Assert.Equal("a.nc", files.Fields("FileShortName").Value)
        Assert.NotEqual("", ind40.GetLocalIP())
        Assert.Equal("", ind40.Ctrl_Null(DBNull.Value))
        ' Ctrl_Null turns DBNull into "". With True and 3 it both trims and cuts to three
        ' characters, so " ab cd " gives "ab", not "ab " or " ab".
        Assert.Equal("ab", ind40.Ctrl_Null(" ab cd ", True, 3))
    End Sub

    <Fact>
    Public Sub ServiceDownOrRefusing()
        ' Closing the shared host makes the service unreachable. AddLaser is expected to return
        ' "ERROR#" text and GetLasers an empty recordset, neither of them throwing.
        fixture.Host.Close()
        Try
            Assert.StartsWith("ERROR#", ind40.AddLaser(41, "Laser41", "127.0.0.1", "/lasers/41", 8080, 30))
            Assert.Equal(0, ind40.GetLasers().RecordCount)
        Finally
            ' A closed ServiceHost cannot be opened again, so a new one is started at the same
            ' address and stored in the fixture for later tests.
            fixture.Host = JobService.Start(JobService.DefaultAddress)
        End Try
        ' With the service back, an empty laser name is refused with "KO#".
        Assert.StartsWith("KO#", ind40.AddLaser(42, "", "127.0.0.1", "/lasers/42", 8080, 30))
    End Sub

End Class
