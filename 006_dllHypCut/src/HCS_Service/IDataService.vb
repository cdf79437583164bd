' Declares the WCF service contract that a client uses to exchange data with a remote service:
' file content travels as base64 text, and results come back as a Boolean or a string. Every
' operation is declared twice, once as a blocking call and once returning a Task. Both forms of a
' pair carry the same Action and ReplyAction, so WCF treats them as a single message exchange and
' the caller can use either one. Channels built from this interface find their endpoint settings
' through the ConfigurationName given below.
Option Strict On
Option Explicit On

Imports System
Imports System.ServiceModel

Namespace HCS_Service
    
    ''' <summary>
    ''' The contract attribute of a client endpoint in configuration must equal this
    ''' ConfigurationName string, whatever the interface itself is called.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="HCS_Service.IDataService")>  _
    Public Interface IDataService
        
        ''' <summary>
        ''' The server dispatches on the Action header, so these URIs must match the service's
        ''' exactly or the call is rejected. The three dates are sent in the same message as the
        ''' base64 content and the file name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/SendData", ReplyAction:="http://tempuri.org/IDataService/SendDataResponse")>  _
        Function SendData(ByVal base64Data As String, ByVal vFileName As String, ByVal FromIP As String, ByVal CreationTime As Date, ByVal LastWriteTime As Date, ByVal LastAccessTime As Date) As Boolean
        
        ''' <summary>
        ''' This uses SendData's Action, so it is the same wire operation, and awaiting the Task
        ''' yields the Boolean the service returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/SendData", ReplyAction:="http://tempuri.org/IDataService/SendDataResponse")>  _
        Function SendDataAsync(ByVal base64Data As String, ByVal vFileName As String, ByVal FromIP As String, ByVal CreationTime As Date, ByVal LastWriteTime As Date, ByVal LastAccessTime As Date) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' The result is a string, not a Boolean, and its content comes entirely from the service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/SendDataToLaser", ReplyAction:="http://tempuri.org/IDataService/SendDataToLaserResponse")>  _
        Function SendDataToLaser(ByVal base64Data As String, ByVal vFileName As String, ByVal IPLaser As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/SendDataToLaser", ReplyAction:="http://tempuri.org/IDataService/SendDataToLaserResponse")>  _
        Function SendDataToLaserAsync(ByVal base64Data As String, ByVal vFileName As String, ByVal IPLaser As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' IDMachine is a Short, so a caller can only pass values from -32768 to 32767. All seven
        ''' arguments travel in one request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/SaveLaser", ReplyAction:="http://tempuri.org/IDataService/SaveLaserResponse")>  _
        Function SaveLaser(ByVal IDMachine As Short, ByVal LaserName As String, ByVal IPAddress As String, ByVal FilePath As String, ByVal CallerName As String, ByVal CallerPath As String, ByVal FreeData As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/SaveLaser", ReplyAction:="http://tempuri.org/IDataService/SaveLaserResponse")>  _
        Function SaveLaserAsync(ByVal IDMachine As Short, ByVal LaserName As String, ByVal IPAddress As String, ByVal FilePath As String, ByVal CallerName As String, ByVal CallerPath As String, ByVal FreeData As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' The machine id is the only input, and the service returns its answer as a single string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetLaserdata", ReplyAction:="http://tempuri.org/IDataService/GetLaserdataResponse")>  _
        Function GetLaserdata(ByVal IDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetLaserdata", ReplyAction:="http://tempuri.org/IDataService/GetLaserdataResponse")>  _
        Function GetLaserdataAsync(ByVal IDMachine As Short) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' This has the same shape as GetLaserdata but a different Action, so the service routes it
        ''' separately.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetDataJobs", ReplyAction:="http://tempuri.org/IDataService/GetDataJobsResponse")>  _
        Function GetDataJobs(ByVal IDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetDataJobs", ReplyAction:="http://tempuri.org/IDataService/GetDataJobsResponse")>  _
        Function GetDataJobsAsync(ByVal IDMachine As Short) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' This also takes only the machine id and returns a string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetRestPath", ReplyAction:="http://tempuri.org/IDataService/GetRestPathResponse")>  _
        Function GetRestPath(ByVal IDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetRestPath", ReplyAction:="http://tempuri.org/IDataService/GetRestPathResponse")>  _
        Function GetRestPathAsync(ByVal IDMachine As Short) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' Unlike SendData, this sends no file name or dates, only the base64 payload and the
        ''' caller's address.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetFilesToSend", ReplyAction:="http://tempuri.org/IDataService/GetFilesToSendResponse")>  _
        Function GetFilesToSend(ByVal base64Data As String, ByVal FromIP As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDataService/GetFilesToSend", ReplyAction:="http://tempuri.org/IDataService/GetFilesToSendResponse")>  _
        Function GetFilesToSendAsync(ByVal base64Data As String, ByVal FromIP As String) As System.Threading.Tasks.Task(Of String)
    End Interface
    
End Namespace
