' Builds, as an XML string, one loan instalment's payment record: a Cuota element holding the
' totals of the counted payments, followed by one TRX child per payment. It first takes the
' instalment's starting component balances from prestamo_getTRXCuotaResumenTrx. It then takes the
' scheduled instalment amount from the initial amortisation or from calcularCuotaE, and walks the
' payments that an FRNLorrinix instance returns. Each pass updates running totals, remaining
' balances, late-payment day counts and a running credit, and hands its date, reference and SFAVOR
' to the next pass through the ByRef arguments. The Cuota header is assembled only after the loop,
' because its attributes depend on every payment.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo
Imports System.Web
Imports WnvHtmlToPdf
Imports WnvPdfMerge
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports OfficeOpenXml.Drawing
Imports IDAutomation.Net

Partial Public Class PRSTSM

    ''' <summary>
    ''' Returns a Cuota element whose attributes total the counted payments, with one TRX child
    ''' per payment. On return dSaldoAfavor holds the running credit, and sUltimoPago,
    ''' sUReferencia and dUSaldoAFavor hold the date, reference and SFAVOR of the last counted
    ''' payment. Each payment is matched against the one counted before it, the first against the
    ''' values passed in, as prestamo_getTRXCuotaResumenTrx does.
    ''' </summary>
    Public Function prestamo_getTRXCuotaTrx(ByVal iNoCuota As Integer, ByVal sPrestamo As String, ByVal oCmdEjecutar As SqlCommand, ByVal xCuotasVenta As XmlDocument, ByVal bAplicaMora As Boolean, ByVal bAplicaMoraSeguro As Boolean, ByVal xAmortizacionInicial As XmlDocument, ByRef dSaldoAfavor As Decimal, ByRef sUltimoPago As String, ByRef dUSaldoAFavor As Decimal, ByRef sUReferencia As String) As String
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim sCuota As String
        Dim dFechaUltimoPago As Date
        Dim dIPagado As Double
        Dim dCPagado As Double
        Dim dSPagado As Double
        Dim dAPagado As Double
        Dim dAVPagado As Double
        Dim dSaldoAFavor1 As Double
        Dim dFechaInicio As Date
        Dim dFechaFin As Date
        Dim bPrimeraCuota As Boolean
        Dim dValorMoraC As Double
        Dim dValorMoraS As Double
        Dim dValorCapital As Decimal
        Dim dValorInteres As Decimal
        Dim dValorAporte As Decimal
        Dim dValorSeguro As Decimal
        Dim dValorAval As Decimal
        Dim xNodoDetalle As XmlNode
        Dim xCuotasTrx As New XmlDocument
        'FACTORAJE
        Dim dCuotaTotal As Double
        Dim dSaldoAmortizacion As Decimal
        Dim dPagoSaldo As Double
        Dim xResumen As XmlDocument
        Dim sCuotatrc As String = String.Empty
        dCPagado = 0
        dIPagado = 0
        dAPagado = 0
        dSPagado = 0
        dAVPagado = 0
        ' dSaldoAFavor1 copies the caller's credit before the summary call below, which also
        ' receives dSaldoAfavor ByRef. Whatever that call writes into dSaldoAfavor is lost,
        ' because the parameter is overwritten with this copy's final value at the end.
        dSaldoAFavor1 = dSaldoAfavor
        dValorMoraC = 0
        dValorMoraS = 0
        dPagoSaldo = 0
        xResumen = New XmlDocument
        ' The four ByRef arguments are passed to the summary call as well. Any values it stores in
        ' sUltimoPago, sUReferencia and dUSaldoAFavor are therefore what the first payment is
        ' compared against.
        xResumen = prestamo_getTRXCuotaResumenTrx(iNoCuota, sPrestamo, oCmdEjecutar, xCuotasVenta, bAplicaMora, bAplicaMoraSeguro, xAmortizacionInicial, dSaldoAfavor, sUltimoPago, dUSaldoAFavor, sUReferencia)
        ' The summary's Capital, Interes, Aporte, Seguro and Aval are starting balances that the
        ' loop counts down. A missing Resumen/Cuota node or attribute throws here, outside the
        ' per-payment Try, and ends the call.
        dValorCapital = CDec(xResumen.SelectSingleNode("Resumen/Cuota").Attributes("Capital").Value)
        dValorInteres = CDec(xResumen.SelectSingleNode("Resumen/Cuota").Attributes("Interes").Value)
        dValorAporte = CDec(xResumen.SelectSingleNode("Resumen/Cuota").Attributes("Aporte").Value)
        dValorSeguro = CDec(xResumen.SelectSingleNode("Resumen/Cuota").Attributes("Seguro").Value)
        dValorAval = CDec(xResumen.SelectSingleNode("Resumen/Cuota").Attributes("Aval").Value)
        dCuotaTotal = 0
        ' dCuotaTotal is the scheduled instalment amount that ValorSaldoP counts down from. Before
        ' the last instalment it is read from the xAmortizacionInicial Cuota whose NoCuota
        ' matches; otherwise calcularCuotaE computes it.
        If iNoCuota < Plazo Then
            dCuotaTotal = Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem("CuotaTotal").Value), loParametros.Decimales)
        Else
            dCuotaTotal = calcularCuotaE("Seguro", False, -1, -1.0)
        End If
        ' No late payment has been seen yet, so the first late one measures its days from the due
        ' date.
        bPrimeraCuota = True
        ' Each child node of the returned document is one payment. Its KPAGADO, IPAGADO, APAGADO,
        ' SPAGADO and AVPAGADO are the paid parts, and SCAPITAL, SFAVOR, IMTOTAL, ISTOTAL and
        ' TOTAL are read further down.
        xCuotasTrx = oLorrinix.prestamo_getTRXCuotaTrx(iNoCuota, sPrestamo, oCmdEjecutar, False, False)
        For Each xCuotaTrx As XmlNode In xCuotasTrx.DocumentElement.ChildNodes
            Dim iLargoTrx As Integer = sCuotatrc.Length
            Try
                Dim bEsSaldoAFavor As Boolean = False

                ' Both checks compare this payment with the previous counted one. In VB an empty
                ' or Nothing string fails this test, so a first payment with no prior date skips
                ' them. A value that CDate cannot parse throws, and the Catch drops the payment.
                If sUltimoPago <> "" Then
                    ' A payment on the previous payment's date whose reference contains
                    ' SALDOAFAVORA is left out completely: no totals, no TRX, and the previous
                    ' date, reference and SFAVOR stay as they were.
                    If CDate(sUltimoPago) = CDate(xCuotaTrx.Attributes.GetNamedItem("FECHAPAGO").Value) AndAlso xCuotaTrx.Attributes.GetNamedItem("REFERENCIA").Value.Contains("SALDOAFAVORA") Then
                        bEsSaldoAFavor = True
                    End If

                    ' When this payment repeats the previous date and reference, and its capital,
                    ' interest, aporte and seguro sum (aval excluded) equals the previous SFAVOR,
                    ' that amount comes back out of the running credit. Example: previous SFAVOR
                    ' 25 and parts 20+5+0+0 turn a credit of 100 into 75. This runs even for
                    ' payments skipped by the test above.
                    If CDate(sUltimoPago) = CDate(xCuotaTrx.Attributes.GetNamedItem("FECHAPAGO").Value) AndAlso xCuotaTrx.Attributes.GetNamedItem("REFERENCIA").Value = sUReferencia AndAlso dUSaldoAFavor = _
                                     (Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales) + _
                                      Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales) + _
                                      Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales) + _
                                      Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales)) Then
                        dSaldoAFavor1 -= dUSaldoAFavor
                    End If
                End If

                If Not bEsSaldoAFavor Then

                    ' These sums are not undone if a later step of the same payment throws. The
                    ' Cuota totals can then include a payment whose TRX was cut away.
                    dCPagado += Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales)
                    dIPagado += Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales)
                    dAPagado += Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales)
                    dSPagado += Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales)
                    dAVPagado += Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("AVPAGADO").Value), loParametros.Decimales)
                    ' dPagoSaldo includes aval, unlike the matching test above and the Cuota's
                    ' CuotaTotal.
                    dPagoSaldo = Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales) _
                                      + Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales) _
                                      + Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales) _
                                      + Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales) _
                                      + Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("AVPAGADO").Value), loParametros.Decimales)

                    ' FECHAPAGO is converted implicitly to Date here. Storing it in sUltimoPago
                    ' and sUReferencia makes this payment the one the next pass compares against,
                    ' and the one the caller gets back.
                    dFechaFin = xCuotaTrx.Attributes.GetNamedItem("FECHAPAGO").Value
                    sUltimoPago = xCuotaTrx.Attributes.GetNamedItem("FECHAPAGO").Value
                    sUReferencia = xCuotaTrx.Attributes.GetNamedItem("REFERENCIA").Value

                    If Not bEsSaldoAFavor Then
                        sCuotatrc = sCuotatrc & "<TRX "
                        sCuotatrc = sCuotatrc & " IDDiario=""" & xCuotaTrx.Attributes.GetNamedItem("IDDiario").Value & """"
                        ' Only the text fields go through SecurityElement.Escape. The numeric
                        ' attributes are concatenated using the current culture's number
                        ' formatting.
                        sCuotatrc = sCuotatrc & " Referencia=""" & System.Security.SecurityElement.Escape(xCuotaTrx.Attributes.GetNamedItem("REFERENCIA").Value) & """"
                        sCuotatrc = sCuotatrc & " Estado=""" & "2" & """"
                        sCuotatrc = sCuotatrc & " NoCuota=""" & iNoCuota & """"
                        sCuotatrc = sCuotatrc & " Capital=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales) & """"
                        sCuotatrc = sCuotatrc & " Interes=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales) & """"
                        ' CuotaCorriente rounds the raw sum of capital and interest, so it can
                        ' differ from the sum of the two rounded attributes. Example: with 2
                        ' decimals, 1.005 and 1.005 each round to even as 1.00, giving a sum of
                        ' 2.00, while their raw sum is 2.01.
                        sCuotatrc = sCuotatrc & " CuotaCorriente=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("KPAGADO").Value) + CDec(xCuotaTrx.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales) & """"
                        sCuotatrc = sCuotatrc & " Aporte=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales) & """"
                        sCuotatrc = sCuotatrc & " Seguro=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales) & """"
                        sCuotatrc = sCuotatrc & " Aval=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("AVPAGADO").Value), loParametros.Decimales) & """"
                        sCuotatrc = sCuotatrc & " Saldo=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SCAPITAL").Value), loParametros.Decimales) & """"
                        ' Only a positive SCAPITAL replaces dSaldoAmortizacion, so the Cuota's
                        ' SaldoCapital keeps the last positive balance seen. If no balance is
                        ' positive, it stays 0.
                        If Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SCAPITAL").Value), loParametros.Decimales) > 0 Then dSaldoAmortizacion = Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SCAPITAL").Value), loParametros.Decimales)
                        ' In a .NET custom format the slashes stand for the culture's date
                        ' separator, so the written separator depends on the current culture.
                        sCuotatrc = sCuotatrc & " FechaPago=""" & dFechaFin.ToString("yyyy/MM/dd") & """"
                    End If
                    ' A payment is late when it falls after the due date, FechaInicial plus
                    ' iNoCuota months. The first late payment counts days from the due date, each
                    ' later one from the previous late payment. Example: due day D and payments on
                    ' D+10 and D+25 give 10 and 15 days.
                    If FechaInicial.AddMonths(iNoCuota) < dFechaFin Then
                        If bPrimeraCuota Then
                            dFechaInicio = FechaInicial.AddMonths(iNoCuota)
                            dFechaUltimoPago = dFechaFin
                            bPrimeraCuota = False
                        Else
                            dFechaInicio = dFechaUltimoPago
                        End If
                        dFechaUltimoPago = dFechaFin

                        ' With bAplicaMora off, a late TRX gets no DiasMoraC or ValorMoraC at all.
                        ' An on-time TRX always gets zeros for both kinds.
                        If bAplicaMora Then

                            If Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IMTOTAL").Value), loParametros.Decimales) > 0 Then

                                dValorMoraC = Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IMTOTAL").Value), loParametros.Decimales)
                                If Not bEsSaldoAFavor Then
                                    sCuotatrc = sCuotatrc & " DiasMoraC= """ & DateDiff(DateInterval.Day, dFechaInicio, dFechaFin) & """"
                                    sCuotatrc = sCuotatrc & " ValorMoraC= """ & dValorMoraC & """"
                                End If
                            Else
                                If Not bEsSaldoAFavor Then
                                    sCuotatrc = sCuotatrc & " DiasMoraC= ""0"""
                                    sCuotatrc = sCuotatrc & " ValorMoraC= ""0"""
                                End If
                            End If

                        End If

                        If bAplicaMoraSeguro Then

                            If Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("ISTOTAL").Value), loParametros.Decimales) > 0 Then

                                dValorMoraS = Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("ISTOTAL").Value), loParametros.Decimales)
                                If Not bEsSaldoAFavor Then

                                    sCuotatrc = sCuotatrc & " DiasMoraS= """ & DateDiff(DateInterval.Day, dFechaInicio, dFechaFin) & """"
                                    sCuotatrc = sCuotatrc & " ValorMoraS= """ & dValorMoraS & """"
                                End If

                            Else

                                If Not bEsSaldoAFavor Then

                                    sCuotatrc = sCuotatrc & " DiasMoraS= ""0"""
                                    sCuotatrc = sCuotatrc & " ValorMoraS= ""0"""
                                End If

                            End If

                        End If

                    Else
                        If Not bEsSaldoAFavor Then
                            sCuotatrc = sCuotatrc & " DiasMoraC= ""0"""
                            sCuotatrc = sCuotatrc & " ValorMoraC= ""0"""

                            sCuotatrc = sCuotatrc & " DiasMoraS= ""0"""
                            sCuotatrc = sCuotatrc & " ValorMoraS= ""0"""
                        End If
                    End If
                    If Not bEsSaldoAFavor Then
                        ' Remaining balances run down across payments, so each TRX shows what is
                        ' left after it and every earlier counted payment.
                        dValorCapital -= Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("KPAGADO").Value), loParametros.Decimales)
                        dValorInteres -= Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IPAGADO").Value), loParametros.Decimales)
                        dValorAporte -= Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales)
                        dValorSeguro -= Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales)
                        dValorAval -= Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("AVPAGADO").Value), loParametros.Decimales)
                        sCuotatrc = sCuotatrc & " ValorSaldoK= """ & dValorCapital & """"
                        sCuotatrc = sCuotatrc & " ValorSaldoS= """ & dValorSeguro & """"
                        sCuotatrc = sCuotatrc & " ValorSaldoA= """ & dValorAporte & """"
                        sCuotatrc = sCuotatrc & " ValorSaldoI= """ & dValorInteres & """"
                        sCuotatrc = sCuotatrc & " ValorSaldoAV= """ & dValorAval & """"
                        ' ValorSaldoP is the remaining scheduled amount minus this payment,
                        ' floored at 0, and dCuotaTotal then carries the unfloored difference on.
                        ' Example: a total of 100 with payments of 60 then 50 gives 40, then 0
                        ' instead of -10.
                        If Math.Round(dCuotaTotal - dPagoSaldo, loParametros.Decimales) > 0 Then
                            sCuotatrc = sCuotatrc & " ValorSaldoP= """ & Math.Round(dCuotaTotal - dPagoSaldo, loParametros.Decimales) & """"
                        Else
                            sCuotatrc = sCuotatrc & " ValorSaldoP= """ & 0 & """"
                        End If

                        ' The interest mora amounts are written whether or not mora is enabled or
                        ' the payment is late.
                        sCuotatrc = sCuotatrc & " ValorInteresC= """ & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("IMTOTAL").Value), loParametros.Decimales) & """"
                        sCuotatrc = sCuotatrc & " ValorInteresS= """ & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("ISTOTAL").Value), loParametros.Decimales) & """"
                    End If
                    dCuotaTotal -= dPagoSaldo
                    ' An exact SALDOAFAVOR reference resets the running credit before this
                    ' payment's SFAVOR is applied.
                    If xCuotaTrx.Attributes.GetNamedItem("REFERENCIA").Value = "SALDOAFAVOR" Then dSaldoAFavor1 = 0
                    ' A negative SFAVOR consumes credit and is written unrounded, exactly as
                    ' received, and the credit never drops below 0. Example: a credit of 30 with
                    ' SFAVOR -50 gives 0, while a credit of 80 gives 30. A zero or positive SFAVOR
                    ' is rounded and added.
                    If Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales) < 0 Then
                        If Not bEsSaldoAFavor Then
                            sCuotatrc = sCuotatrc & " ValorSaldoF= """ & xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value & """"
                        End If
                        dPagoSaldo = Math.Abs(Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales))
                        If dSaldoAFavor1 + Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales) < 0 Then

                            dSaldoAFavor1 = 0
                        Else
                            dSaldoAFavor1 += Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales)
                        End If

                    Else
                        If Not bEsSaldoAFavor Then
                            sCuotatrc = sCuotatrc & " ValorSaldoF= """ & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales) & """"
                        End If
                        dSaldoAFavor1 += Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales)
                    End If
                    ' Kept for the next pass's matching test and returned to the caller.
                    dUSaldoAFavor = Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SFAVOR").Value), loParametros.Decimales)

                    If Not bEsSaldoAFavor Then
                        sCuotatrc = sCuotatrc & " CuotaTotal=""" & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("TOTAL").Value), loParametros.Decimales) & """"

                        ' The sale lookup depends only on iNoCuota, so every TRX of this
                        ' instalment and the Cuota element carry the same TVenta and TTitulo.
                        ' These are the parent VXF's Nombre and the matching VND's TipoDocumento,
                        ' or Propio and CHEQUE when no VND matches.
                        xNodoDetalle = xCuotasVenta.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & iNoCuota & "']")
                        If Not xNodoDetalle Is Nothing Then
                            sCuotatrc = sCuotatrc & " TVenta= """ & System.Security.SecurityElement.Escape(xNodoDetalle.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                            sCuotatrc = sCuotatrc & " TTitulo= """ & System.Security.SecurityElement.Escape(xNodoDetalle.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sCuotatrc = sCuotatrc & " TVenta= """ & "Propio" & """"
                            sCuotatrc = sCuotatrc & " TTitulo= """ & "CHEQUE" & """"
                        End If

                        ' TotalOtrosCargos adds aporte and seguro but not aval.
                        sCuotatrc = sCuotatrc & " TotalOtrosCargos= """ & Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("APAGADO").Value), loParametros.Decimales) + Math.Round(CDec(xCuotaTrx.Attributes.GetNamedItem("SPAGADO").Value), loParametros.Decimales) & """"


                        sCuotatrc = sCuotatrc & "/> "
                    End If
                End If


            Catch ex As Exception
                ' A payment that fails part-way leaves no unfinished TRX behind.
                sCuotatrc = sCuotatrc.Substring(0, iLargoTrx)
            End Try
        Next
        ' The header comes after the loop because its totals need every counted payment; the TRX
        ' children are placed inside it.
        sCuota = "<Cuota "
        sCuota = sCuota & " Estado=""" & 2 & """"
        sCuota = sCuota & " NoCuota=""" & iNoCuota & """"
        sCuota = sCuota & " Referencia=""" & "" & """"
        sCuota = sCuota & " FechaVencimiento=""" & FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"
        sCuota = sCuota & " Capital=""" & dCPagado & """"
        sCuota = sCuota & " Interes=""" & dIPagado & """"
        sCuota = sCuota & " CuotaCorriente=""" & dCPagado + dIPagado & """"
        sCuota = sCuota & " Aporte=""" & dAPagado & """"
        sCuota = sCuota & " Seguro=""" & dSPagado & """"
        sCuota = sCuota & " Aval=""" & dAVPagado & """"
        sCuota = sCuota & " SaldoAFavor=""" & "" & """"
        ' SaldoCapital is forced to 0 once iNoCuota is not below Plazo.
        If iNoCuota < Plazo Then sCuota = sCuota & " SaldoCapital=""" & dSaldoAmortizacion & """" Else sCuota = sCuota & " SaldoCapital=""" & 0 & """"
        sCuota = sCuota & " Saldo=""" & 0 & """"
        ' The Cuota's mora attributes are always zero; per-payment mora appears only on the TRX
        ' children.
        sCuota = sCuota & " DiasMoraC= ""0"""
        sCuota = sCuota & " ValorMoraC= ""0"""

        sCuota = sCuota & " DiasMoraS= ""0"""

        sCuota = sCuota & " ValorMoraS= ""0"""
        ' CuotaTotal leaves out aval, so it falls short of the paid parts' sum whenever aval was
        ' paid.
        sCuota = sCuota & " CuotaTotal=""" & dCPagado + dIPagado + dAPagado + dSPagado & """"
        xNodoDetalle = xCuotasVenta.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & iNoCuota & "']")
        If Not xNodoDetalle Is Nothing Then
            sCuota = sCuota & " TVenta= """ & System.Security.SecurityElement.Escape(xNodoDetalle.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
            sCuota = sCuota & " TTitulo= """ & System.Security.SecurityElement.Escape(xNodoDetalle.Attributes.GetNamedItem("TipoDocumento").Value) & """"
        Else
            sCuota = sCuota & " TVenta= """ & "Propio" & """"
            sCuota = sCuota & " TTitulo= """ & "CHEQUE" & """"
        End If
        sCuota = sCuota & " TotalOtrosCargos= """ & dAPagado + dSPagado & """"

        sCuota = sCuota & "> "
        ' The running credit replaces the caller's value only here, after all payments.
        dSaldoAfavor = dSaldoAFavor1
        sCuota = sCuota & sCuotatrc
        sCuota = sCuota & "</Cuota>"
        Return sCuota
    End Function

End Class
