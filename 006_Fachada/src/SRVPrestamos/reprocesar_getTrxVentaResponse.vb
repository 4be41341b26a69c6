' Defines the wrapped reply of reprocesar_getTrxVenta. It holds the operation's returned
' ProyVentasDetalle plus a second ProyVentasDetalle sent under the same element name the request
' used.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace SRVPrestamos

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ServiceModel.MessageContractAttribute(WrapperName:="reprocesar_getTrxVentaResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
    Public Class reprocesar_getTrxVentaResponse

        ''' <summary>
        ''' The result takes Order 0, ahead of oProyVentasDetalle. Each is deserialized into its own
        ''' object, so the two never share an instance even when their contents match.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)> _
        Public reprocesar_getTrxVentaResult As Fachada.SRVPrestamos.ProyVentasDetalle

        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)> _
        Public oProyVentasDetalle As Fachada.SRVPrestamos.ProyVentasDetalle

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Stores both references as given; either may be Nothing, and nothing here compares them.
        ''' </summary>
        Public Sub New(ByVal reprocesar_getTrxVentaResult As Fachada.SRVPrestamos.ProyVentasDetalle, ByVal oProyVentasDetalle As Fachada.SRVPrestamos.ProyVentasDetalle)
            MyBase.New()
            Me.reprocesar_getTrxVentaResult = reprocesar_getTrxVentaResult
            Me.oProyVentasDetalle = oProyVentasDetalle
        End Sub
    End Class
End Namespace
