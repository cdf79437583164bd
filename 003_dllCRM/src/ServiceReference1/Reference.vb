' Declares a WCF service contract and a typed client proxy for it. The interface lists each remote
' operation with the action URI that identifies its request and reply messages. The client class
' implements that interface by handing every call, with its arguments unchanged, to the channel
' held by its ClientBase parent. A caller picks a constructor to choose the endpoint (a named
' configuration, a configuration plus an address, or a binding plus an address), then calls
' methods. Each call blocks until the reply arrives, the send timeout elapses or a communication
' error is thrown. All calls on one instance share that one channel, so after a fault the instance
' cannot be reused and a new client has to be built.
Option Strict On
Option Explicit On


Namespace ServiceReference1
    
    ''' <summary>
    ''' ConfigurationName is the contract name that an endpoint entry in the application
    ''' configuration must carry for the configuration-based constructors below to find it. Renaming
    ''' the interface does not change it, but changing this string does.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ServiceReference1.ISvcInd40")>  _
    Friend Interface ISvcInd40
        
        ''' <summary>
        ''' The server dispatches on the Action value, and the reply must carry ReplyAction. These
        ''' strings form the wire contract, and so do the parameter names under the default
        ''' serializer. Changing either without a matching change in the service leaves calls
        ''' unmatched or makes arguments arrive as defaults.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/AddStationREM", ReplyAction:="http://tempuri.org/ISvcInd40/AddStationREMResponse")>  _
        Function AddStationREM(ByVal IDStation As Short, ByVal ServerName As String, ByVal UserName As String, ByVal Password As String) As String
        
        ''' <summary>
        ''' Short parameters accept only -32768 to 32767. Under Option Strict On, a caller holding
        ''' an Integer must convert explicitly, and CShort(40000) throws OverflowException before
        ''' any message is sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/LinkMachinesREM", ReplyAction:="http://tempuri.org/ISvcInd40/LinkMachinesREMResponse")>  _
        Function LinkMachinesREM(ByVal IDStation As Short, ByVal ID As Short, ByVal IDGIDA As Short) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/AddCommesseREM", ReplyAction:="http://tempuri.org/ISvcInd40/AddCommesseREMResponse")>  _
        Function AddCommesseREM(ByVal IDStation As Short, ByVal data As String) As Boolean
        
        ''' <summary>
        ''' DataSet results travel as XML with their schema inside the reply. A large table can
        ''' therefore exceed the binding's maximum received message size, which shows up as a
        ''' communication exception on the client rather than as a partial result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetDataCommesseREM", ReplyAction:="http://tempuri.org/ISvcInd40/GetDataCommesseREMResponse")>  _
        Function GetDataCommesseREM(ByVal IDLanbemex As Short, ByVal vCommessa As String, ByVal TestMode As Boolean) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetTableProgrammiREM", ReplyAction:="http://tempuri.org/ISvcInd40/GetTableProgrammiREMResponse")>  _
        Function GetTableProgrammiREM(ByVal IDGIDA As Short) As System.Data.DataSet
        
        ''' <summary>
        ''' The destination path and the overwrite flag are only forwarded inside the request; no
        ''' code here reads or writes files.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetTableAndFilesProgrammiREM", ReplyAction:="http://tempuri.org/ISvcInd40/GetTableAndFilesProgrammiREMResponse")>  _
        Function GetTableAndFilesProgrammiREM(ByVal IDLanbemex As Short, ByVal vDestPath As String, ByVal vOverwrite As Boolean) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetFileProgrammaREM", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileProgrammaREMResponse")>  _
        Function GetFileProgrammaREM(ByVal IDLanbemex As Short, ByVal vFileName As String, ByVal vDestPath As String, ByVal vOverwrite As Boolean) As Boolean
        
        ''' <summary>
        ''' Port and timeout are Short like the ids, so a port above 32767, such as 50000, cannot be
        ''' expressed through this operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/AddLaserPenta", ReplyAction:="http://tempuri.org/ISvcInd40/AddLaserPentaResponse")>  _
        Function AddLaserPenta(ByVal vIDMachine As Short, ByVal vName As String, ByVal vIPAddress As String, ByVal vFilePath As String, ByVal vPort As Short, ByVal vTimeout As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/RemoveLaserPenta", ReplyAction:="http://tempuri.org/ISvcInd40/RemoveLaserPentaResponse")>  _
        Function RemoveLaserPenta(ByVal vIDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetPentaLasers", ReplyAction:="http://tempuri.org/ISvcInd40/GetPentaLasersResponse")>  _
        Function GetPentaLasers() As String
        
        ''' <summary>
        ''' The Date is serialized as an XML dateTime, and its Kind decides whether a time zone
        ''' offset is written. A local value and an unspecified value with the same clock time can
        ''' therefore reach the service differently.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/CloseJob", ReplyAction:="http://tempuri.org/ISvcInd40/CloseJobResponse")>  _
        Function CloseJob(ByVal vIDJob As Integer, ByVal vCompletedDate As Date) As String
        
        ''' <summary>
        ''' Unlike LinkFileToMachine, which takes a file name, this operation takes a source path
        ''' plus an Overwrite flag. Both pass the destination machine id as Short and vIDCommessa as
        ''' Integer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/SendFileToMachine", ReplyAction:="http://tempuri.org/ISvcInd40/SendFileToMachineResponse")>  _
        Function SendFileToMachine(ByVal vSourcePath As String, ByVal vIDMachineDest As Short, ByVal vSourceIP As String, ByVal vUserName As String, ByVal vIDCommessa As Integer, ByVal Overwrite As Boolean) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/LinkFileToMachine", ReplyAction:="http://tempuri.org/ISvcInd40/LinkFileToMachineResponse")>  _
        Function LinkFileToMachine(ByVal vFileName As String, ByVal vIDMachineDest As Short, ByVal vSourceIP As String, ByVal vUserName As String, ByVal vIDCommessa As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetFileJobs", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsResponse")>  _
        Function GetFileJobs(ByVal vIDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetFileJobsDone", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsDoneResponse")>  _
        Function GetFileJobsDone(ByVal vIDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetFileJobsData", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsDataResponse")>  _
        Function GetFileJobsData(ByVal vIDMachine As Short, ByVal vFileName As String) As String
        
        ''' <summary>
        ''' Unlike the other FileJobs operations, this one takes no machine id. The set of files to
        ''' remove travels entirely inside the one string argument, which the client passes on
        ''' without parsing or validating it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/RemoveFileJobsDone", ReplyAction:="http://tempuri.org/ISvcInd40/RemoveFileJobsDoneResponse")>  _
        Function RemoveFileJobsDone(ByVal FileNamesJson As String) As String
        
        ''' <summary>
        ''' The job list is likewise one opaque string. Every operation from here on also returns a
        ''' String, so any structure in the results is for the caller to parse.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetFileJobsStatus", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsStatusResponse")>  _
        Function GetFileJobsStatus(ByVal vIDMachine As Short, ByVal jListJobs As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetFileJobsUnLinked", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsUnLinkedResponse")>  _
        Function GetFileJobsUnLinked(ByVal vIDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/GetFileJobsUnCommissioned", ReplyAction:="http://tempuri.org/ISvcInd40/GetFileJobsUnCommissionedResponse")>  _
        Function GetFileJobsUnCommissioned(ByVal vIDMachine As Short) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/UpdateIDLanbemexCommessa", ReplyAction:="http://tempuri.org/ISvcInd40/UpdateIDLanbemexCommessaResponse")>  _
        Function UpdateIDLanbemexCommessa(ByVal vIDJob As Integer, ByVal vLanbemexIDCommessa As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/AddRobotSald", ReplyAction:="http://tempuri.org/ISvcInd40/AddRobotSaldResponse")>  _
        Function AddRobotSald(ByVal vIDMachine As Short, ByVal vName As String, ByVal vIPAddress As String, ByVal vFilePath As String, ByVal Data As String) As String
        
        ''' <summary>
        ''' vIDJob is Short here, whereas CloseJob and UpdateIDLanbemexCommessa take job ids as Integer,
        ''' so a job id above 32767 can be passed to those calls but not to this one.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISvcInd40/SetFileJobsIDCommessa", ReplyAction:="http://tempuri.org/ISvcInd40/SetFileJobsIDCommessaResponse")>  _
        Function SetFileJobsIDCommessa(ByVal vIDMachine As Short, ByVal vIDJob As Short, ByVal vIDCommessa As Integer) As String
    End Interface
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger's Step Into pass over the members of this class, so
    ''' stepping into a call from caller code does not stop inside these wrappers.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Friend Class SvcInd40Client
        Inherits System.ServiceModel.ClientBase(Of dllCRM.ServiceReference1.ISvcInd40)
        Implements dllCRM.ServiceReference1.ISvcInd40
        
        ''' <summary>
        ''' With no arguments, the endpoint comes from configuration, which must hold exactly one
        ''' endpoint for this contract's configuration name. If there are none or several,
        ''' construction fails with InvalidOperationException.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the endpoint entry whose name matches, which lets one configuration hold several
        ''' endpoints for the same contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Binding and behaviour come from the named entry, while the address string replaces its
        ''' address, for example to point the same settings at another server. The string is parsed
        ''' as an endpoint URI.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file at all, because binding and address are supplied in code.
        ''' This is the overload to use when the hosting application has no matching endpoint entry.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Each wrapper reads MyBase.Channel, which opens the channel on first use, and returns the
        ''' service's answer unchanged. Exceptions such as TimeoutException, CommunicationException
        ''' or FaultException propagate to the caller, with no retry or translation here.
        ''' </summary>
        Public Function AddStationREM(ByVal IDStation As Short, ByVal ServerName As String, ByVal UserName As String, ByVal Password As String) As String Implements dllCRM.ServiceReference1.ISvcInd40.AddStationREM
            Return MyBase.Channel.AddStationREM(IDStation, ServerName, UserName, Password)
        End Function
        
        Public Function LinkMachinesREM(ByVal IDStation As Short, ByVal ID As Short, ByVal IDGIDA As Short) As Boolean Implements dllCRM.ServiceReference1.ISvcInd40.LinkMachinesREM
            Return MyBase.Channel.LinkMachinesREM(IDStation, ID, IDGIDA)
        End Function
        
        Public Function AddCommesseREM(ByVal IDStation As Short, ByVal data As String) As Boolean Implements dllCRM.ServiceReference1.ISvcInd40.AddCommesseREM
            Return MyBase.Channel.AddCommesseREM(IDStation, data)
        End Function
        
        Public Function GetDataCommesseREM(ByVal IDLanbemex As Short, ByVal vCommessa As String, ByVal TestMode As Boolean) As System.Data.DataSet Implements dllCRM.ServiceReference1.ISvcInd40.GetDataCommesseREM
            Return MyBase.Channel.GetDataCommesseREM(IDLanbemex, vCommessa, TestMode)
        End Function
        
        Public Function GetTableProgrammiREM(ByVal IDGIDA As Short) As System.Data.DataSet Implements dllCRM.ServiceReference1.ISvcInd40.GetTableProgrammiREM
            Return MyBase.Channel.GetTableProgrammiREM(IDGIDA)
        End Function
        
        Public Function GetTableAndFilesProgrammiREM(ByVal IDLanbemex As Short, ByVal vDestPath As String, ByVal vOverwrite As Boolean) As System.Data.DataSet Implements dllCRM.ServiceReference1.ISvcInd40.GetTableAndFilesProgrammiREM
            Return MyBase.Channel.GetTableAndFilesProgrammiREM(IDLanbemex, vDestPath, vOverwrite)
        End Function
        
        Public Function GetFileProgrammaREM(ByVal IDLanbemex As Short, ByVal vFileName As String, ByVal vDestPath As String, ByVal vOverwrite As Boolean) As Boolean Implements dllCRM.ServiceReference1.ISvcInd40.GetFileProgrammaREM
            Return MyBase.Channel.GetFileProgrammaREM(IDLanbemex, vFileName, vDestPath, vOverwrite)
        End Function
        
        Public Function AddLaserPenta(ByVal vIDMachine As Short, ByVal vName As String, ByVal vIPAddress As String, ByVal vFilePath As String, ByVal vPort As Short, ByVal vTimeout As Short) As String Implements dllCRM.ServiceReference1.ISvcInd40.AddLaserPenta
            Return MyBase.Channel.AddLaserPenta(vIDMachine, vName, vIPAddress, vFilePath, vPort, vTimeout)
        End Function
        
        Public Function RemoveLaserPenta(ByVal vIDMachine As Short) As String Implements dllCRM.ServiceReference1.ISvcInd40.RemoveLaserPenta
            Return MyBase.Channel.RemoveLaserPenta(vIDMachine)
        End Function
        
        Public Function GetPentaLasers() As String Implements dllCRM.ServiceReference1.ISvcInd40.GetPentaLasers
            ' Visual Basic allows a parameterless function to be invoked without parentheses, so
            ' this is a call, not a property read.
            Return MyBase.Channel.GetPentaLasers
        End Function
        
        Public Function CloseJob(ByVal vIDJob As Integer, ByVal vCompletedDate As Date) As String Implements dllCRM.ServiceReference1.ISvcInd40.CloseJob
            Return MyBase.Channel.CloseJob(vIDJob, vCompletedDate)
        End Function
        
        Public Function SendFileToMachine(ByVal vSourcePath As String, ByVal vIDMachineDest As Short, ByVal vSourceIP As String, ByVal vUserName As String, ByVal vIDCommessa As Integer, ByVal Overwrite As Boolean) As String Implements dllCRM.ServiceReference1.ISvcInd40.SendFileToMachine
            Return MyBase.Channel.SendFileToMachine(vSourcePath, vIDMachineDest, vSourceIP, vUserName, vIDCommessa, Overwrite)
        End Function
        
        Public Function LinkFileToMachine(ByVal vFileName As String, ByVal vIDMachineDest As Short, ByVal vSourceIP As String, ByVal vUserName As String, ByVal vIDCommessa As Integer) As String Implements dllCRM.ServiceReference1.ISvcInd40.LinkFileToMachine
            Return MyBase.Channel.LinkFileToMachine(vFileName, vIDMachineDest, vSourceIP, vUserName, vIDCommessa)
        End Function
        
        Public Function GetFileJobs(ByVal vIDMachine As Short) As String Implements dllCRM.ServiceReference1.ISvcInd40.GetFileJobs
            Return MyBase.Channel.GetFileJobs(vIDMachine)
        End Function
        
        Public Function GetFileJobsDone(ByVal vIDMachine As Short) As String Implements dllCRM.ServiceReference1.ISvcInd40.GetFileJobsDone
            Return MyBase.Channel.GetFileJobsDone(vIDMachine)
        End Function
        
        Public Function GetFileJobsData(ByVal vIDMachine As Short, ByVal vFileName As String) As String Implements dllCRM.ServiceReference1.ISvcInd40.GetFileJobsData
            Return MyBase.Channel.GetFileJobsData(vIDMachine, vFileName)
        End Function
        
        ''' <summary>
        ''' Whatever string is given, including an empty one, is forwarded unchanged, and the
        ''' outcome is reported only through the returned String.
        ''' </summary>
        Public Function RemoveFileJobsDone(ByVal FileNamesJson As String) As String Implements dllCRM.ServiceReference1.ISvcInd40.RemoveFileJobsDone
            Return MyBase.Channel.RemoveFileJobsDone(FileNamesJson)
        End Function
        
        Public Function GetFileJobsStatus(ByVal vIDMachine As Short, ByVal jListJobs As String) As String Implements dllCRM.ServiceReference1.ISvcInd40.GetFileJobsStatus
            Return MyBase.Channel.GetFileJobsStatus(vIDMachine, jListJobs)
        End Function
        
        Public Function GetFileJobsUnLinked(ByVal vIDMachine As Short) As String Implements dllCRM.ServiceReference1.ISvcInd40.GetFileJobsUnLinked
            Return MyBase.Channel.GetFileJobsUnLinked(vIDMachine)
        End Function
        
        Public Function GetFileJobsUnCommissioned(ByVal vIDMachine As Short) As String Implements dllCRM.ServiceReference1.ISvcInd40.GetFileJobsUnCommissioned
            Return MyBase.Channel.GetFileJobsUnCommissioned(vIDMachine)
        End Function
        
        ''' <summary>
        ''' Both ids are Integer and share a type, so swapping the job id and the commessa id still
        ''' compiles under Option Strict. The mistake goes unnoticed until the service acts on it.
        ''' </summary>
        Public Function UpdateIDLanbemexCommessa(ByVal vIDJob As Integer, ByVal vLanbemexIDCommessa As Integer) As String Implements dllCRM.ServiceReference1.ISvcInd40.UpdateIDLanbemexCommessa
            Return MyBase.Channel.UpdateIDLanbemexCommessa(vIDJob, vLanbemexIDCommessa)
        End Function
        
        ''' <summary>
        ''' Has the same shape as AddLaserPenta up to vFilePath, but ends with a free-form Data
        ''' string instead of port and timeout.
        ''' </summary>
        Public Function AddRobotSald(ByVal vIDMachine As Short, ByVal vName As String, ByVal vIPAddress As String, ByVal vFilePath As String, ByVal Data As String) As String Implements dllCRM.ServiceReference1.ISvcInd40.AddRobotSald
            Return MyBase.Channel.AddRobotSald(vIDMachine, vName, vIPAddress, vFilePath, Data)
        End Function
        
        ''' <summary>
        ''' vIDMachine and vIDJob are both Short, so passing them in the wrong order also compiles
        ''' silently. vIDCommessa is Integer, as in SendFileToMachine and LinkFileToMachine.
        ''' </summary>
        Public Function SetFileJobsIDCommessa(ByVal vIDMachine As Short, ByVal vIDJob As Short, ByVal vIDCommessa As Integer) As String Implements dllCRM.ServiceReference1.ISvcInd40.SetFileJobsIDCommessa
            Return MyBase.Channel.SetFileJobsIDCommessa(vIDMachine, vIDJob, vIDCommessa)
        End Function
    End Class
End Namespace
