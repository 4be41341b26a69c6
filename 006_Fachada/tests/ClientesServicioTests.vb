Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.Xml.Linq
Imports Fachada.SRVLorrinix7
Imports Xunit

' The service side of the wire: contracts under the names and namespace that the generated
' client sends (tempuri.org, ISRVLorrinix), holding only the operations tested.
<ServiceContract(Name:="ISRVLorrinix", [Namespace]:="http://tempuri.org/")>
Public Interface ILorrinixServidor
    <OperationContract>
    Function trx_Lista(isIdLorrinix As String) As XElement
    <OperationContract>
    Function EvaluarRTA(ByRef gxDocumento As String, ByRef Codigo As String, ByRef Mensaje As String) As Boolean
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class ServidorPrueba
    Implements ILorrinixServidor

    Public Function trx_Lista(isIdLorrinix As String) As XElement Implements ILorrinixServidor.trx_Lista
        Return New XElement("Transacciones", New XAttribute("IdLorrinix", isIdLorrinix))
    End Function

    Public Function EvaluarRTA(ByRef gxDocumento As String, ByRef Codigo As String, ByRef Mensaje As String) As Boolean Implements ILorrinixServidor.EvaluarRTA
        Codigo = "00"
        Mensaje = "Evaluado " & gxDocumento
        Return True
    End Function
End Class

Public Class ClientesServicioTests
    Implements IDisposable

    Private ReadOnly host As ServiceHost
    Private ReadOnly base As String

    Public Sub New()
        Dim oEscucha As New TcpListener(IPAddress.Loopback, 0)
        oEscucha.Start()
        base = "http://localhost:" & CType(oEscucha.LocalEndpoint, IPEndPoint).Port & "/"
        oEscucha.Stop()
        host = New ServiceHost(New ServidorPrueba())
        host.AddServiceEndpoint(GetType(ILorrinixServidor), New BasicHttpBinding(), base & "SRVLorrinix")
        host.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Close()
    End Sub

    <Fact>
    Public Sub LorrinixCallReachesServiceAndReturnsItsXml()
        Dim cliente As New SRVLorrinixClient(New BasicHttpBinding(), New EndpointAddress(base & "SRVLorrinix"))
        Dim xTransacciones = cliente.trx_Lista("7")
        Assert.Equal("7", xTransacciones.Attribute("IdLorrinix").Value)
        cliente.Close()
    End Sub

    <Fact>
    Public Sub MessageContractOverloadCopiesReplyIntoByRefArguments()
        Dim cliente As New SRVLorrinixClient(New BasicHttpBinding(), New EndpointAddress(base & "SRVLorrinix"))
        Dim doc = "F-1", codigo = "99", mensaje As String = Nothing
        Assert.True(cliente.EvaluarRTA(doc, codigo, mensaje))
        Assert.Equal("00", codigo)
        Assert.Equal("Evaluado F-1", mensaje)
        cliente.Close()
    End Sub
End Class
