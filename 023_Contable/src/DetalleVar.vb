Imports System.Collections.Generic
Imports System.Runtime.Serialization

Namespace Negocio

    ''' <summary>
    ''' One installment of a loan's variable amortization: its number, due date and concepts
    ''' (Capital, Interes, FECHA, ...) with their values. It is the shape of the RESPUESTA/DetalleVar
    ''' XML that GetAmortizacionVarByNoCuota returns.
    ''' </summary>
    <Serializable(), DataContract()>
    Public Class DetalleVar
        <DataMember()> Public Property NoCuota As Integer
        <DataMember()> Public Property FechaVencimiento As String
        <DataMember()> Public Property conceptos As New List(Of ConceptoDetalle)
    End Class

End Namespace
