
''' <summary>
''' Declares a WCF service contract whose six request-reply operations each take a dataconn string
''' first. A client proxy or channel built on it sends each call as a SOAP message tagged with that
''' method's Action and waits for a reply tagged with its ReplyAction. ConfigurationName ties the
''' contract to the endpoint entry ServiceReference1.ILanbemex2Sator in the application
''' configuration, so the two names must stay in step.
''' </summary>
<System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ServiceReference1.ILanbemex2Sator"), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Interface ILanbemex2Sator
    
    ''' <summary>
    ''' The Action and ReplyAction strings must match the service's contract exactly, because WCF
    ''' dispatches messages by Action.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILanbemex2Sator/LanbemexDeleteSped", ReplyAction:="http://tempuri.org/ILanbemex2Sator/LanbemexDeleteSpedResponse")>  _
    Function LanbemexDeleteSped(ByVal dataconn As String, ByVal nrSped As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILanbemex2Sator/LanbemexAvanzaSped", ReplyAction:="http://tempuri.org/ILanbemex2Sator/LanbemexAvanzaSpedResponse")>  _
    Function LanbemexAvanzaSped(ByVal dataconn As String, ByVal nrSped As String) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILanbemex2Sator/LanbemexResumeSped", ReplyAction:="http://tempuri.org/ILanbemex2Sator/LanbemexResumeSpedResponse")>  _
    Function LanbemexResumeSped(ByVal dataconn As String, ByVal nrSped As String) As Boolean
    
    ''' <summary>
    ''' This is the only operation that returns a Short rather than a Boolean, and the only one that
    ''' takes just dataconn.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILanbemex2Sator/SyncroMaga", ReplyAction:="http://tempuri.org/ILanbemex2Sator/SyncroMagaResponse")>  _
    Function SyncroMaga(ByVal dataconn As String) As Short
    
    ''' <summary>
    ''' Here nrPrefatt is an Integer, while the other operations pass their identifiers as strings.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILanbemex2Sator/LanbemexDeleteFatt", ReplyAction:="http://tempuri.org/ILanbemex2Sator/LanbemexDeleteFattResponse")>  _
    Function LanbemexDeleteFatt(ByVal dataconn As String, ByVal nrPrefatt As Integer) As Boolean
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILanbemex2Sator/LanbemexMovePack", ReplyAction:="http://tempuri.org/ILanbemex2Sator/LanbemexMovePackResponse")>  _
    Function LanbemexMovePack(ByVal dataconn As String, ByVal nrPack As String, ByVal nrSped As String) As Boolean
    
End Interface
