' A SOAP client that calls a remote service with two operations, one sending a byte array as
' base64 and one sending a nullable string, each answering with a string. Synchronous calls pass
' the arguments to Invoke and return the first element of the reply. Asynchronous calls go through
' InvokeAsync with a completion callback that is created once per client; the callback wraps the
' outcome in an event-args object and raises the matching completed event. The endpoint comes from
' application settings in the constructor. The shadowed Url and UseDefaultCredentials properties
' share a flag that records whether credentials were chosen by the caller.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace localhost
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IZebraWCF", [Namespace]:="http://tempuri.org/")>  _
    Public Class ZebraWcf
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first PrintDataAsync call and reused by every later one.
        ''' </summary>
        Private PrintDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PrintLabelOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on by the constructor for a local
        ''' address rather than by the caller.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' This assignment runs the shadowed Url setter before the flag below is set.
            Me.Url = My.MySettings.Default.dllLanbemex_localhost_ZebraWcf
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
                ' Default credentials are cleared only when all three hold: the current address is
                ' local, the credentials were not set by the caller, and the new address is not
                ' local. Example: moving from localhost:8080 to a remote host on port 80 clears
                ' them; moving between two local ports keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even False, marks the choice as the caller's, so the Url setter
                ' never changes it afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event PrintDataCompleted As PrintDataCompletedEventHandler
        
        '''<remarks/>
        Public Event PrintLabelCompleted As PrintLabelCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IZebraWcf/PrintData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PrintData(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal data() As Byte) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> String
            ' The reply's single return value arrives as the first element of the results array.
            Dim results() As Object = Me.Invoke("PrintData", New Object() {data})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PrintDataAsync(ByVal data() As Byte)
            Me.PrintDataAsync(data, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PrintDataAsync(ByVal data() As Byte, ByVal userState As Object)
            ' The delegate is built lazily and kept, so repeated async calls share one callback.
            If (Me.PrintDataOperationCompleted Is Nothing) Then
                Me.PrintDataOperationCompleted = AddressOf Me.OnPrintDataOperationCompleted
            End If
            Me.InvokeAsync("PrintData", New Object() {data}, Me.PrintDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnPrintDataOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached; otherwise the outcome of the
            ' call is dropped.
            If (Not (Me.PrintDataCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs that carries the results,
                ' error, cancel state and the caller's userState.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrintDataCompleted(Me, New PrintDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IZebraWcf/PrintLabel", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PrintLabel(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal data As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> String
            ' A Nothing argument is sent as a nil element, as the parameter attribute allows.
            Dim results() As Object = Me.Invoke("PrintLabel", New Object() {data})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PrintLabelAsync(ByVal data As String)
            Me.PrintLabelAsync(data, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PrintLabelAsync(ByVal data As String, ByVal userState As Object)
            If (Me.PrintLabelOperationCompleted Is Nothing) Then
                Me.PrintLabelOperationCompleted = AddressOf Me.OnPrintLabelOperationCompleted
            End If
            ' Completion is reported through PrintLabelCompleted, which is raised only if a
            ' handler is attached.
            Me.InvokeAsync("PrintLabel", New Object() {data}, Me.PrintLabelOperationCompleted, userState)
        End Sub
        
        Private Sub OnPrintLabelOperationCompleted(ByVal arg As Object)
            If (Not (Me.PrintLabelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrintLabelCompleted(Me, New PrintLabelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call started with this same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing address counts as not local.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes the Uri constructor throw, so the exception
            ' reaches the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PrintDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply values from the service; element 0 is the returned string.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so outside code receives these objects only through the completed event.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws when the call failed or was cancelled, so the result is read only after a
                ' successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PrintLabelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Built by the label completion callback from the base class's completion data.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only after the check above passes; element 0 is the string the label
                ' operation returned.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub PrintDataCompletedEventHandler(ByVal sender As Object, ByVal e As PrintDataCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub PrintLabelCompletedEventHandler(ByVal sender As Object, ByVal e As PrintLabelCompletedEventArgs)
    
End Namespace
