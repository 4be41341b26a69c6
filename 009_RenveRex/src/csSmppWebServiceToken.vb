' Client proxy for a remote SOAP service with two operations. sendMessage takes five strings and
' generateToken takes two, and both return one string. Each operation has a blocking call, a
' Begin/End pair and an event-based Async form, all sent to the Url given at construction. The
' Async forms pass a cached callback to InvokeAsync, which raises the matching Completed event.
' The event-args classes below carry the result and rethrow any failure when Result is read.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="csSmppWebServiceSoapBinding", [Namespace]:="http://www.contactomasivo.co/csSmppWebService")>  _
Partial Public Class csSmppWebServiceToken
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Created on the first sendMessageAsync call and reused afterwards. It is Nothing until then.
    ''' </summary>
    Private sendMessageOperationCompleted As System.Threading.SendOrPostCallback
    
    Private generateTokenOperationCompleted As System.Threading.SendOrPostCallback
    
    '''<remarks/>
    Public Sub New(ByVal isUrl As String)
        ' The Url is set after the base constructor. Every operation posts to this address, and
        ' there is no other default.
        MyBase.New
        Me.Url = isUrl
    End Sub
    
    '''<remarks/>
    Public Event sendMessageCompleted As sendMessageCompletedEventHandler
    
    '''<remarks/>
    Public Event generateTokenCompleted As generateTokenCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://contactosolutions.com/", ResponseNamespace:="http://contactosolutions.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function sendMessage(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg0 As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg1 As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg2 As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg3 As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg4 As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
        ' Invoke serialises arg0 to arg4 as unqualified child elements of a wrapped request in the
        ' contactosolutions namespace, then blocks until the reply arrives. A SOAP fault comes
        ' back as a SoapException. results(0) is the "return" element.
        Dim results() As Object = Me.Invoke("sendMessage", New Object() {arg0, arg1, arg2, arg3, arg4})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginsendMessage(ByVal arg0 As String, ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String, ByVal arg4 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Starts the same request without blocking. Pass the returned IAsyncResult to
        ' EndsendMessage to get the string.
        Return Me.BeginInvoke("sendMessage", New Object() {arg0, arg1, arg2, arg3, arg4}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndsendMessage(ByVal asyncResult As System.IAsyncResult) As String
        ' EndInvoke waits if the call has not finished yet, and rethrows any error the call
        ' produced.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub sendMessageAsync(ByVal arg0 As String, ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String, ByVal arg4 As String)
        ' A shorthand that passes Nothing as the user state.
        Me.sendMessageAsync(arg0, arg1, arg2, arg3, arg4, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub sendMessageAsync(ByVal arg0 As String, ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String, ByVal arg4 As String, ByVal userState As Object)
        ' The callback delegate is created lazily, once for each proxy instance.
        If (Me.sendMessageOperationCompleted Is Nothing) Then
            Me.sendMessageOperationCompleted = AddressOf Me.OnsendMessageOperationCompleted
        End If
        ' Returns at once. When the call finishes, OnsendMessageOperationCompleted receives its
        ' InvokeCompletedEventArgs.
        Me.InvokeAsync("sendMessage", New Object() {arg0, arg1, arg2, arg3, arg4}, Me.sendMessageOperationCompleted, userState)
    End Sub
    
    Private Sub OnsendMessageOperationCompleted(ByVal arg As Object)
        ' sendMessageCompletedEvent is the hidden backing field VB creates for the event. It is
        ' Nothing when no handler is attached, and then no event args are built.
        If (Not (Me.sendMessageCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState are passed on unchanged, so handlers must
            ' read Result to find out whether the call failed.
            RaiseEvent sendMessageCompleted(Me, New sendMessageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://contactosolutions.com/", ResponseNamespace:="http://contactosolutions.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function generateToken(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg0 As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal arg1 As String) As <System.Xml.Serialization.XmlElementAttribute("return", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> String
        ' Works the same way as sendMessage but with two arguments. results(0) holds the returned
        ' string.
        Dim results() As Object = Me.Invoke("generateToken", New Object() {arg0, arg1})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BegingenerateToken(ByVal arg0 As String, ByVal arg1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Pair this with EndgenerateToken, passing the returned IAsyncResult.
        Return Me.BeginInvoke("generateToken", New Object() {arg0, arg1}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndgenerateToken(ByVal asyncResult As System.IAsyncResult) As String
        ' Blocks until the generateToken call ends, and rethrows its error if there is one.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub generateTokenAsync(ByVal arg0 As String, ByVal arg1 As String)
        ' Passes Nothing as the user state to the full overload.
        Me.generateTokenAsync(arg0, arg1, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub generateTokenAsync(ByVal arg0 As String, ByVal arg1 As String, ByVal userState As Object)
        ' Each operation caches its own delegate, so the two completion paths never mix.
        If (Me.generateTokenOperationCompleted Is Nothing) Then
            Me.generateTokenOperationCompleted = AddressOf Me.OngenerateTokenOperationCompleted
        End If
        ' The completion is routed to OngenerateTokenOperationCompleted.
        Me.InvokeAsync("generateToken", New Object() {arg0, arg1}, Me.generateTokenOperationCompleted, userState)
    End Sub
    
    Private Sub OngenerateTokenOperationCompleted(ByVal arg As Object)
        ' This skips building event args when no generateTokenCompleted handler is attached.
        If (Not (Me.generateTokenCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The handler gets the raw outcome. Reading Result applies the failure check.
            RaiseEvent generateTokenCompleted(Me, New generateTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Cancels the pending Async call that was started with the same userState. Shadows only
        ' forwards to the base method.
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class sendMessageCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the response array from the call. Index 0 is the returned string.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend access means only code in this assembly, such as the proxy's completion handler,
    ''' creates these args.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' RaiseExceptionIfNecessary throws if the call was cancelled or failed, wrapping the
            ' failure. A string is therefore returned only after a successful call.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class generateTokenCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the generateToken response array. The string is at index 0.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Built only by OngenerateTokenOperationCompleted, which passes the invoke outcome through
    ''' unchanged.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' The same check as in sendMessageCompletedEventArgs: a cancelled or failed call
            ' throws here instead of returning.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
