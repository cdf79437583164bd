' Stand-in for the Industry 4.0 job service (ISvcInd40) that part 003's ctrlInd40 calls at
' http://localhost:9940/SvcInd40/: the operations ctrlInd40 calls, with the same Action strings,
' answered in the shape their caller parses ({"success", "error_message", "data" as JSON text},
' dates as dd/MM/yyyy HH:mm:ss) from the state that the calls build.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

<ServiceContract(Namespace:="http://tempuri.org/")>
Public Interface ISvcInd40
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/AddStationREM", ReplyAction:="http://tempuri.org/ISvcInd40/AddStationREMResponse")>
    Function AddStationREM(IDStation As Short, ServerName As String, UserName As String, Password As String) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/LinkMachinesREM", ReplyAction:="http://tempuri.org/ISvcInd40/LinkMachinesREMResponse")>
    Function LinkMachinesREM(IDStation As Short, ID As Short, IDGIDA As Short) As Boolean
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/AddCommesseREM", ReplyAction:="http://tempuri.org/ISvcInd40/AddCommesseREMResponse")>
    Function AddCommesseREM(IDStation As Short, data As String) As Boolean
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetDataCommesseREM", ReplyAction:="http://tempuri.org/ISvcInd40/GetDataCommesseREMResponse")>
    Function GetDataCommesseREM(IDLanbemex As Short, vCommessa As String, TestMode As Boolean) As DataSet
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetTableProgrammiREM", ReplyAction:="http://tempuri.org/ISvcInd40/GetTableProgrammiREMResponse")>
    Function GetTableProgrammiREM(IDGIDA As Short) As DataSet
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetFileProgrammaREM", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileProgrammaREMResponse")>
    Function GetFileProgrammaREM(IDLanbemex As Short, vFileName As String, vDestPath As String, vOverwrite As Boolean) As Boolean
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/AddLaserPenta", ReplyAction:="http://tempuri.org/ISvcInd40/AddLaserPentaResponse")>
    Function AddLaserPenta(vIDMachine As Short, vName As String, vIPAddress As String, vFilePath As String, vPort As Short, vTimeout As Short) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/RemoveLaserPenta", ReplyAction:="http://tempuri.org/ISvcInd40/RemoveLaserPentaResponse")>
    Function RemoveLaserPenta(vIDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetPentaLasers", ReplyAction:="http://tempuri.org/ISvcInd40/GetPentaLasersResponse")>
    Function GetPentaLasers() As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/CloseJob", ReplyAction:="http://tempuri.org/ISvcInd40/CloseJobResponse")>
    Function CloseJob(vIDJob As Integer, vCompletedDate As Date) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/SendFileToMachine", ReplyAction:="http://tempuri.org/ISvcInd40/SendFileToMachineResponse")>
    Function SendFileToMachine(vSourcePath As String, vIDMachineDest As Short, vSourceIP As String, vUserName As String, vIDCommessa As Integer, Overwrite As Boolean) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/LinkFileToMachine", ReplyAction:="http://tempuri.org/ISvcInd40/LinkFileToMachineResponse")>
    Function LinkFileToMachine(vFileName As String, vIDMachineDest As Short, vSourceIP As String, vUserName As String, vIDCommessa As Integer) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetFileJobs", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsResponse")>
    Function GetFileJobs(vIDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetFileJobsDone", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsDoneResponse")>
    Function GetFileJobsDone(vIDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetFileJobsData", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsDataResponse")>
    Function GetFileJobsData(vIDMachine As Short, vFileName As String) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/RemoveFileJobsDone", ReplyAction:="http://tempuri.org/ISvcInd40/RemoveFileJobsDoneResponse")>
    Function RemoveFileJobsDone(FileNamesJson As String) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetFileJobsStatus", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsStatusResponse")>
    Function GetFileJobsStatus(vIDMachine As Short, jListJobs As String) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetFileJobsUnLinked", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsUnLinkedResponse")>
    Function GetFileJobsUnLinked(vIDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/GetFileJobsUnCommissioned", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsUnCommissionedResponse")>
    Function GetFileJobsUnCommissioned(vIDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/UpdateIDLanbemexCommessa", ReplyAction:="http://tempuri.org/ISvcInd40/UpdateIDLanbemexCommessaResponse")>
    Function UpdateIDLanbemexCommessa(vIDJob As Integer, vLanbemexIDCommessa As Integer) As String
    <OperationContract(Action:="http://tempuri.org/ISvcInd40/AddRobotSald", ReplyAction:="http://tempuri.org/ISvcInd40/AddRobotSaldResponse")>
    Function AddRobotSald(vIDMachine As Short, vName As String, vIPAddress As String, vFilePath As String, Data As String) As String
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
Public Class JobService
    Implements ISvcInd40

    Public Const DefaultAddress As String = "http://localhost:9940/SvcInd40/"
    Private Const DateFormat As String = "dd/MM/yyyy HH:mm:ss"

    Private Class Job
        Public IDJob, IDMachine, Status, IDCommessa As Integer
        Public FileName, SourceFilePath, SourceIP, UserName, Content As String
        Public CreationDate As Date
        Public SendedDate, CompletedDate As Date?
    End Class

    ''' <summary>A station's press brake: its id in the station, and the LANBEMEX machine it is linked to.</summary>
    Private Class Brake
        Public IDStation, ID, IDGida As Integer
        Public Name As String
    End Class

    Private ReadOnly lasers As New SortedDictionary(Of Integer, Dictionary(Of String, Object))
    Private ReadOnly robots As New SortedDictionary(Of Integer, Dictionary(Of String, Object))
    Private ReadOnly jobs As New List(Of Job)
    Private ReadOnly brakes As New List(Of Brake)
    Private ReadOnly orders As New List(Of Dictionary(Of String, Object))
    Private lastJob As Integer

    Public Shared Function Start(address As String) As ServiceHost
        Return OpenHost(New JobService(), GetType(ISvcInd40), address)
    End Function

    Private Shared Function Reply(success As Boolean, errorMessage As String, data As Object) As String
        Return JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {
            {"success", success}, {"error_message", errorMessage}, {"data", JsonConvert.SerializeObject(data)}})
    End Function

    Private Shared Function Text(d As Date?) As String
        Return If(d.HasValue, d.Value.ToString(DateFormat, CultureInfo.InvariantCulture), Nothing)
    End Function

    Private Function Row(j As Job) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"idjob", j.IDJob}, {"idmachine", j.IDMachine}, {"filename", j.FileName},
            {"outputpath", If(lasers.ContainsKey(j.IDMachine), lasers(j.IDMachine)("filepath"), "")}, {"username", j.UserName}, {"sourceip", j.SourceIP},
            {"sourcefilepath", j.SourceFilePath}, {"status", j.Status}, {"creationdate", Text(j.CreationDate)},
            {"gidaidcommessa", j.IDCommessa}, {"sendeddate", Text(j.SendedDate)}, {"completeddate", Text(j.CompletedDate)}}
    End Function

    Private Function AddMachine(registry As SortedDictionary(Of Integer, Dictionary(Of String, Object)), id As Short, name As String, fields As Dictionary(Of String, Object)) As String
        If String.IsNullOrWhiteSpace(name) Then Return Reply(False, "The machine needs a name", Nothing)
        If registry.ContainsKey(id) Then Return Reply(False, "Machine " & id & " already exists", Nothing)
        fields("idmachine") = id
        fields("name") = name
        registry(id) = fields
        Return Reply(True, "", New Dictionary(Of String, Object) From {{"idmachine", id}})
    End Function

    Public Function AddLaserPenta(vIDMachine As Short, vName As String, vIPAddress As String, vFilePath As String, vPort As Short, vTimeout As Short) As String Implements ISvcInd40.AddLaserPenta
        Return AddMachine(lasers, vIDMachine, vName, New Dictionary(Of String, Object) From {
            {"ipaddress", vIPAddress}, {"filepath", vFilePath}, {"port", vPort}, {"timeout", vTimeout}})
    End Function

    Public Function AddRobotSald(vIDMachine As Short, vName As String, vIPAddress As String, vFilePath As String, Data As String) As String Implements ISvcInd40.AddRobotSald
        Return AddMachine(robots, vIDMachine, vName, New Dictionary(Of String, Object) From {
            {"ipaddress", vIPAddress}, {"filepath", vFilePath}, {"data", Data}})
    End Function

    Public Function RemoveLaserPenta(vIDMachine As Short) As String Implements ISvcInd40.RemoveLaserPenta
        Return If(lasers.Remove(vIDMachine), Reply(True, "", Nothing), Reply(False, "No laser " & vIDMachine, Nothing))
    End Function

    Public Function GetPentaLasers() As String Implements ISvcInd40.GetPentaLasers
        Return Reply(True, "", lasers.Values)
    End Function

    Public Function SendFileToMachine(vSourcePath As String, vIDMachineDest As Short, vSourceIP As String, vUserName As String, vIDCommessa As Integer, Overwrite As Boolean) As String Implements ISvcInd40.SendFileToMachine
        Dim fileName As String = Path.GetFileName(vSourcePath)
        Dim refused As New Dictionary(Of String, Object) From {{"askifoverwrite", False}}
        If Not lasers.ContainsKey(vIDMachineDest) Then Return Reply(False, "No laser " & vIDMachineDest, refused)
        If Not File.Exists(vSourcePath) Then Return Reply(False, "File not found: " & vSourcePath, refused)
        Dim held As Job = jobs.Find(Function(j) j.IDMachine = vIDMachineDest AndAlso String.Equals(j.FileName, fileName, StringComparison.OrdinalIgnoreCase))
        If held IsNot Nothing Then
            If Not Overwrite Then
                refused("askifoverwrite") = True
                Return Reply(False, fileName & " is already on laser " & vIDMachineDest, refused)
            End If
            jobs.Remove(held)
        End If
        Dim job As Job = NewJob(fileName, vIDMachineDest, vSourceIP, vUserName, vIDCommessa)
        job.SourceFilePath = vSourcePath
        job.Content = File.ReadAllText(vSourcePath)
        job.SendedDate = job.CreationDate
        Return Reply(True, "", New Dictionary(Of String, Object) From {{"idjob", job.IDJob}})
    End Function

    Private Function NewJob(fileName As String, idMachine As Short, sourceIP As String, userName As String, idCommessa As Integer) As Job
        lastJob += 1
        Dim job As New Job With {.IDJob = lastJob, .IDMachine = idMachine, .FileName = fileName, .SourceIP = sourceIP,
            .UserName = userName, .IDCommessa = idCommessa, .Status = 1, .CreationDate = Date.Now, .Content = ""}
        jobs.Add(job)
        Return job
    End Function

    ''' <summary>Makes a job of a file that is already in the laser's folder.</summary>
    Public Function LinkFileToMachine(vFileName As String, vIDMachineDest As Short, vSourceIP As String, vUserName As String, vIDCommessa As Integer) As String Implements ISvcInd40.LinkFileToMachine
        If Not lasers.ContainsKey(vIDMachineDest) Then Return Reply(False, "No laser " & vIDMachineDest, Nothing)
        Dim job As Job = NewJob(Path.GetFileName(vFileName), vIDMachineDest, vSourceIP, vUserName, vIDCommessa)
        job.SourceFilePath = Path.Combine(CStr(lasers(vIDMachineDest)("filepath")), job.FileName)
        If File.Exists(job.SourceFilePath) Then job.Content = File.ReadAllText(job.SourceFilePath)
        Return Reply(True, "", New Dictionary(Of String, Object) From {{"idjob", job.IDJob}})
    End Function

    Private Function JobsOf(vIDMachine As Short, done As Boolean) As List(Of Dictionary(Of String, Object))
        Return jobs.Where(Function(j) j.IDMachine = vIDMachine AndAlso (j.Status = 3) = done).Select(AddressOf Row).ToList()
    End Function

    Public Function GetFileJobs(vIDMachine As Short) As String Implements ISvcInd40.GetFileJobs
        Return Reply(True, "", JobsOf(vIDMachine, False))
    End Function

    Public Function GetFileJobsDone(vIDMachine As Short) As String Implements ISvcInd40.GetFileJobsDone
        Return Reply(True, "", JobsOf(vIDMachine, True))
    End Function

    Public Function GetFileJobsStatus(vIDMachine As Short, jListJobs As String) As String Implements ISvcInd40.GetFileJobsStatus
        Dim ids As List(Of Integer) = JsonConvert.DeserializeObject(Of List(Of Integer))(jListJobs)
        Return Reply(True, "", jobs.Where(Function(j) j.IDMachine = vIDMachine AndAlso ids.Contains(j.IDJob)).Select(AddressOf Row).ToList())
    End Function

    Public Function CloseJob(vIDJob As Integer, vCompletedDate As Date) As String Implements ISvcInd40.CloseJob
        Dim job As Job = jobs.Find(Function(j) j.IDJob = vIDJob)
        If job Is Nothing Then Return Reply(False, "No job " & vIDJob, Nothing)
        job.Status = 3
        job.CompletedDate = vCompletedDate
        Return Reply(True, "", Nothing)
    End Function

    Public Function GetFileJobsData(vIDMachine As Short, vFileName As String) As String Implements ISvcInd40.GetFileJobsData
        Dim job As Job = jobs.FindLast(Function(j) j.IDMachine = vIDMachine AndAlso String.Equals(j.FileName, vFileName, StringComparison.OrdinalIgnoreCase))
        If job Is Nothing Then Return Reply(False, "No job for " & vFileName, Nothing)
        Return Reply(True, "", New Dictionary(Of String, Object) From {
            {"job64", Convert.ToBase64String(Encoding.UTF8.GetBytes(job.Content))}, {"jobstatus", JsonConvert.SerializeObject(Row(job))}})
    End Function

    Public Function RemoveFileJobsDone(FileNamesJson As String) As String Implements ISvcInd40.RemoveFileJobsDone
        Dim removed As Integer = 0
        For Each f As Dictionary(Of String, String) In JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, String)))(FileNamesJson)
            removed += jobs.RemoveAll(Function(j) j.Status = 3 AndAlso j.IDMachine = CInt(f("idmachine")) AndAlso String.Equals(j.FileName, f("filename"), StringComparison.OrdinalIgnoreCase))
        Next
        Return Reply(removed > 0, If(removed > 0, "", "No done job to remove"), removed)
    End Function

    ''' <summary>The files in the laser's folder that no job holds.</summary>
    Public Function GetFileJobsUnLinked(vIDMachine As Short) As String Implements ISvcInd40.GetFileJobsUnLinked
        If Not lasers.ContainsKey(vIDMachine) OrElse Not Directory.Exists(CStr(lasers(vIDMachine)("filepath"))) Then Return Reply(False, "No folder for laser " & vIDMachine, Nothing)
        Return Reply(True, "", Directory.GetFiles(CStr(lasers(vIDMachine)("filepath"))).Where(
            Function(f) Not jobs.Exists(Function(j) j.IDMachine = vIDMachine AndAlso String.Equals(j.FileName, Path.GetFileName(f), StringComparison.OrdinalIgnoreCase))).ToList())
    End Function

    Public Function GetFileJobsUnCommissioned(vIDMachine As Short) As String Implements ISvcInd40.GetFileJobsUnCommissioned
        Return Reply(True, "", jobs.Where(Function(j) j.IDMachine = vIDMachine AndAlso j.IDCommessa = 0).Select(
            Function(j) New Dictionary(Of String, Object) From {{"idjob", j.IDJob}, {"filename", j.SourceFilePath}}).ToList())
    End Function

    Public Function UpdateIDLanbemexCommessa(vIDJob As Integer, vLanbemexIDCommessa As Integer) As String Implements ISvcInd40.UpdateIDLanbemexCommessa
        Dim job As Job = jobs.Find(Function(j) j.IDJob = vIDJob)
        If job Is Nothing Then Return Reply(False, "No job " & vIDJob, Nothing)
        job.IDCommessa = vLanbemexIDCommessa
        Return Reply(True, "", Nothing)
    End Function

    ''' <summary>A station comes with two press brakes, not yet linked to a LANBEMEX machine.</summary>
    Public Function AddStationREM(IDStation As Short, ServerName As String, UserName As String, Password As String) As String Implements ISvcInd40.AddStationREM
        If String.IsNullOrWhiteSpace(ServerName) Then Return Reply(False, "The station needs a server", Nothing)
        If Not brakes.Exists(Function(b) b.IDStation = IDStation) Then
            For id As Integer = 1 To 2
                brakes.Add(New Brake With {.IDStation = IDStation, .ID = id, .Name = ServerName & " brake " & id})
            Next
        End If
        Dim machines = brakes.Where(Function(b) b.IDStation = IDStation).Select(Function(b) New Dictionary(Of String, Object) From {
            {"id", b.ID}, {"idmachine", b.IDStation * 100 + b.ID}, {"dmachine", b.Name}, {"idgida", b.IDGida}}).ToList()
        Return Reply(True, "", New Dictionary(Of String, Object) From {{"machines", JsonConvert.SerializeObject(machines)}})
    End Function

    Public Function LinkMachinesREM(IDStation As Short, ID As Short, IDGIDA As Short) As Boolean Implements ISvcInd40.LinkMachinesREM
        Dim brake As Brake = brakes.Find(Function(b) b.IDStation = IDStation AndAlso b.ID = ID)
        If brake Is Nothing Then Return False
        brake.IDGida = IDGIDA
        Return True
    End Function

    Public Function AddCommesseREM(IDStation As Short, data As String) As Boolean Implements ISvcInd40.AddCommesseREM
        If Not brakes.Exists(Function(b) b.IDStation = IDStation) Then Return False
        For Each order As Dictionary(Of String, Object) In JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(data)
            order("idstation") = CInt(IDStation)
            order("data") = Date.Now
            orders.Add(order)
        Next
        Return True
    End Function

    Private Function OrdersOf(IDLanbemex As Short) As IEnumerable(Of Dictionary(Of String, Object))
        Return orders.Where(Function(o) brakes.Exists(Function(b) b.IDStation = CInt(o("idstation")) AndAlso b.IDGida = IDLanbemex))
    End Function

    ''' <summary>The work done on the orders of the stations linked to IDLanbemex whose number is vCommessa.</summary>
    Public Function GetDataCommesseREM(IDLanbemex As Short, vCommessa As String, TestMode As Boolean) As DataSet Implements ISvcInd40.GetDataCommesseREM
        Dim table As New DataTable("Commesse")
        table.Columns.Add("Commessa", GetType(String))
        table.Columns.Add("Data", GetType(Date))
        table.Columns.Add("NomeUtente", GetType(String))
        table.Columns.Add("Programma", GetType(String))
        For Each name As String In {"Fase", "PezziProdotti", "NPieghe", "TempoLavoro", "TempoAttrezzaggio", "TempoProgrammazione", "TempoAllarme", "TempoFerma", "TempoMovimentoPestone", "TempoPrimoPezzo"}
            table.Columns.Add(name, GetType(Integer))
        Next
        For Each o In OrdersOf(IDLanbemex).Where(Function(x) CLng(CStr(x("commessa")).Split("-"c)(0)) = CLng(vCommessa))
            Dim pieces As Integer = CInt(o("quantita"))
            table.Rows.Add(o("commessa"), o("data"), DBNull.Value, o("codtesto"), 1, pieces, pieces * 4, pieces * 30, 300, 0, 0, 0, pieces * 20, 60)
        Next
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        Return ds
    End Function

    Public Function GetTableProgrammiREM(IDGIDA As Short) As DataSet Implements ISvcInd40.GetTableProgrammiREM
        Dim table As New DataTable("Programmi")
        table.Columns.Add("programma", GetType(String))
        table.Columns.Add("filename", GetType(String))
        For Each program As String In OrdersOf(IDGIDA).Select(Function(o) CStr(o("codtesto"))).Distinct()
            table.Rows.Add(program, program & ".prg")
        Next
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        Return ds
    End Function

    ''' <summary>Writes the program file into vDestPath; an existing file is kept unless vOverwrite.</summary>
    Public Function GetFileProgrammaREM(IDLanbemex As Short, vFileName As String, vDestPath As String, vOverwrite As Boolean) As Boolean Implements ISvcInd40.GetFileProgrammaREM
        Dim program As String = Path.GetFileNameWithoutExtension(vFileName)
        If Not OrdersOf(IDLanbemex).Any(Function(o) CStr(o("codtesto")) = program) Then Return False
        Dim dest As String = Path.Combine(vDestPath, vFileName)
        If File.Exists(dest) AndAlso Not vOverwrite Then Return False
        Directory.CreateDirectory(vDestPath)
        File.WriteAllText(dest, "; press-brake program " & program & vbLf)
        Return True
    End Function

End Class
