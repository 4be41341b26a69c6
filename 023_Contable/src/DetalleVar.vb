Imports System.Collections.Generic

Namespace Negocio

    ''' <summary>
    ''' One installment of a loan's variable amortization: its number, due date and concepts
    ''' (Capital, Interes, FECHA, ...) with their values. It is the shape of the RESPUESTA/DetalleVar
    ''' XML that GetAmortizacionVarByNoCuota returns.
    ''' </summary>
    <Serializable()>
    Public Class DetalleVar
        Public Property NoCuota As Integer
        Public Property FechaVencimiento As String
        Public Property conceptos As New List(Of ConceptoDetalle)
    End Class

End Namespace
