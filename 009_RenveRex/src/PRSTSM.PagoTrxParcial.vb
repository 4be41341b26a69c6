' Builds an XML text fragment with one self-closing TRX element for each partial payment
' transaction recorded against one installment of the loan. The rows come from
' prestamo_getTRXCuotaTrx. Each row is rendered with its paid components, due and payment dates,
' late-payment days and amounts, balances and the sale owner looked up in xCuotasVenta.
' Late-payment days chain from row to row through dFechaini and dFechaFinAux, so the order of the
' rows affects the figures. The result has no root element, and it is empty when no row comes back
' or every row fails.
Imports System.Data.SqlClient
Imports System.Math
Imports WE7EncCLV
Imports PrisaDex
Imports ElraZo
Imports System.Xml

Partial Public Class PRSTSM

    Public Function getPagoTrxParcial(iNoCuota As String, xCuotasVenta As XmlDocument, bAplicaMora As Boolean, bAplicaMoraSeguro As Boolean, oCmdEjecutar As SqlCommand) As String
        Dim SCapital As Decimal = 0
        Dim SInteres As Decimal = 0
        Dim SAporte As Decimal = 0
        Dim SSeguro As Decimal = 0
        Dim SAval As Decimal = 0
        Dim dFechaini As Date
        Dim dFechaFinAux As Date
        ' Stays True until the first late row, which measures from the due date; each later late
        ' row measures from the previous payment date.
        Dim bfinmora As Boolean = True
        Dim iValorMora As Double
        Dim iValorMoraSeguro As Decimal
        Dim xTRXCuota As XmlDocument
        Dim xNodo As XmlNode
        Dim SValRowCuota As XmlNode
        Dim iValorPagoTrx As Decimal
        Dim oFRNLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim sTRXCuotas As String
        Dim dFechaPagoCuota As Date

        ' Each child of the returned document's root element is one payment transaction for this
        ' installment.
        xTRXCuota = oFRNLorrinix.prestamo_getTRXCuotaTrx(iNoCuota, IdPrestamo, oCmdEjecutar, False, False)
        sTRXCuotas = ""
        For Each xnodo In (xTRXCuota.DocumentElement.ChildNodes)
            ' Saves the length before this row is appended, so the Catch can cut away exactly the
            ' partial element.
            Dim iLargoTRX As Integer = sTRXCuotas.Length

            Try

                'Sumo solo el valor de la trx parcial a la cuota en el iterador del XmlDocument
                SCapital = SCapital + Round(CDec(xnodo.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales)
                SInteres = SInteres + Round(CDec(xnodo.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales)
                SAporte = SAporte + Round(CDec(xnodo.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales)
                SSeguro = SSeguro + Round(CDec(xnodo.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales)
                SAval = SAval + Round(CDec(xnodo.Attributes.GetNamedItem("AVPAGADO").Value), loParametros.Decimales)

                'Para los pagos parciales el valor de la cuota sera la sumatoria de sus componentes
                iValorPagoTrx = Round(CDec(xnodo.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales) +
                    Round(CDec(xnodo.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales) +
                    Round(CDec(xnodo.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales) +
                    Round(CDec(xnodo.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales) +
                    Round(CDec(xnodo.Attributes.GetNamedItem("AVPAGADO").Value), loParametros.Decimales)
                dFechaPagoCuota = CDate(xnodo.Attributes.GetNamedItem("FECHAPAGO").Value)

                sTRXCuotas = sTRXCuotas & "<TRX "
                sTRXCuotas = sTRXCuotas & " IDDiario=""" & xnodo.Attributes.GetNamedItem("IDDiario").Value & """"
                If Not xnodo.Attributes.GetNamedItem("REFERENCIA") Is Nothing Then sTRXCuotas = sTRXCuotas & " REFERENCIA=""" & System.Security.SecurityElement.Escape(xnodo.Attributes.GetNamedItem("REFERENCIA").Value) & """"
                sTRXCuotas = sTRXCuotas & " Estado=""" & "2" & """"
                sTRXCuotas = sTRXCuotas & " NoCuota=""" & iNoCuota & """"
                ' iNoCuota is a string converted implicitly to a month count, so the due date is
                ' FechaInicial moved forward by that many months; a non-numeric value throws and
                ' drops the row.
                sTRXCuotas = sTRXCuotas & " FechaVencimiento=""" & FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"
                sTRXCuotas = sTRXCuotas & " Capital=""" & Round(CDec(xnodo.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " Interes=""" & Round(CDec(xnodo.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales) & """"
                ' Capital and interest are added before rounding here, so this value can differ in
                ' the last decimal from the rounded Capital plus the rounded Interest.
                sTRXCuotas = sTRXCuotas & " CuotaCorriente=""" & Round(CDec(xnodo.Attributes.GetNamedItem("KPAGADO").Value) + CDec(xnodo.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " Aporte=""" & Round(CDec(xnodo.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " Seguro=""" & Round(CDec(xnodo.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " Aval=""" & Round(CDec(xnodo.Attributes.GetNamedItem("AVPAGADO").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " Saldo=""" & 0 & """"
                sTRXCuotas = sTRXCuotas & " FechaPago=""" & dFechaPagoCuota.ToString("yyyy/MM/dd") & """"

                ' A row counts as late only when the payment date is strictly after the due date;
                ' a payment on the due date takes the zero branch.
                If Date.Compare(FechaInicial.AddMonths(iNoCuota), dFechaPagoCuota) < 0 Then

                    If bfinmora Then
                        dFechaini = FechaInicial.AddMonths(iNoCuota)
                        dFechaFinAux = dFechaPagoCuota
                        bfinmora = False
                    Else
                        ' A later late row starts where the previous late row ended, so no day is
                        ' counted twice; payments 10 and 25 days after the due date give 10 and 15
                        ' days.
                        dFechaini = dFechaFinAux
                    End If

                    dFechaFinAux = dFechaPagoCuota

                    ' When mora does not apply, a late row gets no DiasMoraC or ValorMoraC
                    ' attribute at all, while an on-time row always carries explicit zeros.
                    If bAplicaMora Then
                        ' Days are reported only when the row carries interest on arrears; a zero
                        ' IMTOTAL reports zero days even for a late payment.
                        If Round(CDec(xnodo.Attributes.GetNamedItem("IMTOTAL").Value), loParametros.Decimales) > 0 Then
                            iValorMora = Convert.ToDouble(Round(CDec(xnodo.Attributes.GetNamedItem("IMTOTAL").Value), loParametros.Decimales))
                            sTRXCuotas = sTRXCuotas & " DiasMoraC= """ & DateDiff(DateInterval.Day, dFechaini, dFechaPagoCuota) & """"
                            sTRXCuotas = sTRXCuotas & " ValorMoraC= """ & iValorMora & """"
                        Else
                            sTRXCuotas = sTRXCuotas & " DiasMoraC= """ & "0" & """"
                            sTRXCuotas = sTRXCuotas & " ValorMoraC= """ & "0" & """"
                        End If
                    End If

                    ' Follows the same rule for insurance arrears, using ISTOTAL and the same day
                    ' interval.
                    If bAplicaMoraSeguro Then
                        If Round(CDec(xnodo.Attributes.GetNamedItem("ISTOTAL").Value), loParametros.Decimales) > 0 Then
                            iValorMoraSeguro = Round(CDec(xnodo.Attributes.GetNamedItem("ISTOTAL").Value), loParametros.Decimales)
                            sTRXCuotas = sTRXCuotas & " DiasMoraS= """ & DateDiff(DateInterval.Day, dFechaini, dFechaPagoCuota) & """"
                            sTRXCuotas = sTRXCuotas & " ValorMoraS= """ & iValorMoraSeguro & """"
                        Else
                            sTRXCuotas = sTRXCuotas & " DiasMoraS= """ & "0" & """"
                            sTRXCuotas = sTRXCuotas & " ValorMoraS= """ & "0" & """"
                        End If
                    End If

                Else
                    sTRXCuotas = sTRXCuotas & " DiasMoraC= """ & "0" & """"
                    sTRXCuotas = sTRXCuotas & " ValorMoraC= """ & "0" & """"

                    sTRXCuotas = sTRXCuotas & " DiasMoraS= """ & "0" & """"
                    sTRXCuotas = sTRXCuotas & " ValorMoraS= """ & "0" & """"

                End If

                ' These attributes are read on every row, so a row missing any of them gets
                ' Nothing from GetNamedItem, throws, and is dropped by the Catch.
                sTRXCuotas = sTRXCuotas & " ValorSaldoF= """ & Round(CDec(xnodo.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " ValorSaldoK= """ & Round(CDec(xnodo.Attributes.GetNamedItem("SCAK").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " ValorSaldoS= """ & Round(CDec(xnodo.Attributes.GetNamedItem("SCAS").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " ValorInteresC= """ & Round(CDec(xnodo.Attributes.GetNamedItem("IMTOTAL").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " ValorInteresS= """ & Round(CDec(xnodo.Attributes.GetNamedItem("ISTOTAL").Value), loParametros.Decimales) & """"
                sTRXCuotas = sTRXCuotas & " CuotaTotal=""" & iValorPagoTrx & """"

                ' Looks for a VD node with this installment number under any FD node. The owner
                ' name comes from the parent FD, and an installment listed in no sale is labelled
                ' Propio.
                SValRowCuota = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & iNoCuota & "']")
                If Not SValRowCuota Is Nothing Then
                    sTRXCuotas = sTRXCuotas + " TVenta= """ & System.Security.SecurityElement.Escape(SValRowCuota.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                Else
                    sTRXCuotas = sTRXCuotas & " TVenta= ""Propio"""
                End If

                sTRXCuotas = sTRXCuotas & "/> "
            Catch ex As Exception
                ' A failure on a row, such as a missing attribute or an unparsable amount or date,
                ' discards only that row's partial text, and the loop goes on with the next row.
                sTRXCuotas = sTRXCuotas.Substring(0, iLargoTRX)
            End Try

        Next

        ' The elements are joined without an enclosing element, so text holding more than one TRX
        ' needs a wrapping root before it can be loaded as an XmlDocument.
        Return sTRXCuotas
    End Function

End Class
