' Client proxy for a SOAP RPC service with one operation that takes four strings and returns an
' integer. Calls go through the base SoapHttpClientProtocol. The blocking form reads the first
' result slot, while the async form registers one cached callback that wraps the base completion
' arguments in a typed event argument and raises the completion event. The endpoint comes from
' application settings at construction. The Url and UseDefaultCredentials overrides share a flag,
' so that default credentials switched on automatically for a localhost endpoint are switched off
' again on moving to a non-local address, unless the caller set them.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace elibom
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="sendmessagewsSoapBinding", [Namespace]:="http://www.elibomsms.com/sendmessage")>  _
    Public Class SendMessageWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private sendMessageOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This flag is True once the caller assigns UseDefaultCredentials, or when the
        ''' constructor's endpoint was not local, and while it is False the Url setter may turn
        ''' default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.RenveRex_elibom_SendMessageWSService
            ' A local endpoint gets default credentials automatically but is marked as not
            ' explicit, so a later move to a remote Url can undo them.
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
                ' Default credentials are cleared only when leaving a local endpoint for a
                ' non-local one while the value is still the automatic one. For example, moving
                ' from localhost:8080 to a remote host resets the value to False, but not if the
                ' caller had set it.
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
                ' Any assignment through this property, even to the current value, stops the Url
                ' setter from changing credentials later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event sendMessageCompleted As sendMessageCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://www.elibomsms.com/sendmessage", ResponseNamespace:="http://www.elibomsms.com/sendmessage")>  _
        Public Function sendMessage(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal message As String) As <System.Xml.Serialization.SoapElementAttribute("sendMessageReturn")> Integer
            ' The positional array must follow the remote operation's parameter order, and the
            ' reply's single value arrives in results(0).
            Dim results() As Object = Me.Invoke("sendMessage", New Object() {username, password, [to], message})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub sendMessageAsync(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal message As String)
            Me.sendMessageAsync(username, password, [to], message, Nothing)
        End Sub
        
        Public Overloads Sub sendMessageAsync(ByVal username As String, ByVal password As String, ByVal [to] As String, ByVal message As String, ByVal userState As Object)
            ' The callback delegate is created once and then reused for every async call on this
            ' instance.
            If (Me.sendMessageOperationCompleted Is Nothing) Then
                Me.sendMessageOperationCompleted = AddressOf Me.OnsendMessageOperationCompleted
            End If
            Me.InvokeAsync("sendMessage", New Object() {username, password, [to], message}, Me.sendMessageOperationCompleted, userState)
        End Sub
        
        Private Sub OnsendMessageOperationCompleted(ByVal arg As Object)
            ' Reads the event's hidden backing field, so no argument object is built when no
            ' handler is attached.
            If (Not (Me.sendMessageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendMessageCompleted(Me, New sendMessageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels a pending async call that was started with the same userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Only a localhost host on port 1024 or above counts as local. For example, localhost:8080
        ''' gives True, while localhost on the default port 80 gives False, and null or empty input
        ''' returns False before any Uri is parsed.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Typed completion data handed to handlers, keeping the raw result array from the base call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendMessageCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                ' Throws if the call failed or was cancelled, so a failed call never reads the
                ' results array.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler type for the completion event declared on the proxy class in this namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub sendMessageCompletedEventHandler(ByVal sender As Object, ByVal e As sendMessageCompletedEventArgs)
    
End Namespace
