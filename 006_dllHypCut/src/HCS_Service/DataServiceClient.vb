' Defines a WCF client proxy for the HCS data service contract: each method hands its arguments
' unchanged to the channel that ClientBase creates and returns the service's reply, so no checks
' or logic happen here. The constructors only choose how the endpoint is found: either from a
' named entry in the application configuration, or from a binding and address built in code, as
' clsHypCut does. Every operation comes as a blocking call plus a Task-returning twin bound to the
' same contract. What the returned strings and Booleans mean is set by the service side.
Option Strict On
Option Explicit On

Imports System
Imports System.ServiceModel


Namespace HCS_Service
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these pass-through members, so breakpoints
    ''' belong in the calling code or in the service.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class DataServiceClient
        Inherits System.ServiceModel.ClientBase(Of dllHypCut.HCS_Service.IDataService)
        Implements dllHypCut.HCS_Service.IDataService
        
        ''' <summary>
        ''' Without arguments, ClientBase looks for the client endpoint for IDataService in the
        ''' configuration file, and creating the client fails if no matching endpoint is configured.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Used by clsHypCut: the binding carries the size and timeout limits and the address names
        ''' the host, so no configuration entry is needed.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Sends the three timestamps alongside the data and name; the Boolean is the service's own
        ''' answer.
        ''' </summary>
        Public Function SendData(ByVal base64Data As String, ByVal vFileName As String, ByVal FromIP As String, ByVal CreationTime As Date, ByVal LastWriteTime As Date, ByVal LastAccessTime As Date) As Boolean Implements dllHypCut.HCS_Service.IDataService.SendData
            Return MyBase.Channel.SendData(base64Data, vFileName, FromIP, CreationTime, LastWriteTime, LastAccessTime)
        End Function
        
        ''' <summary>
        ''' Task-based twin of SendData; nothing is awaited here, so a fault surfaces only when the
        ''' caller awaits the returned task.
        ''' </summary>
        Public Function SendDataAsync(ByVal base64Data As String, ByVal vFileName As String, ByVal FromIP As String, ByVal CreationTime As Date, ByVal LastWriteTime As Date, ByVal LastAccessTime As Date) As System.Threading.Tasks.Task(Of Boolean) Implements dllHypCut.HCS_Service.IDataService.SendDataAsync
            Return MyBase.Channel.SendDataAsync(base64Data, vFileName, FromIP, CreationTime, LastWriteTime, LastAccessTime)
        End Function
        
        ''' <summary>
        ''' Returns the service's text reply as is; clsHypCut.SendNestingFile treats any reply that
        ''' starts with "Error" as a failure.
        ''' </summary>
        Public Function SendDataToLaser(ByVal base64Data As String, ByVal vFileName As String, ByVal IPLaser As String) As String Implements dllHypCut.HCS_Service.IDataService.SendDataToLaser
            Return MyBase.Channel.SendDataToLaser(base64Data, vFileName, IPLaser)
        End Function
        
        Public Function SendDataToLaserAsync(ByVal base64Data As String, ByVal vFileName As String, ByVal IPLaser As String) As System.Threading.Tasks.Task(Of String) Implements dllHypCut.HCS_Service.IDataService.SendDataToLaserAsync
            Return MyBase.Channel.SendDataToLaserAsync(base64Data, vFileName, IPLaser)
        End Function
        
        Public Function SaveLaser(ByVal IDMachine As Short, ByVal LaserName As String, ByVal IPAddress As String, ByVal FilePath As String, ByVal CallerName As String, ByVal CallerPath As String, ByVal FreeData As String) As String Implements dllHypCut.HCS_Service.IDataService.SaveLaser
            Return MyBase.Channel.SaveLaser(IDMachine, LaserName, IPAddress, FilePath, CallerName, CallerPath, FreeData)
        End Function
        
        Public Function SaveLaserAsync(ByVal IDMachine As Short, ByVal LaserName As String, ByVal IPAddress As String, ByVal FilePath As String, ByVal CallerName As String, ByVal CallerPath As String, ByVal FreeData As String) As System.Threading.Tasks.Task(Of String) Implements dllHypCut.HCS_Service.IDataService.SaveLaserAsync
            Return MyBase.Channel.SaveLaserAsync(IDMachine, LaserName, IPAddress, FilePath, CallerName, CallerPath, FreeData)
        End Function
        
        ''' <summary>
        ''' The lookups by IDMachine differ only in which contract member they call;
        ''' clsHypCut.GetDataLaser decodes the GetLaserdata reply from Base64 before using it.
        ''' </summary>
        Public Function GetLaserdata(ByVal IDMachine As Short) As String Implements dllHypCut.HCS_Service.IDataService.GetLaserdata
            Return MyBase.Channel.GetLaserdata(IDMachine)
        End Function
        
        Public Function GetLaserdataAsync(ByVal IDMachine As Short) As System.Threading.Tasks.Task(Of String) Implements dllHypCut.HCS_Service.IDataService.GetLaserdataAsync
            Return MyBase.Channel.GetLaserdataAsync(IDMachine)
        End Function
        
        Public Function GetDataJobs(ByVal IDMachine As Short) As String Implements dllHypCut.HCS_Service.IDataService.GetDataJobs
            Return MyBase.Channel.GetDataJobs(IDMachine)
        End Function
        
        Public Function GetDataJobsAsync(ByVal IDMachine As Short) As System.Threading.Tasks.Task(Of String) Implements dllHypCut.HCS_Service.IDataService.GetDataJobsAsync
            Return MyBase.Channel.GetDataJobsAsync(IDMachine)
        End Function
        
        Public Function GetRestPath(ByVal IDMachine As Short) As String Implements dllHypCut.HCS_Service.IDataService.GetRestPath
            Return MyBase.Channel.GetRestPath(IDMachine)
        End Function
        
        Public Function GetRestPathAsync(ByVal IDMachine As Short) As System.Threading.Tasks.Task(Of String) Implements dllHypCut.HCS_Service.IDataService.GetRestPathAsync
            Return MyBase.Channel.GetRestPathAsync(IDMachine)
        End Function
        
        ''' <summary>
        ''' Sends Base64 data together with the caller's IP and passes the service's string back
        ''' unchanged.
        ''' </summary>
        Public Function GetFilesToSend(ByVal base64Data As String, ByVal FromIP As String) As String Implements dllHypCut.HCS_Service.IDataService.GetFilesToSend
            Return MyBase.Channel.GetFilesToSend(base64Data, FromIP)
        End Function
        
        Public Function GetFilesToSendAsync(ByVal base64Data As String, ByVal FromIP As String) As System.Threading.Tasks.Task(Of String) Implements dllHypCut.HCS_Service.IDataService.GetFilesToSendAsync
            Return MyBase.Channel.GetFilesToSendAsync(base64Data, FromIP)
        End Function
    End Class
End Namespace
