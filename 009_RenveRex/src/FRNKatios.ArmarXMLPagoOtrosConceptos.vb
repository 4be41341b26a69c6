' Builds payment entries for a loan's installments, each returned as the text of one self-closing
' Cuota element taken from the PRESTAMO/AmortizacionAlDia/Cuota nodes of an amortization document.
' armarXMLPago handles installments in states 1, 3, 4 and 5. It can replace an installment's
' sanction with a value from the parameters document, and it adds the installment's amounts to
' running totals held in ByRef arguments that the caller owns. armarXMLPagoC builds a shorter
' entry for state 2 and keeps no totals. setXMLOtrosConceptos renumbers the Cuota marked MGR='1'
' and flags it as applied in the parameters document. Failures return Nothing or are swallowed
' rather than raised.
Imports PrisaDex
Imports ElraZo
Imports System.Math
Imports System.Xml
Imports System.Security.Policy
Imports System.Xml.XPath
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Xml.Serialization

Partial Public Class FRNKatios

    ''' <summary>
    ''' Prepara el XML con las cuotas  xAmortizacion Que se necesitan para ser pagas
    ''' </summary>
    ''' <param name="xAmortizacion"></param>
    ''' <param name="iCuotaPagar"></param>
    ''' <param name="prestamo"></param>
    ''' <param name="dTotalCuota"></param>
    ''' <param name="dTotalCuotasMora"></param>
    ''' <param name="dTotalCapital"></param>
    ''' <param name="dTotalInteres"></param>
    ''' <param name="dTotalAportes"></param>
    ''' <param name="dTotalValorMora"></param>
    ''' <param name="dTotalDiasMora"></param>
    ''' <param name="dTotalValorMoraS"></param>
    ''' <param name="dTotalSeguro"></param>
    ''' <param name="dTotalSanciones"></param>
    ''' <param name="dTotalAval"></param>
    ''' <param name="xParamtro"></param>
    ''' <param name="bPendiente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function armarXMLPago(ByVal xAmortizacion As XmlDocument, ByVal iCuotaPagar As Integer, ByVal prestamo As PRSTSM, ByRef dTotalCuota As Double,
                                 ByRef dTotalCuotasMora As Integer, ByRef dTotalCapital As Double, ByRef dTotalInteres As Double, ByRef dTotalAportes As Double,
                                 ByRef dTotalValorMora As Double, ByRef dTotalDiasMora As Double, ByRef dTotalValorMoraS As Double, ByRef dTotalSeguro As Double,
                                 ByRef dTotalSanciones As Double, ByRef dTotalAval As Double, ByVal xParamtro As XmlDocument, Optional ByVal bPendiente As Boolean = False) As String

        ' Finds installment iCuotaPagar and returns its entry as text. If no installment matches,
        ' xCuota is Nothing, so the first read of an attribute throws and the call returns Nothing
        ' before any total is touched.
        Dim xCuota As XmlNode
        Dim strXMLcuotas As String
        Dim xCuotasTemp As XmlDocument
        Dim exc As System.Exception
        Try

            strXMLcuotas = String.Empty
            xCuotasTemp = New XmlDocument

            If Not xParamtro.SelectSingleNode("/PARAMETROS/Cuotas") Is Nothing Then
                xCuotasTemp.LoadXml(xParamtro.SelectSingleNode("/PARAMETROS/Cuotas").OuterXml)
            Else
                xCuotasTemp = Nothing
            End If

            Dim bValSanciones As Boolean = True
            ' The ASNC text is converted implicitly to Boolean, either from "True"/"False" or from
            ' a number, where 0 is false. Text that does not convert throws, and the call returns
            ' Nothing. If the attribute is absent, overrides stay on.
            If Not xParamtro.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']") Is Nothing Then
                bValSanciones = xParamtro.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText
            End If

            ' iCuotaPagar is joined straight into the XPath. State 2 is left out of this filter;
            ' armarXMLPagoC selects it.
            xCuota = xAmortizacion.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "' and (@Estado='3' or @Estado='1' or  @Estado='4' or @Estado='5' )]")


            If Not xCuotasTemp Is Nothing Then

                ' XmlDocument is a reference type, so the override writes into the caller's own
                ' amortization node. The replaced TotalSanciones stays in that document after the
                ' call and feeds CuotaTotal, the TotalSanciones attribute and dTotalSanciones
                ' below.
                If Not xCuotasTemp.SelectSingleNode("/Cuotas/Cuota[@No='" & iCuotaPagar & "']") Is Nothing And bValSanciones = True Then
                    xCuota.Attributes.GetNamedItem("TotalSanciones").Value = xCuotasTemp.SelectSingleNode("/Cuotas/Cuota[@No='" & iCuotaPagar & "']").Attributes("Sancion").Value
                End If
            End If

            strXMLcuotas = "<Cuota "
            strXMLcuotas = strXMLcuotas & " Fondeador= " & Chr(34) & xCuota.Attributes.GetNamedItem("TVenta").Value & Chr(34)
            ' Escape replaces <, >, &, " and ' so the loan name cannot break out of the attribute.
            ' The name and "Cuota " are joined without a space, so name X and installment 4 give
            ' "XCuota 4".
            strXMLcuotas = strXMLcuotas & " Descripcion= " & Chr(34) & System.Security.SecurityElement.Escape(prestamo.Nombre) & "Cuota " & iCuotaPagar & Chr(34)
            strXMLcuotas = strXMLcuotas & " Estado= " & Chr(34) & xCuota.Attributes.GetNamedItem("Estado").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " NoCuota= " & Chr(34) & iCuotaPagar & Chr(34)
            ' A pending installment n falls due n-1 months after FechaInicial; otherwise it falls
            ' due n months after. Installment 3 therefore gets two or three months. The "/" in the
            ' format is the culture's date separator, so the text can vary by culture.
            If bPendiente = True Then
                strXMLcuotas = strXMLcuotas & " FechaVencimiento= " & Chr(34) & prestamo.FechaInicial.AddMonths(iCuotaPagar - 1).ToString("yyyy/MM/dd") & Chr(34)
            Else
                strXMLcuotas = strXMLcuotas & " FechaVencimiento= " & Chr(34) & prestamo.FechaInicial.AddMonths(iCuotaPagar).ToString("yyyy/MM/dd") & Chr(34)
            End If
            ' Math.Round on a Decimal with 0 digits rounds halves to even, so 2.5 becomes 2 and
            ' 3.5 becomes 4.
            strXMLcuotas = strXMLcuotas & " Capital= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Capital").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " Interes= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Interes").Value), 0) & Chr(34)
            ' The sum is rounded, not the rounded parts. Capital 10.4 and Interes 10.4 print as 10
            ' each, but CuotaCorriente is 21.
            strXMLcuotas = strXMLcuotas & " CuotaCorriente= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Capital").Value + CDec(xCuota.Attributes.GetNamedItem("Interes").Value)), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " Aporte= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Aporte").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " Seguro= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Seguro").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " Aval= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Aval").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " DiasMoraC= " & Chr(34) & xCuota.Attributes.GetNamedItem("DiasMoraC").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " ValorMoraC= " & Chr(34) & xCuota.Attributes.GetNamedItem("ValorMoraC").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " DiasMoraS= " & Chr(34) & xCuota.Attributes.GetNamedItem("DiasMoraS").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " ValorMoraS= " & Chr(34) & xCuota.Attributes.GetNamedItem("ValorMoraS").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " ValorMoraCA= " & Chr(34) & CDec(xCuota.Attributes.GetNamedItem("ValorMoraC").Value) + CDec(xCuota.Attributes.GetNamedItem("ValorMoraS").Value) & Chr(34)
            ' Adds capital, interest, both mora values, Aporte, Seguro and the possibly overridden
            ' TotalSanciones, then rounds once. Aval and TotalOtrosCargos are not included. The
            ' string operands are converted to numbers, so the attributes are added, not
            ' concatenated.
            strXMLcuotas = strXMLcuotas & " CuotaTotal= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Capital").Value) + CDec(xCuota.Attributes.GetNamedItem("Interes").Value) + xCuota.Attributes.GetNamedItem("ValorMoraC").Value + xCuota.Attributes.GetNamedItem("ValorMoraS").Value + xCuota.Attributes.GetNamedItem("Aporte").Value + xCuota.Attributes.GetNamedItem("Seguro").Value + xCuota.Attributes.GetNamedItem("TotalSanciones").Value, 0) & Chr(34)
            ' Every entry starts with VPagado 0 and Pagado "3".
            strXMLcuotas = strXMLcuotas & " VPagado= " & Chr(34) & 0 & Chr(34)
            strXMLcuotas = strXMLcuotas & " Pagado= " & Chr(34) & "3" & Chr(34)
            strXMLcuotas = strXMLcuotas & " Saldo= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Saldo").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " TotalOtrosCargos= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("TotalOtrosCargos").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " TotalSanciones= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("TotalSanciones").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " TTitulo= " & Chr(34) & xCuota.Attributes.GetNamedItem("TTitulo").Value & Chr(34)
            ' FecCuota repeats the installment number, not a date.
            strXMLcuotas = strXMLcuotas & " FecCuota= " & Chr(34) & iCuotaPagar & Chr(34) & " />"
            iCuotaPagar = iCuotaPagar + 1

            ' Totals carry over between calls and are never reset here, so they must start at zero
            ' to total a batch. The entry has been built by this point; every value is read before
            ' any total changes.
            Dim dCapitalR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("Capital").Value), 0))
            Dim dInteresR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("Interes").Value), 0))
            Dim dAvalR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("Aval").Value), 0))
            Dim dMoraCR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("ValorMoraC").Value), 0))
            Dim dMoraSR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("ValorMoraS").Value), 0))
            Dim iDiasMoraC As Integer = CInt(xCuota.Attributes.GetNamedItem("DiasMoraC").Value)
            Dim dAporteR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("Aporte").Value), 0))
            Dim dSeguroR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("Seguro").Value), 0))
            Dim dSancionesR As Double = Convert.ToDouble(Round(CDec(xCuota.Attributes.GetNamedItem("TotalSanciones").Value), 0))
            ' Counts one per entry built, whichever of states 1, 3, 4 or 5 the installment has.
            dTotalCuotasMora += 1
            dTotalCapital += dCapitalR
            dTotalInteres += dInteresR
            dTotalAval += dAvalR
            dTotalValorMora += dMoraCR
            dTotalValorMoraS += dMoraSR
            ' Days are added across calls, so installments 10 and 5 days late give 15.
            dTotalDiasMora += iDiasMoraC
            dTotalAportes += dAporteR
            dTotalSeguro += dSeguroR
            dTotalSanciones += dSancionesR
            ' Reassigned from the running totals rather than added to, so its incoming value is
            ' discarded. It takes capital, interest, aportes, both moras, sanctions and aval, but
            ' not seguro.
            dTotalCuota = dTotalCapital + dTotalInteres + dTotalAportes + dTotalValorMora + dTotalValorMoraS + dTotalSanciones + dTotalAval


            Return strXMLcuotas
        Catch exc
            ' The exception is discarded; Nothing is the only signal that the entry failed.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Acts when the Cuota with MGR='1' in xOtrosConceptos has no Aplicado, or has Aplicado equal
    ''' to 0. It then sets that Cuota's No to iCuota and puts Aplicado="1" on the MGR='1' Cuota of
    ''' xmlParametros. The check reads xOtrosConceptos, but the mark is written only to
    ''' xmlParametros.
    ''' </summary>
    Public Sub setXMLOtrosConceptos(ByRef xOtrosConceptos As XmlDocument, ByVal iCuota As Integer, ByRef xmlParametros As XmlDocument)
        Try
            Dim newAtributo As XmlAttribute

            ' This throws, and the error is ignored, when xOtrosConceptos has no Cuota with
            ' MGR='1'. Only that Cuota's Aplicado is checked. An existing Aplicado that is not
            ' numeric also ends the call.
            If xOtrosConceptos.SelectSingleNode("/Cuotas/Cuota[@MGR='1']").Attributes("Aplicado") Is Nothing Then
                ' If the Cuota has no No attribute, the assignment throws and Aplicado is never
                ' written.
                If Not xOtrosConceptos.SelectSingleNode("/Cuotas/Cuota[@MGR='1']") Is Nothing Then
                    ' This renumbers the Cuota with MGR='1'.
                    xOtrosConceptos.SelectSingleNode("/Cuotas/Cuota[@MGR='1']").Attributes("No").Value = iCuota
                End If
                ' The attribute is created by xmlParametros because it is appended inside that
                ' document. Append replaces any existing Aplicado. The path is relative to the
                ' root element, as in the /PARAMETROS/Cuotas layout read by armarXMLPago. If that
                ' Cuota is missing, the throw comes after No has already changed in
                ' xOtrosConceptos.
                newAtributo = xmlParametros.CreateAttribute("Aplicado")
                newAtributo.Value = "1"
                xmlParametros.DocumentElement.SelectSingleNode("Cuotas/Cuota[@MGR='1']").Attributes.Append(newAtributo)

            ElseIf Not xOtrosConceptos.SelectSingleNode("/Cuotas/Cuota[@MGR='1']").Attributes("Aplicado") Is Nothing AndAlso xOtrosConceptos.SelectSingleNode("/Cuotas/Cuota[@MGR='1']").Attributes("Aplicado").Value = 0 Then
                If Not xOtrosConceptos.SelectSingleNode("/Cuotas/Cuota[@MGR='1']") Is Nothing Then
                    xOtrosConceptos.SelectSingleNode("/Cuotas/Cuota[@MGR='1']").Attributes("No").Value = iCuota
                End If
                ' Marks the parameters entry the same way as the first branch, so both branches
                ' end with Aplicado="1".
                newAtributo = xmlParametros.CreateAttribute("Aplicado")
                newAtributo.Value = "1"
                xmlParametros.DocumentElement.SelectSingleNode("Cuotas/Cuota[@MGR='1']").Attributes.Append(newAtributo)

            End If

        Catch exc As System.Exception

        End Try
    End Sub



    ''' <summary>
    ''' Prepara el XML con las cuotas vigentes que se necesitan para ser pagas
    ''' </summary>
    ''' <param name="xAmortizacion"></param>
    ''' <param name="iCuotaPagada"></param>
    ''' <param name="prestamo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function armarXMLPagoC(ByVal xAmortizacion As XmlDocument, ByVal iCuotaPagada As Integer, ByVal prestamo As PRSTSM) As String

        ' Builds the entry for an installment in state 2 only. It has no Aval, TotalOtrosCargos,
        ' TotalSanciones or TTitulo, no sanction override and no running totals. Any failure
        ' returns Nothing, including when no state-2 installment matches.
        Dim xCuota As XmlNode
        Dim strXMLcuotas As String
        Dim exc As System.Exception
        Try

            strXMLcuotas = String.Empty
            xCuota = xAmortizacion.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagada & "' and (@Estado='2')]")
            strXMLcuotas = "<Cuota "
            strXMLcuotas = strXMLcuotas & " Fondeador= " & Chr(34) & xCuota.Attributes.GetNamedItem("TVenta").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " Descripcion= " & Chr(34) & System.Security.SecurityElement.Escape(prestamo.Nombre) & "Cuota " & iCuotaPagada & Chr(34)
            strXMLcuotas = strXMLcuotas & " Estado= " & Chr(34) & xCuota.Attributes.GetNamedItem("Estado").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " NoCuota= " & Chr(34) & iCuotaPagada & Chr(34)
            ' The due date is always NoCuota months after FechaInicial; there is no pending
            ' variant here.
            strXMLcuotas = strXMLcuotas & " FechaVencimiento= " & Chr(34) & prestamo.FechaInicial.AddMonths(iCuotaPagada).ToString("yyyy/MM/dd") & Chr(34)
            strXMLcuotas = strXMLcuotas & " Capital= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Capital").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " Interes= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Interes").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " CuotaCorriente= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Capital").Value + CDec(xCuota.Attributes.GetNamedItem("Interes").Value)), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " Aporte= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Aporte").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " Seguro= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Seguro").Value), 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " DiasMoraC= " & Chr(34) & xCuota.Attributes.GetNamedItem("DiasMoraC").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " ValorMoraC= " & Chr(34) & xCuota.Attributes.GetNamedItem("ValorMoraC").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " DiasMoraS= " & Chr(34) & xCuota.Attributes.GetNamedItem("DiasMoraS").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " ValorMoraS= " & Chr(34) & xCuota.Attributes.GetNamedItem("ValorMoraS").Value & Chr(34)
            strXMLcuotas = strXMLcuotas & " ValorMoraCA= " & Chr(34) & CDec(xCuota.Attributes.GetNamedItem("ValorMoraC").Value) + CDec(xCuota.Attributes.GetNamedItem("ValorMoraS").Value) & Chr(34)
            ' This total has no sanctions term. It adds capital, interest, both moras, Aporte and
            ' Seguro, then rounds once, with halves to even.
            strXMLcuotas = strXMLcuotas & " CuotaTotal= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Capital").Value) + CDec(xCuota.Attributes.GetNamedItem("Interes").Value) + xCuota.Attributes.GetNamedItem("ValorMoraC").Value + xCuota.Attributes.GetNamedItem("ValorMoraS").Value + xCuota.Attributes.GetNamedItem("Aporte").Value + xCuota.Attributes.GetNamedItem("Seguro").Value, 0) & Chr(34)
            strXMLcuotas = strXMLcuotas & " VPagado= " & Chr(34) & 0 & Chr(34)
            strXMLcuotas = strXMLcuotas & " Pagado= " & Chr(34) & "3" & Chr(34)
            strXMLcuotas = strXMLcuotas & " Saldo= " & Chr(34) & Round(CDec(xCuota.Attributes.GetNamedItem("Saldo").Value), 0) & Chr(34)
            ' As in armarXMLPago, FecCuota carries the installment number.
            strXMLcuotas = strXMLcuotas & " FecCuota= " & Chr(34) & iCuotaPagada & Chr(34) & " />"

            Return strXMLcuotas
        Catch exc
            ' The exception is dropped, so a missing or malformed installment shows only as
            ' Nothing.
            Return Nothing
        End Try

    End Function

End Class
