' Stand-in for the HCService data service that part 006 (clsHypCut) calls: the blocking operations
' of HCS_Service.IDataService with the same Action strings, answered from the state that the calls
' build (lasers by IDMachine, files sent to a laser address, files received from a caller).
Imports System.Text

<ServiceContract(Namespace:="http://tempuri.org/")>
Public Interface IDataService
    <OperationContract(Action:="http://tempuri.org/IDataService/SendData", ReplyAction:="http://tempuri.org/IDataService/SendDataResponse")>
    Function SendData(base64Data As String, vFileName As String, FromIP As String, CreationTime As Date, LastWriteTime As Date, LastAccessTime As Date) As Boolean
    <OperationContract(Action:="http://tempuri.org/IDataService/SendDataToLaser", ReplyAction:="http://tempuri.org/IDataService/SendDataToLaserResponse")>
    Function SendDataToLaser(base64Data As String, vFileName As String, IPLaser As String) As String
    <OperationContract(Action:="http://tempuri.org/IDataService/SaveLaser", ReplyAction:="http://tempuri.org/IDataService/SaveLaserResponse")>
    Function SaveLaser(IDMachine As Short, LaserName As String, IPAddress As String, FilePath As String, CallerName As String, CallerPath As String, FreeData As String) As String
    <OperationContract(Action:="http://tempuri.org/IDataService/GetLaserdata", ReplyAction:="http://tempuri.org/IDataService/GetLaserdataResponse")>
    Function GetLaserdata(IDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/IDataService/GetDataJobs", ReplyAction:="http://tempuri.org/IDataService/GetDataJobsResponse")>
    Function GetDataJobs(IDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/IDataService/GetRestPath", ReplyAction:="http://tempuri.org/IDataService/GetRestPathResponse")>
    Function GetRestPath(IDMachine As Short) As String
    <OperationContract(Action:="http://tempuri.org/IDataService/GetFilesToSend", ReplyAction:="http://tempuri.org/IDataService/GetFilesToSendResponse")>
    Function GetFilesToSend(base64Data As String, FromIP As String) As String
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class HCService
    Implements IDataService

    Public Const DefaultAddress As String = "http://localhost:8171/HCService/DataService/"

    ''' <summary>The files sent to each laser address: file name and decoded text.</summary>
    Public ReadOnly LaserFiles As New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))
    ''' <summary>The files received by SendData: file name and the caller's address.</summary>
    Public ReadOnly Received As New Dictionary(Of String, String)
    Private ReadOnly lasers As New Dictionary(Of Short, String())

    Public Shared Function Start(address As String) As ServiceHost
        Return OpenHost(New HCService(), GetType(IDataService), address)
    End Function

    Public Function SendDataToLaser(base64Data As String, vFileName As String, IPLaser As String) As String Implements IDataService.SendDataToLaser
        If String.IsNullOrWhiteSpace(IPLaser) Then Return "Error: no laser address"
        SyncLock LaserFiles
            If Not LaserFiles.ContainsKey(IPLaser) Then LaserFiles(IPLaser) = New List(Of KeyValuePair(Of String, String))
            LaserFiles(IPLaser).Add(New KeyValuePair(Of String, String)(vFileName, Encoding.UTF8.GetString(Convert.FromBase64String(base64Data))))
            Return "Sent " & vFileName & " to " & IPLaser
        End SyncLock
    End Function

    Public Function SendData(base64Data As String, vFileName As String, FromIP As String, CreationTime As Date, LastWriteTime As Date, LastAccessTime As Date) As Boolean Implements IDataService.SendData
        Convert.FromBase64String(base64Data)
        SyncLock LaserFiles
            Received(vFileName) = FromIP
        End SyncLock
        Return True
    End Function

    Public Function SaveLaser(IDMachine As Short, LaserName As String, IPAddress As String, FilePath As String, CallerName As String, CallerPath As String, FreeData As String) As String Implements IDataService.SaveLaser
        SyncLock LaserFiles
            lasers(IDMachine) = {LaserName, IPAddress, FilePath, CallerName, CallerPath, FreeData}
        End SyncLock
        Return "Saved laser " & IDMachine
    End Function

    Public Function GetRestPath(IDMachine As Short) As String Implements IDataService.GetRestPath
        SyncLock LaserFiles
            Return If(lasers.ContainsKey(IDMachine), lasers(IDMachine)(2), "")
        End SyncLock
    End Function

    Public Function GetLaserdata(IDMachine As Short) As String Implements IDataService.GetLaserdata
        SyncLock LaserFiles
            Dim text As String = If(lasers.ContainsKey(IDMachine), IDMachine & ";" & String.Join(";", lasers(IDMachine)), "")
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
        End SyncLock
    End Function

    ''' <summary>The names of the files sent to the laser's address, one a line.</summary>
    Public Function GetDataJobs(IDMachine As Short) As String Implements IDataService.GetDataJobs
        SyncLock LaserFiles
            If Not lasers.ContainsKey(IDMachine) OrElse Not LaserFiles.ContainsKey(lasers(IDMachine)(1)) Then Return ""
            Return String.Join(vbLf, LaserFiles(lasers(IDMachine)(1)).Select(Function(f) f.Key))
        End SyncLock
    End Function

    ''' <summary>The files received from other callers that the list sent (Base64 of names, one a line) lacks.</summary>
    Public Function GetFilesToSend(base64Data As String, FromIP As String) As String Implements IDataService.GetFilesToSend
        Dim held As String() = Encoding.UTF8.GetString(Convert.FromBase64String(base64Data)).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        SyncLock LaserFiles
            Return String.Join(vbLf, Received.Where(Function(f) f.Value <> FromIP AndAlso Not held.Contains(f.Key)).Select(Function(f) f.Key))
        End SyncLock
    End Function

End Class
