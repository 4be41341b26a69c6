Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' SOAP client over HTTP for one operation, sendMessageOnline, sent as document/literal wrapped.
''' Every call goes to the Url supplied to the constructor.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="CsSmppWebServiceSoapBinding", [Namespace]:="http://service.sms.contactosolutions.com/")>  _
Public Class CsSmppWebService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Created lazily on the first event-based async call and reused for later ones.
    ''' </summary>
    Private sendMessageOnlineOperationCompleted As System.Threading.SendOrPostCallback
    
    Public Sub New(ByVal isUrl As String)
        MyBase.New
        ' Setting Url here means the endpoint comes only from the caller, with no built-in
        ' default.
        Me.Url = isUrl
    End Sub
    
    Public Event sendMessageOnlineCompleted As sendMessageOnlineCompletedEventHandler
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://service.sms.contactosolutions.com/", ResponseNamespace:="http://service.sms.contactosolutions.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function sendMessageOnline(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal usuario As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal token As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal telefono As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal tipo As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal mensaje As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
        ' Invoke serialises the five arguments in this order as unqualified child elements of the
        ' request. The single "return" element comes back as results(0).
        Dim results() As Object = Me.Invoke("sendMessageOnline", New Object() {usuario, token, telefono, tipo, mensaje})
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' Begin/End pair: the IAsyncResult from this call must be passed to EndsendMessageOnline to
    ''' get the reply string.
    ''' </summary>
    Public Function BeginsendMessageOnline(ByVal usuario As String, ByVal token As String, ByVal telefono As String, ByVal tipo As String, ByVal mensaje As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("sendMessageOnline", New Object() {usuario, token, telefono, tipo, mensaje}, callback, asyncState)
    End Function
    
    Public Function EndsendMessageOnline(ByVal asyncResult As System.IAsyncResult) As String
        ' Any SOAP fault or transport error from the call surfaces here as an exception.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' Same as the next overload with no user state, so concurrent calls cannot be told apart in
    ''' the completed event.
    ''' </summary>
    Public Overloads Sub sendMessageOnlineAsync(ByVal usuario As String, ByVal token As String, ByVal telefono As String, ByVal tipo As String, ByVal mensaje As String)
        Me.sendMessageOnlineAsync(usuario, token, telefono, tipo, mensaje, Nothing)
    End Sub
    
    Public Overloads Sub sendMessageOnlineAsync(ByVal usuario As String, ByVal token As String, ByVal telefono As String, ByVal tipo As String, ByVal mensaje As String, ByVal userState As Object)
        If (Me.sendMessageOnlineOperationCompleted Is Nothing) Then
            Me.sendMessageOnlineOperationCompleted = AddressOf Me.OnsendMessageOnlineOperationCompleted
        End If
        ' Completion is posted back through OnsendMessageOnlineOperationCompleted, which raises
        ' sendMessageOnlineCompleted.
        Me.InvokeAsync("sendMessageOnline", New Object() {usuario, token, telefono, tipo, mensaje}, Me.sendMessageOnlineOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises the event only when a handler is attached. Results, error, cancellation and user
    ''' state are copied into the event args.
    ''' </summary>
    Private Sub OnsendMessageOnlineOperationCompleted(ByVal arg As Object)
        If (Not (Me.sendMessageOnlineCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent sendMessageOnlineCompleted(Me, New sendMessageOnlineCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' userState selects which pending async call to cancel.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class sendMessageOnlineCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so only the client class creates these args.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' Throws if the call failed or was cancelled, instead of returning a missing result.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
