Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Xml
Imports Contable.Negocio

' What Prestamos and CausacionMX use of a loan's variable amortization: its installments
' (DetalleVar), its payment type, the installment calculation and its recording in AMORTIZACIONVAR.
Partial Public Class PRSTSM

    <DataMember()> Public Property DetalleVar As List(Of DetalleVar)

    Public Property TipoPago As AmortizacionVar

    ''' <summary>A copy of the loan on which a change of conditions is worked out.</summary>
    Public Function Clonar() As PRSTSM
        Return DirectCast(Me.MemberwiseClone(), PRSTSM)
    End Function

    ''' <summary>
    ''' Works out the loan's fixed installment (CapitalInicial, Interes, Plazo from FechaInicial; with
    ''' no interest, the capital over the term) and leaves its schedule in DetalleVar: per installment,
    ''' its number, due date and the concepts Capital, Interes and FECHA.
    ''' </summary>
    Public Sub calcularAmortizacionVariable()
        If Me.Interes > 0 Then
            Me.ValorCuotaCorriente = CalculoCuotaFija()
        Else
            Me.ValorCuotaCorriente = Math.Round(Me.CapitalInicial / Me.Plazo, Me.oloParametros.Decimales)
        End If
        Dim xPlan As XmlDocument = getAmortizacionInicial()
        Me.DetalleVar = New List(Of DetalleVar)
        For Each xCuota As XmlNode In xPlan.SelectNodes("/AmortizacionInicial/Cuota")
            Dim oCuota As New DetalleVar
            oCuota.NoCuota = CInt(xCuota.Attributes("NoCuota").Value)
            oCuota.FechaVencimiento = xCuota.Attributes("FechaVencimiento").Value
            oCuota.conceptos.Add(New ConceptoDetalle With {.concepto = "Capital", .valor = xCuota.Attributes("Capital").Value})
            oCuota.conceptos.Add(New ConceptoDetalle With {.concepto = "Interes", .valor = xCuota.Attributes("Interes").Value})
            oCuota.conceptos.Add(New ConceptoDetalle With {.concepto = "FECHA", .valor = "0"})
            Me.DetalleVar.Add(oCuota)
            If oCuota.NoCuota = 1 Then Me.ValorCuotaTotal = CDec(xCuota.Attributes("CuotaTotal").Value)
        Next
    End Sub

    ''' <summary>
    ''' Records every concept of every DetalleVar installment in AMORTIZACIONVAR, inside the
    ''' oCmdEjecutar transaction. It stops at the first error, which is left in lError.
    ''' </summary>
    Public Sub addAmortizacionVarFromDetalleVar(ByRef lError As Long, ByVal oCmdEjecutar As SqlCommand, ByVal oFrn As FRNKatios)
        If Me.DetalleVar Is Nothing Then Return
        For Each oCuota As DetalleVar In Me.DetalleVar
            For Each oConcepto As ConceptoDetalle In oCuota.conceptos
                oFrn.addAmortizacionVar(Me, oCmdEjecutar, lError, Me.IdPrestamo, oCuota.NoCuota, oCuota.FechaVencimiento, oConcepto.concepto, CDbl(oConcepto.valor))
                If lError <> 0 Then Return
            Next
        Next
    End Sub

End Class
