Imports System.IO
Imports System.Text
Imports dllCRM
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>Part 003's laser statistics and result simulation, with the job service stand-in.</summary>
<Collection("JobService")>
Public Class StatisticsTests
    Private ReadOnly fixture As JobServiceFixture
    ''' <summary>
    ''' One ctrlInd40 is made per test instance. The lasers added through it are addressed by the
    ''' ids passed to AddLaser.
    ''' </summary>
    Private ReadOnly ind40 As New ctrlInd40()

    Public Sub New(fixture As JobServiceFixture)
        ' Clearing the synchronization context makes any await inside the part resume on the
        ' thread pool instead of posting back to a context of the runner's thread.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Me.fixture = fixture
    End Sub

    ''' <summary>A run of 190 s: 150 s running (100 s at 2000 W, 50 s at 2600,3 W), 30 s jog, 10 s ready.</summary>
    Private Const Ldo As String =
        "{""MachineType"":""Penta"",""MachineName"":""L60"",""CurrentProgram"":""p60.nc"",""DateTime"":""10/05/2024 08:00:00"",""MachineStatus"":70,""ProgramStatus"":2,""LaserStatus"":2,""LaserPower"":2000,""GasPressure"":10.4}" & vbLf &
        "{""DateTime"":""10/05/2024 08:01:40"",""LaserPower"":2600.3}" & vbLf &
        "{""DateTime"":""10/05/2024 08:02:30"",""MachineStatus"":50}" & vbLf &
        "{""DateTime"":""10/05/2024 08:03:00"",""MachineStatus"":100,""LaserPower"":0}" & vbLf &
        "{""DateTime"":""10/05/2024 08:03:10""}"

    ''' <summary>A laser with a job for p60.nc, whose .ldo lies beside it in the folder returned.</summary>
    Private Function LaserWithJob(id As Short, ByRef idJob As Integer) As String
        ' Each call gets a fresh folder holding the program p60.nc and its log p60.ldo side by
        ' side.
        Dim folder As String = Ind40Tests.TempFolder()
        File.WriteAllText(Path.Combine(folder, "p60.nc"), "G01 X60")
        File.WriteAllText(Path.Combine(folder, "p60.ldo"), Ldo)
        ind40.AddLaser(id, "L" & id, "127.0.0.1", folder, 8080, 30)
        ' SendFileJob returns fields separated by '#'. The second field is the job id, which is
        ' handed back through idJob.
        idJob = CInt(ind40.SendFileJob(Path.Combine(folder, "p60.nc"), id, "erp", 0, True, "127.0.0.1").Split("#"c)(1))
        Return folder
    End Function

    Private Shared Function FromBase64(text As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(text))
    End Function

    Private Shared Sub AssertStatistics(stat As JObject)
        ' Traced through the log: running from 08:00:00 to 08:02:30 is 150 s, jog until 08:03:00
        ' is 30 s and ready until 08:03:10 is 10 s. That makes 190 s in all, shown as 00:03:10.
        Assert.Equal(190, stat("TotSeconds").Value(Of Integer))
        Assert.Equal("00:03:10", stat("TotalTime").Value(Of String))
        ' The 2600.3 W peak reads as 2600 and lasts 80 s, from 08:01:40 until the power drops to 0
        ' at 08:03:00, through the jog state. The minimum is 2000 W for its 100 s, so the final
        ' zero power does not count as the minimum.
        Assert.Equal(2600, stat("MaxLaserPowerVal").Value(Of Integer))
        Assert.Equal(80, stat("MaxLaserPowerSec").Value(Of Integer))
        Assert.Equal(2000, stat("MinLaserPowerVal").Value(Of Integer))
        Assert.Equal(100, stat("MinLaserPowerSec").Value(Of Integer))
        ' Gas pressure is given once at the start and carries over to every later line, so it
        ' lasts the whole 190 s.
        Assert.Equal(190, stat("MaxGasPressureSec").Value(Of Integer))
        Dim groups As JArray = CType(stat("DettStat"), JArray)
        Assert.Equal({70, 50, 100}, groups.Select(Function(g) g("MachineStatus").Value(Of Integer)))
        Assert.Equal(150, groups(0)("Seconds").Value(Of Integer))
        ' The running group's power is weighted by time: (100 × 2000 + 50 × 2600.3) / 150 =
        ' 2200.1.
        Assert.Equal(2200.1, groups(0)("LaserPower").Value(Of Double))
        Assert.Equal(10.4, groups(0)("GasPressure").Value(Of Double))
    End Sub

    Private Shared Sub AssertReport(report As String)
        Assert.Contains("Penta", report)
        Assert.Contains("10/05/2024 08:00:00", report)
        Assert.Contains("10/05/2024 08:03:10", report)
        ' The report names the machine states, and both "Run" and "Running" appear.
        For Each state As String In {"Run", "Jog", "Ready", "Running"}
            Assert.Contains(state, report)
        Next
    End Sub

    <Fact>
    Public Sub FileDataComputesTheStatistics()
        Dim idJob As Integer
        Dim folder As String = LaserWithJob(60, idJob)
        ' GetFileData reads the log beside the program and writes p60.stat, p60.txt and p60.job
        ' next to it. It returns one row with OK and the start and end of the run.
        Dim rows As ADODB.Recordset = ind40.GetFileData(60, CShort(idJob), "p60.nc", folder)
        Assert.Equal(1, rows.RecordCount)
        Assert.Equal(True, rows.Fields("OK").Value)
        Assert.Equal(#5/10/2024 8:00:00 AM#, rows.Fields("IniDate").Value)
        Assert.Equal(#5/10/2024 8:03:10 AM#, rows.Fields("EndDate").Value)
        AssertStatistics(JObject.Parse(File.ReadAllText(Path.Combine(folder, "p60.stat"))))
        AssertReport(File.ReadAllText(Path.Combine(folder, "p60.txt")))
        ' The files written beside the program must leave the program file untouched.
        Assert.Equal("G01 X60", File.ReadAllText(Path.Combine(folder, "p60.nc")))
        Assert.Contains("""idjob"":" & idJob, File.ReadAllText(Path.Combine(folder, "p60.job")))
        ' An upper-case extension: the job status still goes beside the job file, not over it.
        ind40.GetFileData(60, CShort(idJob), "p60.NC", folder)
        Assert.Equal("G01 X60", File.ReadAllText(Path.Combine(folder, "p60.NC")))

        ' A program with no log gives a row with OK set to False.
        rows = ind40.GetFileData(60, 1, "none.nc", folder)
        Assert.Equal(False, rows.Fields("OK").Value)
    End Sub

    <Fact>
    Public Sub WrittenResultHoldsStatisticsReportJobAndLog()
        Dim idJob As Integer
        Dim folder As String = LaserWithJob(63, idJob)
        Dim dest As String = Ind40Tests.TempFolder()
        ' The working copies go to the app-data folder, and the statistics read them back through
        ' the lower-cased path, which Windows finds whatever the case; here a link does.
        Dim appData As String = Windows.Forms.Application.LocalUserAppDataPath
        ' A symbolic link is made only when the path has upper-case letters and its lower-case
        ' form does not exist yet. WaitForExit ensures the link exists before the call below.
        If appData <> appData.ToLower() AndAlso Not Directory.Exists(appData.ToLower()) Then
            Directory.CreateDirectory(Path.GetDirectoryName(appData.ToLower()))
            Process.Start("ln", "-s """ & appData & """ """ & appData.ToLower() & """").WaitForExit()
        End If
        ' The first argument names the subfolder of dest that receives result.dat. The returned
        ' text holds the run's times, including the last log stamp.
        Dim times As String = ind40.GetAndWriteResult(7, idJob, 63, dest, folder, "Penta", "L63", Path.Combine(folder, "p60.nc"), Now, Now)
        Assert.Contains("2024-05-10T08:03:10", times)
        ' result.dat is a JSON object whose stat, text, job and data values are Base64 text,
        ' decoded here with FromBase64.
        Dim result = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(File.ReadAllText(Path.Combine(dest, "7", "result.dat")))
        AssertStatistics(JObject.Parse(FromBase64(result("stat"))))
        AssertReport(FromBase64(result("text")))
        Dim job As JObject = JObject.Parse(FromBase64(result("job")))
        Assert.Equal(idJob, job("IDJob").Value(Of Integer))
        ' After the result is written, the job has status 3, the raw log comes back unchanged
        ' under data, and the laser has one closed job.
        Assert.Equal(3, job("Status").Value(Of Integer))
        Assert.Equal(Ldo, FromBase64(result("data")))
        Assert.Equal(1, ind40.GetFileJobsClosed(63).RecordCount)

        ' An upper-case extension, and a log with no machine status, which keeps the caller's start.
        File.WriteAllText(Path.Combine(folder, "P61.NC"), "G01 X61")
        ' This log has a timestamp but no MachineStatus, so the start in the returned times is the
        ' caller's 09:00 rather than one taken from the log.
        File.WriteAllText(Path.Combine(folder, "p61.ldo"), "{""DateTime"":""10/05/2024 08:00:00""}")
        times = ind40.GetAndWriteResult(8, idJob, 63, dest, folder, "Penta", "L63", Path.Combine(folder, "P61.NC"), #5/10/2024 9:00:00 AM#, #5/10/2024 9:05:00 AM#)
        Assert.Contains("""DataIni"":""2024-05-10T09:00:00", times)
        Assert.True(File.Exists(Path.Combine(dest, "8", "result.dat")))
    End Sub

    <Fact>
    Public Sub SimulatedResultIsWritten()
        Dim folder As String = Ind40Tests.TempFolder()
        Dim nc As String = Path.Combine(folder, "sim.nc")
        File.WriteAllText(nc, "G01")
        Dim ini As New DateTime(2024, 5, 10, 9, 0, 0)
        ' GetResultSimul writes a simulated log for the program and returns it. The text must
        ' equal SimulateSingleResult called with the same names and window plus the extra
        ' arguments shown.
        Dim ldoText As String = ind40.GetResultSimul(8, 1, 64, folder, "Penta", "L64", nc, ini, ini.AddMinutes(5))
        Assert.Equal(ResultSimulator.SimulateSingleResult("Penta", "L64", "sim.nc", ini, ini.AddMinutes(5), 2, {30, 12, 7, 3, 2}), ldoText)
        ' The first argument again names the subfolder, which receives the log, named after the
        ' program, and result.dat.
        Assert.Equal(ldoText, File.ReadAllText(Path.Combine(folder, "8", "sim.ldo")))
        Dim result = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(File.ReadAllText(Path.Combine(folder, "8", "result.dat")))
        Assert.Equal(ldoText, FromBase64(result("data")))
        Assert.Contains("Penta", FromBase64(result("text")))

        ' An upper-case extension: the log is written beside the program's copy, not over it.
        File.WriteAllText(Path.Combine(folder, "UP.NC"), "G01")
        ind40.GetResultSimul(9, 1, 64, folder, "Penta", "L64", Path.Combine(folder, "UP.NC"), ini, ini.AddMinutes(5))
        ' The program's copy in the subfolder keeps its text, so the log written beside it does
        ' not replace UP.NC.
        Assert.Equal("G01", File.ReadAllText(Path.Combine(folder, "9", "UP.NC")))
        Assert.True(File.Exists(Path.Combine(folder, "9", "result.dat")))
    End Sub

    <Fact>
    Public Sub SingleResultIsRepeatableAndInsideItsWindow()
        Dim ini As New DateTime(2024, 5, 10, 9, 0, 0)
        Dim text As String = ResultSimulator.SimulateSingleResult("Penta", "L1", "a.nc", ini, ini.AddMinutes(3))
        ' The simulation is repeatable: the same arguments give the same text.
        Assert.Equal(text, ResultSimulator.SimulateSingleResult("Penta", "L1", "a.nc", ini, ini.AddMinutes(3)))
        ' The text holds one JSON object per line, separated by Environment.NewLine. The first
        ' line carries the machine type and program name.
        Dim lines As String() = text.Split({Environment.NewLine}, StringSplitOptions.None)
        Dim head As JObject = JObject.Parse(lines(0))
        Assert.Equal("Penta", head("MachineType").Value(Of String))
        Assert.Equal("a.nc", head("CurrentProgram").Value(Of String))
        ' Each timestamp has the dd/MM/yyyy HH:mm:ss form and is parsed with the invariant
        ' culture, so the order check does not depend on the machine's locale.
        Dim stamps As List(Of Date) = lines.Select(Function(l) Date.ParseExact(JObject.Parse(l)("DateTime").Value(Of String), "dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)).ToList()
        Assert.Contains(lines, Function(l) l.Contains("""MachineStatus"":50"))
        For i As Integer = 1 To stamps.Count - 1
            Assert.True(stamps(i) >= stamps(i - 1), lines(i))
        Next
        Assert.InRange(stamps.Last(), ini, ini.AddMinutes(3))
        ' An inverted window becomes ten minutes from the start.
        Dim inverted As String = ResultSimulator.SimulateSingleResult("Penta", "L1", "b.nc", ini, ini.AddMinutes(-1))
        Assert.Contains(ini.AddMinutes(9).ToString("dd/MM/yyyy HH:mm"), inverted)
    End Sub

    <Fact>
    Public Sub FolderOfProgramsIsSimulatedForTheDay()
        Dim programs As String = Ind40Tests.TempFolder()
        Dim results As String = Path.Combine(Ind40Tests.TempFolder(), "results")
        File.WriteAllText(Path.Combine(programs, "a.nc"), "G01")
        File.WriteAllText(Path.Combine(programs, "b.nc"), "G01")
        File.WriteAllText(Path.Combine(programs, "old.nc"), "G01")
        ' old.nc is dated three days back so that only programs written on the given day are
        ' simulated.
        File.SetLastWriteTime(Path.Combine(programs, "old.nc"), Today.AddDays(-3))
        ' Each program written that day gives res_<name>.tmp in the results folder, which the call
        ' itself creates. After the run, a.nc is dated before today.
        ResultSimulator.SimulateResults("Penta", "L1", programs, results, sDate:=Today)
        Assert.Equal({"res_a.tmp", "res_b.tmp"}, Directory.GetFiles(results).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        Assert.True(File.GetLastWriteTime(Path.Combine(programs, "a.nc")) < Today)
        ' A missing programs folder throws DirectoryNotFoundException rather than being skipped.
        Assert.Throws(Of DirectoryNotFoundException)(Sub() ResultSimulator.SimulateResults("Penta", "L1", Path.Combine(programs, "none"), results))
    End Sub

    <Fact>
    Public Sub LaserResultsAreSimulatedIntoTheResultsFolder()
        Dim programs As String = Ind40Tests.TempFolder()
        File.WriteAllText(Path.Combine(programs, "laser65.nc"), "G01")
        ind40.AddLaser(65, "L65", "127.0.0.1", programs, 8080, 30)
        ' The results folder is D:\results, which stands here below the working folder.
        Directory.CreateDirectory(Path.Combine("D:", "results"))
        ' A known laser id gives True and a res_ file for its program, while an id that was never
        ' added gives False.
        Assert.True(ind40.ResultSimulator(65, Today))
        Assert.True(File.Exists(Path.Combine("D:", "results", "res_laser65.tmp")))
        Assert.False(ind40.ResultSimulator(66, Today))
    End Sub

    <Fact>
    Public Sub NcFileNameIsReadFromTheJobsFile()
        ' The jobs file lies in this fixed folder, and the test writes it as DataSet XML with a
        ' Job table of IDJob and FileName.
        Dim folder As String = Path.Combine("C:", "ProgramData", "mimeza", "LanbemexInd40", "1.0.0.0")
        Directory.CreateDirectory(folder)
        Dim jobs As New DataTable("Job")
        jobs.Columns.Add("IDJob", GetType(Integer))
        jobs.Columns.Add("FileName", GetType(String))
        jobs.Rows.Add(5, "sheet5.nc")
        Dim ds As New DataSet()
        ds.Tables.Add(jobs)
        ds.WriteXml(Path.Combine(folder, "penta.job"))
        ' The file name is looked up by job id, and an id absent from the table gives an empty
        ' string.
        Assert.Equal("sheet5.nc", ind40.GetNCFileName4Simulator(5))
        Assert.Equal("", ind40.GetNCFileName4Simulator(6))
    End Sub

End Class

''' <summary>Part 003's ctrlCRM against the CRM web API stand-in.</summary>
Public Class CrmTests
    Implements IClassFixture(Of CrmTests.ApiFixture)

    ''' <summary>
    ''' Base address of the local CRM API, passed to each ctrlCRM call.
    ''' </summary>
    Private Const Url As String = "http://localhost:19941/crm/"

    Public Class ApiFixture
        Implements IDisposable
        ''' <summary>
        ''' All tests of the class share this server, so Contracts and Items keep whatever earlier
        ''' tests added.
        ''' </summary>
        Public ReadOnly Server As CrmApi = CrmApi.Start(Url)
        Public Sub Dispose() Implements IDisposable.Dispose
            Server.Stop()
        End Sub
    End Class

    Private ReadOnly api As CrmApi
    Private ReadOnly crm As New ctrlCRM()

    Public Sub New(fixture As ApiFixture)
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        api = fixture.Server
    End Sub

    <Fact>
    Public Sub ContractsOfTheCustomerSent()
        ' Contracts are keyed by customer code and come back serialised in the same shape. An
        ' unknown code gives "[]".
        api.Contracts("001000042") = New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"contratto", "C-1"}, {"canone", 120.5}}}
        Assert.Equal("[{""contratto"":""C-1"",""canone"":120.5}]", crm.GetContracts(Url, "001000042"))
        Assert.Equal("[]", crm.GetContracts(Url, "001000043"))
    End Sub

    <Fact>
    Public Sub ItemsToInvoiceBecomeRows()
        ' Each customer code is split after its first three digits: 001000042 gives TAnag 1 and
        ' CAnag 42, and 019000007 gives TAnag 19.
        api.Items.Add(New Dictionary(Of String, String) From {{"codiceLanbemex", "001000042"}, {"codArt", "ASS"}, {"Description", "Assistenza"},
            {"qta", "2.5"}, {"um", "h"}, {"costoUnitario", "1234.5"}})
        api.Items.Add(New Dictionary(Of String, String) From {{"codiceLanbemex", "019000007"}, {"codArt", "KM"}, {"Description", "Trasferta"},
            {"qta", "30"}, {"um", "km"}, {"costoUnitario", "x"}})
        ' Quantities and costs arrive as strings. "2.5" and "1234.5" parse with a dot as the
        ' separator, an unparsable "x" becomes 0.0, and rows are numbered from 1 in Riga.
        Dim rows As ADODB.Recordset = crm.GetCRM4Fatt(Url)
        Assert.Equal(2, rows.RecordCount)
        rows.MoveFirst()
        Assert.Equal(1, rows.Fields("Riga").Value)
        Assert.Equal(1, rows.Fields("TAnag").Value)
        Assert.Equal(42L, rows.Fields("CAnag").Value)
        Assert.Equal(2.5, rows.Fields("Qta").Value)
        Assert.Equal(1234.5, rows.Fields("Costo").Value)
        rows.MoveNext()
        Assert.Equal(19, rows.Fields("TAnag").Value)
        Assert.Equal(0.0, rows.Fields("Costo").Value)
    End Sub

    <Fact>
    Public Sub TablesAreSerializedWithInvariantDoubles()
        ' Doubles are written as strings with a dot. DBNull gives an empty string for text and "0"
        ' for numbers.
        Dim table As New DataTable("Prezzi")
        table.Columns.Add("Codice", GetType(String))
        table.Columns.Add("Prezzo", GetType(Double))
        table.Rows.Add("A1", 1.5)
        table.Rows.Add(DBNull.Value, DBNull.Value)
        Assert.Equal("[{""Codice"":""A1"",""Prezzo"":""1.5""},{""Codice"":"""",""Prezzo"":""0""}]", crm.GetJsonFromDataTable(table))
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        ' The DataSet form wraps each table's rows under that table's name.
        Assert.StartsWith("{""Prezzi"":[{""Codice"":""A1"",""Prezzo"":""1.5""}", crm.GetJsonFromDataSet(ds))
    End Sub

End Class
