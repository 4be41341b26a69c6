' Defines the wrapped request message for the reprocesar_getTrxVenta operation. It carries a text
' value, a ProyVentasDetalle record, a second text value and a date as four ordered body elements.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace SRVPrestamos
    
    ''' <summary>
    ''' IsWrapped places the four members inside one element named by WrapperName, so that name and
    ''' namespace must match what the service expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="reprocesar_getTrxVenta", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class reprocesar_getTrxVentaRequest
        
        ''' <summary>
        ''' The Order values fix the element sequence from 0 to 3, independent of the order in which
        ''' the fields are declared.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public isIdkatios As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public oProyVentasDetalle As Fachada.SRVPrestamos.ProyVentasDetalle
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public cuotas As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public idfechaCompra As Date
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies each argument in as given. The parameterless constructor leaves idfechaCompra at
        ''' Date.MinValue and the other members Nothing.
        ''' </summary>
        Public Sub New(ByVal isIdkatios As String, ByVal oProyVentasDetalle As Fachada.SRVPrestamos.ProyVentasDetalle, ByVal cuotas As String, ByVal idfechaCompra As Date)
            MyBase.New
            Me.isIdkatios = isIdkatios
            Me.oProyVentasDetalle = oProyVentasDetalle
            Me.cuotas = cuotas
            Me.idfechaCompra = idfechaCompra
        End Sub
    End Class
End Namespace
