' Wraps a remote SOAP web service so callers can invoke its six operations in two ways:
' synchronously, getting the typed return value directly, or asynchronously, getting it later
' through a completion event. Each operation follows one path. The public method packs its
' arguments into an object array, the inherited Invoke or InvokeAsync sends them under the
' operation name, and the first element of the reply array is cast to the declared result type. In
' the asynchronous form, a lazily cached callback turns the base class's InvokeCompletedEventArgs
' into an operation-specific event-args object and raises the matching event. The shadowed Url and
' UseDefaultCredentials properties share one flag, which decides whether default credentials are
' dropped when the endpoint moves away from a local host.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The binding attribute ties every SoapDocumentMethod on this class to the Service1Soap binding,
''' while the inherited SoapHttpClientProtocol does the HTTP transport and the XML serialization of
''' arguments and replies.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://tempuri.org/")>  _
Public Class Service1
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Cached completion callback for AddAziendaAsync. It stays Nothing until the first
    ''' asynchronous call and is then reused, so later calls pass the same delegate instance to
    ''' InvokeAsync.
    ''' </summary>
    Private AddAziendaOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Cached completion callback for GetDBaseAsync, created on first use in the same way as the
    ''' others.
    ''' </summary>
    Private GetDBaseOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Cached completion callback for TestPasswordAsync.
    ''' </summary>
    Private TestPasswordOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Cached completion callback for SendDataAsync.
    ''' </summary>
    Private SendDataOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Cached completion callback for GetDataAsync.
    ''' </summary>
    Private GetDataOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Cached completion callback for GetLanbemexLicAsync.
    ''' </summary>
    Private GetLanbemexLicOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' True once a caller has assigned UseDefaultCredentials, or when the constructor found a
    ''' non-local endpoint. While it is false, moving the Url from a local address to a non-local
    ''' one resets default credentials to false.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    Public Sub New()
        MyBase.New
        ' The endpoint address is read from application settings, so pointing the proxy at another
        ' server needs only a settings change. The assignment goes through the shadowed Url setter
        ' below.
        Me.Url = Global.dllLanbemexLic.net.mimeza.server.My.MySettings.Default.dllLanbemexLic_net_mimeza_server_Service1
        ' For a local endpoint, default credentials are switched on automatically but the flag
        ' stays false, so a later Url change may undo that choice. For any other endpoint the flag
        ' is set to true, so later Url changes leave the credentials as they are.
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            Me.UseDefaultCredentials = true
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' Credentials are cleared only when all three conditions hold: the current URL is
            ' local, the credential choice was automatic, and the new URL is not local. For
            ' example, moving from localhost port 8080 to a remote host on port 80 clears them,
            ' while moving to localhost port 9090 keeps them.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                MyBase.UseDefaultCredentials = false
            End If
            MyBase.Url = value
        End Set
    End Property
    
    ''' <summary>
    ''' Shadows the base property so that any assignment records an explicit choice.
    ''' </summary>
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            ' Even assigning the current value marks the choice as the caller's, after which the
            ' Url setter never overrides it.
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    ''' <summary>
    ''' Each of these events is raised by the matching On...OperationCompleted method when an
    ''' asynchronous call ends, whether it succeeded, failed or was cancelled. Handlers must check
    ''' Error and Cancelled before reading Result.
    ''' </summary>
    Public Event AddAziendaCompleted As AddAziendaCompletedEventHandler
    
    Public Event GetDBaseCompleted As GetDBaseCompletedEventHandler
    
    Public Event TestPasswordCompleted As TestPasswordCompletedEventHandler
    
    Public Event SendDataCompleted As SendDataCompletedEventHandler
    
    Public Event GetDataCompleted As GetDataCompletedEventHandler
    
    Public Event GetLanbemexLicCompleted As GetLanbemexLicCompletedEventHandler
    
    ''' <summary>
    ''' The SOAP action and namespaces must match the service contract. The arguments go as wrapped
    ''' literal elements in the order of the object array below, which the base class pairs with
    ''' this method's parameters by position, so reordering either one breaks the request.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AddAzienda", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function AddAzienda(ByVal PID As String, ByVal DBasePath As String, ByVal NomeAzienda As String, ByVal Password As String) As String
        Dim results() As Object = Me.Invoke("AddAzienda", New Object() {PID, DBasePath, NomeAzienda, Password})
        ' Faults and transport errors surface as exceptions from Invoke, so this cast runs only on
        ' a reply. Option Strict Off allows this conversion from Object.
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub AddAziendaAsync(ByVal PID As String, ByVal DBasePath As String, ByVal NomeAzienda As String, ByVal Password As String)
        ' Passes Nothing as userState. To tell concurrent calls apart in the handler, or to cancel
        ' one of them, use the overload that takes a distinct userState.
        Me.AddAziendaAsync(PID, DBasePath, NomeAzienda, Password, Nothing)
    End Sub
    
    Public Overloads Sub AddAziendaAsync(ByVal PID As String, ByVal DBasePath As String, ByVal NomeAzienda As String, ByVal Password As String, ByVal userState As Object)
        ' The callback is created once per proxy instance and then reused by every later
        ' AddAziendaAsync call.
        If (Me.AddAziendaOperationCompleted Is Nothing) Then
            Me.AddAziendaOperationCompleted = AddressOf Me.OnAddAziendaOperationCompleted
        End If
        Me.InvokeAsync("AddAzienda", New Object() {PID, DBasePath, NomeAzienda, Password}, Me.AddAziendaOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Called through the SendOrPostCallback when the base class finishes the call. Checking the
    ''' event's backing field first avoids building event args when nobody is subscribed. The cast
    ''' relies on the base always passing InvokeCompletedEventArgs.
    ''' </summary>
    Private Sub OnAddAziendaOperationCompleted(ByVal arg As Object)
        If (Not (Me.AddAziendaCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState are handed over unchanged, so reading Result
            ' later rethrows any stored error.
            RaiseEvent AddAziendaCompleted(Me, New AddAziendaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDBase", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDBase() As System.Data.DataSet
        ' GetDBase takes no arguments, so an empty array is sent, and the reply element is
        ' deserialized into a DataSet.
        Dim results() As Object = Me.Invoke("GetDBase", New Object(-1) {})
        Return CType(results(0),System.Data.DataSet)
    End Function
    
    Public Overloads Sub GetDBaseAsync()
        Me.GetDBaseAsync(Nothing)
    End Sub
    
    Public Overloads Sub GetDBaseAsync(ByVal userState As Object)
        ' Same lazy caching of the callback as in AddAziendaAsync.
        If (Me.GetDBaseOperationCompleted Is Nothing) Then
            Me.GetDBaseOperationCompleted = AddressOf Me.OnGetDBaseOperationCompleted
        End If
        Me.InvokeAsync("GetDBase", New Object(-1) {}, Me.GetDBaseOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetDBaseOperationCompleted(ByVal arg As Object)
        ' Skips building the event args when GetDBaseCompleted has no subscribers.
        If (Not (Me.GetDBaseCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDBaseCompleted(Me, New GetDBaseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TestPassword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function TestPassword(ByVal PID As String, ByVal Password As String) As Boolean
        ' The reply element is converted to Boolean. A fault throws from Invoke instead of
        ' returning False.
        Dim results() As Object = Me.Invoke("TestPassword", New Object() {PID, Password})
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub TestPasswordAsync(ByVal PID As String, ByVal Password As String)
        Me.TestPasswordAsync(PID, Password, Nothing)
    End Sub
    
    Public Overloads Sub TestPasswordAsync(ByVal PID As String, ByVal Password As String, ByVal userState As Object)
        ' The callback is cached on the first asynchronous TestPassword call.
        If (Me.TestPasswordOperationCompleted Is Nothing) Then
            Me.TestPasswordOperationCompleted = AddressOf Me.OnTestPasswordOperationCompleted
        End If
        Me.InvokeAsync("TestPassword", New Object() {PID, Password}, Me.TestPasswordOperationCompleted, userState)
    End Sub
    
    Private Sub OnTestPasswordOperationCompleted(ByVal arg As Object)
        ' Skips building the event args when TestPasswordCompleted has no subscribers.
        If (Not (Me.TestPasswordCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent TestPasswordCompleted(Me, New TestPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SendData(ByVal PID As String, ByVal Password As String, ByVal Data As String) As Boolean
        ' PID, Password and Data are sent in that order, and the service's Boolean reply is
        ' returned as is.
        Dim results() As Object = Me.Invoke("SendData", New Object() {PID, Password, Data})
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub SendDataAsync(ByVal PID As String, ByVal Password As String, ByVal Data As String)
        Me.SendDataAsync(PID, Password, Data, Nothing)
    End Sub
    
    Public Overloads Sub SendDataAsync(ByVal PID As String, ByVal Password As String, ByVal Data As String, ByVal userState As Object)
        ' The callback is cached on the first asynchronous SendData call.
        If (Me.SendDataOperationCompleted Is Nothing) Then
            Me.SendDataOperationCompleted = AddressOf Me.OnSendDataOperationCompleted
        End If
        Me.InvokeAsync("SendData", New Object() {PID, Password, Data}, Me.SendDataOperationCompleted, userState)
    End Sub
    
    Private Sub OnSendDataOperationCompleted(ByVal arg As Object)
        ' Skips building the event args when SendDataCompleted has no subscribers.
        If (Not (Me.SendDataCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendDataCompleted(Me, New SendDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetData(ByVal PID As String, ByVal Password As String, ByVal SQL As String) As String
        ' The SQL argument travels as plain text inside the request, and the reply is a single
        ' string whose format this class does not interpret.
        Dim results() As Object = Me.Invoke("GetData", New Object() {PID, Password, SQL})
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub GetDataAsync(ByVal PID As String, ByVal Password As String, ByVal SQL As String)
        Me.GetDataAsync(PID, Password, SQL, Nothing)
    End Sub
    
    Public Overloads Sub GetDataAsync(ByVal PID As String, ByVal Password As String, ByVal SQL As String, ByVal userState As Object)
        ' The callback is cached on the first asynchronous GetData call.
        If (Me.GetDataOperationCompleted Is Nothing) Then
            Me.GetDataOperationCompleted = AddressOf Me.OnGetDataOperationCompleted
        End If
        Me.InvokeAsync("GetData", New Object() {PID, Password, SQL}, Me.GetDataOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetDataOperationCompleted(ByVal arg As Object)
        ' Skips building the event args when GetDataCompleted has no subscribers.
        If (Not (Me.GetDataCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDataCompleted(Me, New GetDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetLanbemexLic", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetLanbemexLic(ByVal pi As String, ByVal ll As String) As String
        ' pi and ll are sent in that order as the wrapped request elements, and the first reply
        ' element is returned as a string.
        Dim results() As Object = Me.Invoke("GetLanbemexLic", New Object() {pi, ll})
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub GetLanbemexLicAsync(ByVal pi As String, ByVal ll As String)
        Me.GetLanbemexLicAsync(pi, ll, Nothing)
    End Sub
    
    Public Overloads Sub GetLanbemexLicAsync(ByVal pi As String, ByVal ll As String, ByVal userState As Object)
        ' The callback is cached on the first asynchronous GetLanbemexLic call.
        If (Me.GetLanbemexLicOperationCompleted Is Nothing) Then
            Me.GetLanbemexLicOperationCompleted = AddressOf Me.OnGetLanbemexLicOperationCompleted
        End If
        Me.InvokeAsync("GetLanbemexLic", New Object() {pi, ll}, Me.GetLanbemexLicOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetLanbemexLicOperationCompleted(ByVal arg As Object)
        ' Skips building the event args when GetLanbemexLicCompleted has no subscribers.
        If (Not (Me.GetLanbemexLicCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetLanbemexLicCompleted(Me, New GetLanbemexLicCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Cancels the pending asynchronous call registered under userState. The completed event for
    ''' that call still fires, with Cancelled set to True, so reading Result then throws.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        ' A non-null URL must parse as an absolute Uri; otherwise the Uri constructor throws here.
        Dim wsUri As System.Uri = New System.Uri(url)
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class

''' <summary>
''' Carries the outcome of an asynchronous AddAzienda call. The base class holds the error, the
''' cancellation flag and the user state, and this class adds the reply array.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class AddAziendaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Reply array as received from the base class; only element 0 is read.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' RaiseExceptionIfNecessary throws if the call failed or was cancelled, so Result is
            ' safe to read only after checking Error and Cancelled.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' Carries the outcome of an asynchronous GetDBase call, exposing its DataSet through Result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class GetDBaseCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As System.Data.DataSet
        Get
            ' Rethrows a stored failure or reports cancellation before the DataSet is returned.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),System.Data.DataSet)
        End Get
    End Property
End Class

''' <summary>
''' Carries the outcome of an asynchronous TestPassword call, exposing its Boolean reply through
''' Result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class TestPasswordCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            ' If the call failed, this throws rather than returning False, so a failure cannot be
            ' mistaken for a negative answer.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Carries the outcome of an asynchronous SendData call, exposing its Boolean reply through Result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class SendDataCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            ' Throws on failure or cancellation before the Boolean is converted.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Carries the outcome of an asynchronous GetData call, exposing its string reply through Result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class GetDataCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' Throws on failure or cancellation before the string is returned.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' The outcome of a background GetLanbemexLic call; Result holds the returned string.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class GetLanbemexLicCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Reply array as received from the base class; Result reads only its first element.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' Throws on failure or cancellation before the string is returned.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' Handler signature for AddAziendaCompleted. The sender is the Service1 instance that raised the
''' event.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub AddAziendaCompletedEventHandler(ByVal sender As Object, ByVal e As AddAziendaCompletedEventArgs)

''' <summary>
''' Handler signature for GetDBaseCompleted, with the Service1 instance as sender.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub GetDBaseCompletedEventHandler(ByVal sender As Object, ByVal e As GetDBaseCompletedEventArgs)

''' <summary>
''' Handler signature for TestPasswordCompleted, with the Service1 instance as sender.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub TestPasswordCompletedEventHandler(ByVal sender As Object, ByVal e As TestPasswordCompletedEventArgs)

''' <summary>
''' Handler signature for SendDataCompleted, with the Service1 instance as sender.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub SendDataCompletedEventHandler(ByVal sender As Object, ByVal e As SendDataCompletedEventArgs)

''' <summary>
''' Handler signature for GetDataCompleted, with the Service1 instance as sender.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub GetDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataCompletedEventArgs)

''' <summary>
''' Handler signature for GetLanbemexLicCompleted, with the Service1 instance as sender.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub GetLanbemexLicCompletedEventHandler(ByVal sender As Object, ByVal e As GetLanbemexLicCompletedEventArgs)
