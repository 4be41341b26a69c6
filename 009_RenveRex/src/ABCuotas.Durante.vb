' Applies one payment to the loan held in oPrstm while it is in the DURANTE state, using a fixed
' sequence of steps, each gated by validarPolitica and/or by FLAG nodes in xParametros. The amount
' dValor comes from the VLR attribute and may be replaced by the credit balance, by a computed
' surplus, or by a pending partial tax amount. It then goes, in order, to a negative balance, then
' to principal and instalment payments for past-due, current, total-payment and future
' instalments, and finally to credit balance. When RELIQUIDACION is true, a fresh certificate from
' FNKatios is written back into xParametros as CERTALDIA, SPAGOTOTAL, REFPT and APLICAPAGOTOTAL,
' which later steps and later calls read. The response from the last step that ran is returned.
Imports System.Xml
Imports PrisaDex

Partial Public Class ABCuotas
    Implements MetodPago

#Region "Propiedades"
#End Region
#Region "Metodos Sobreescritos"

    ''' <summary>
    ''' xParametros is ByRef and is edited in the reliquidation branch, so callers see the added or
    ''' removed ATRIBUTO nodes. lError and lIdiario are forwarded unchanged to every helper. The
    ''' result is Nothing if no step assigns xrespuesta.
    ''' </summary>
    Private Function durante(ByRef xParametros As XmlDocument, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As XmlDocument Implements MetodPago.durante
        ' Stays True here; it is only forwarded to pagarC and to the final aumentarSaldoAFavor
        ' overload.
        Dim bProcesoNormal As Boolean = True
        Dim bUtilizoAFavor As Boolean = False
        Dim xrespuesta As XmlDocument
        Dim dTotalCuota As Decimal = 0
        ' The -1 starting value is passed unchanged to every aplicarAbonoACapital and
        ' aplicarPagoTotal call in this method.
        Dim dDiferencia As Decimal = -1
        Dim dValor As Decimal ' Valor Total a pagar
        Dim FNKatios As RenveRex.FRNKatios
        Dim dFechaRecaudo As Date
        Dim strcertaldia As String
        ' xLiquidaAlDia and xResultado are only used inside the reliquidation branch.
        Dim xLiquidaAlDia As New XmlDocument
        Dim xResultado As New XmlDocument
        'Valida si hay saldo negativo y lo toma como un pago
        FNKatios = New FRNKatios(oPrstm.IdKatios)

        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado DURANTE Entro")
        ' The VLR text is converted implicitly to Decimal, so a missing node or non-numeric text
        ' throws before any step runs.
        dValor = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText
        ' If ASFCUOTA is present with APLICA true, the current credit balance replaces the paid
        ' amount. bUtilizoAFavor then blocks the negative-balance step below and is forwarded to
        ' the principal and total-payment helpers.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']") Is Nothing AndAlso CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes.ItemOf("APLICA").Value) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            dValor = CType(oPrstm.PRSTMSSALDOS.SaldoAFavor, Decimal)
            bUtilizoAFavor = True
        End If
        ' AEX is checked after ASFCUOTA and overrides it. The amount becomes CapitalSolicitado
        ' minus available discounts minus SaldoDesembolsado, floored at zero. Example: 1,000,000 -
        ' 50,000 - 900,000 = 50,000, which also goes to dValorExcedente; a result of -20,000 gives
        ' dValor 0 and leaves dValorExcedente as it was.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']") Is Nothing AndAlso CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes.ItemOf("APLICA").Value) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            If oPrstm.CapitalSolicitado - getDescuentosDisponible() - oPrstm.SaldoDesembolsado < 0 Then
                dValor = 0
            Else
                dValor = CType((oPrstm.CapitalSolicitado - getDescuentosDisponible() - oPrstm.SaldoDesembolsado), Decimal)
                dValorExcedente = dValor
            End If
        End If

        ' A negative SaldoAFavor is a balance owed. It is reduced first, before any instalment is
        ' paid.
        If validarPolitica("DURANTE", "SCONTRA", xParametros, oCmdEjecutar) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica disminución de saldo en contra Entro")
            If oPrstm.PRSTMSSALDOS.SaldoAFavor < 0 AndAlso Not bUtilizoAFavor Then
                ' A new ADetalle is set on oPrstm before aumentarSaldoAFavor is called.
                oPrstm.oDetalle = New ADetalle
                ' Example with SaldoAFavor -300: a payment of 200 is applied whole and dValor
                ' becomes 0. A payment of 500 applies 300 and leaves 500 + (-300) = 200 for the
                ' following steps.
                If dValor <= -oPrstm.PRSTMSSALDOS.SaldoAFavor Then
                    xrespuesta = aumentarSaldoAFavor(xParametros, dValor, oCmdEjecutar, lError, lIdiario)
                    dValor = 0
                Else
                    ' dTotalCuota holds the negative balance, so adding it back subtracts exactly
                    ' the amount applied.
                    dTotalCuota = CType(oPrstm.PRSTMSSALDOS.SaldoAFavor, Decimal)
                    xrespuesta = aumentarSaldoAFavor(xParametros, -oPrstm.PRSTMSSALDOS.SaldoAFavor, oCmdEjecutar, lError, lIdiario)
                    dValor = dValor + dTotalCuota
                End If
            End If
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
        End If
        ' With ABCAPITAL and AEX both on, dValor is capped at VLR. Example: VLR 30,000 and surplus
        ' 50,000 give 30,000; VLR 60,000 leaves 50,000.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']").Attributes.ItemOf("APLICA").Value) Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
                If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes.ItemOf("APLICA").Value) Then
                    If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText Is Nothing Then
                        If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Decimal) <= dValor Then dValor = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Decimal)
                    End If
                End If
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If
        End If
        ' Principal payment ahead of past-due instalments, controlled only by the APVCAPITAL
        ' policy.
        If validarPolitica("DURANTE", "APVCAPITAL", xParametros, oCmdEjecutar) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREVENCIDAS Entro")
            xrespuesta = aplicarAbonoACapital(xParametros, dValor, bUtilizoAFavor, dDiferencia, xrespuesta, oCmdEjecutar, lError, lIdiario, False, False)
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREVENCIDAS Salio")
        End If
        ' Past-due instalments are paid only when the policy passes, the APAGOVEN flag exists and
        ' its APLICA is true.
        If validarPolitica("DURANTE", "APAGOVEN", xParametros, oCmdEjecutar) AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOVEN']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOVEN']").Attributes.ItemOf("APLICA").Value) Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas VENCIDAS Entro")
                xrespuesta = pagarC(xParametros, "VENCIDAS", dValor, bProcesoNormal, oCmdEjecutar, lError, lIdiario)
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas VENCIDAS Salio")
            End If
        End If

        ' Same principal step as above, placed before current instalments under the APACAPITAL
        ' policy.
        If validarPolitica("DURANTE", "APACAPITAL", xParametros, oCmdEjecutar) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREACTUALES Entro")
            xrespuesta = aplicarAbonoACapital(xParametros, dValor, bUtilizoAFavor, dDiferencia, xrespuesta, oCmdEjecutar, lError, lIdiario, False, False)
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREACTUALES Salio")
        End If
        ' Current instalments use the same policy-plus-flag gate as past-due ones.
        If validarPolitica("DURANTE", "APAGOACT", xParametros, oCmdEjecutar) AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOACT']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOACT']").Attributes.ItemOf("APLICA").Value) Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas ACTUALES Entro")
                xrespuesta = pagarC(xParametros, "ACTUALES", dValor, bProcesoNormal, oCmdEjecutar, lError, lIdiario)
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas ACTUALES Salio")
            End If
        End If
        ' The total payment is skipped once the trimmed, upper-cased state is TERMINADO, whatever
        ' the policy says.
        If validarPolitica("DURANTE", "PTOTAL", xParametros, oCmdEjecutar) AndAlso oPrstm.IdEstado.Trim.ToUpper <> "TERMINADO" Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Aplicar pago total Entro")
            xrespuesta = aplicarPagoTotal(xParametros, dValor, bUtilizoAFavor, dDiferencia, xrespuesta, oCmdEjecutar, lError, lIdiario, False, False)
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología  Aplicar pago total Salio")
        End If

        ' Principal step placed before future instalments, under the APFCAPITAL policy.
        If validarPolitica("DURANTE", "APFCAPITAL", xParametros, oCmdEjecutar) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
            xrespuesta = aplicarAbonoACapital(xParametros, dValor, bUtilizoAFavor, dDiferencia, xrespuesta, oCmdEjecutar, lError, lIdiario, False, False)
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
        End If
        ' Future instalments are the last instalment group paid, with the same double gate.
        If validarPolitica("DURANTE", "APAGOFUT", xParametros, oCmdEjecutar) AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']").Attributes.ItemOf("APLICA").Value) Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Entro")
                xrespuesta = pagarC(xParametros, "FUTURAS", dValor, bProcesoNormal, oCmdEjecutar, lError, lIdiario)
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Salio")
            End If
        End If
        ' KT-82 Validar si el pago fue de reliquidacion total para generacion de nueva liquidacion al dia
        If CBool(retomarValor("@RELIQUIDACION", xParametros, oCmdEjecutar)) Then
            ' KT-133 Se valida que no se genere una nueva liquidacion al dia para estados terminados
            ' KT-397 se valida que la reliquidacion sea total sin perdonar intereses
            If oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK > CDec(retomarValor("@VMINIMO", xParametros, oCmdEjecutar)) AndAlso oPrstm.IdEstado.Trim.ToUpper <> "TERMINADO" AndAlso (CDec(dValor) + oPrstm.PRSTMSSALDOS.SaldoAFavor >= (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK)) _
                AndAlso Not (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']") Is Nothing) AndAlso (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText <> "1") Then
                ' Reached when SaldoCapital + SCAK exceeds VMINIMO, the loan is not TERMINADO,
                ' dValor + SaldoAFavor covers SaldoCapital + SCAK, CERTALDIA exists and
                ' APLICAPAGOTOTAL is not "1". Example: 900 + 100 = 1,000 owed, and 950 paid plus
                ' 60 credit = 1,010, which qualifies.
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Generacion de nueva liquidacion")
                ' The FPG date is used as the payment, issue and generation date of the new
                ' certificate, formatted yyyy/MM/dd.
                dFechaRecaudo = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
                ' KT-7346 nueva logica de reliquidacion
                xLiquidaAlDia = FNKatios.get_PrestamoxPersona(oPrstm.IdKatios, oPrstm.NDoc)

                ' Only Prstms nodes whose Ctivo matches this loan are copied from the person's
                ' loans into the PRESTAMOS wrapper. NDoc is concatenated into the attribute as is.
                strcertaldia = "<PRESTAMOS NDOC='" & oPrstm.NDoc & "' >"
                For Each nodo As XmlNode In xLiquidaAlDia.SelectNodes("/RESPUESTA/Prstms[@Ctivo='" & oPrstm.Ctivo & "']")
                    strcertaldia = strcertaldia & nodo.OuterXml
                Next
                strcertaldia = strcertaldia & "</PRESTAMOS>"
                Dim str As String = "<XMLVALORES><PARAMETROS>"
                str = str & "<ATR ID='FechaPago'>" & dFechaRecaudo.ToString("yyyy/MM/dd") & "</ATR>"
                str = str & "<ATR ID='FechaExpedicion'>" & dFechaRecaudo.ToString("yyyy/MM/dd") & "</ATR>"
                str = str & "<ATR ID='FechaGeneracion'>" & dFechaRecaudo.ToString("yyyy/MM/dd") & "</ATR>"
                str = str & "<ATR ID='Prestamos'><RESPUESTA>" & strcertaldia & "</RESPUESTA></ATR>"
                str = str & "</PARAMETROS></XMLVALORES>"
                ' The returned certificate text must be well-formed XML, or LoadXml throws.
                xResultado.LoadXml(FNKatios.prestamo_getCertificado(oPrstm.TDUsuarioActivo, oPrstm.NDUsuarioActivo, str, oCmdEjecutar, lError))
                ' When a previous SPAGOTOTAL exists, its IntFinales and GCobranza are kept, and
                ' the interest difference is added to Subtotal, SaldoCorriente and ValorTotal.
                ' Example: old IntFinales 120 and new 100 give 20, so a Subtotal of 1,000 becomes
                ' 1,020.
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']") Is Nothing Then
                    Dim xTotalTemp As New XmlDocument
                    Dim dValorAdicionalIntereses As Double
                    Dim xNodoCertAlDiaTemp As XmlNode
                    xTotalTemp.LoadXml(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']").OuterXml)
                    xNodoCertAlDiaTemp = xTotalTemp.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion")
                    dValorAdicionalIntereses = CDbl(xNodoCertAlDiaTemp.Attributes.GetNamedItem("IntFinales").Value) - CDbl(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("IntFinales").Value)
                    'ajustar los valores de comision y subtotal por el valor adicional 
                    xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("IntFinales").Value = xNodoCertAlDiaTemp.Attributes.GetNamedItem("IntFinales").Value
                    xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("GCobranza").Value = xNodoCertAlDiaTemp.Attributes.GetNamedItem("GCobranza").Value
                    xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal").Value = CDbl(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal").Value) + dValorAdicionalIntereses
                    xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCorriente").Value = CDbl(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCorriente").Value) + dValorAdicionalIntereses
                    xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value = CDbl(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value) + dValorAdicionalIntereses
                End If

                ' Any existing CERTALDIA is removed before the new certificate node is imported.
                ' The replacement is appended under the first ATRIBUTOS element found anywhere in
                ' the document.
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']") Is Nothing Then
                    xParametros.DocumentElement.RemoveChild(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']"))
                End If
                Dim nAtributoCertAlDia As XmlNode = xParametros.CreateElement("ATRIBUTO")
                Dim aAtributoCertAlDia As XmlAttribute = xParametros.CreateAttribute("ID")
                aAtributoCertAlDia.Value = "CERTALDIA"
                nAtributoCertAlDia.Attributes.Append(aAtributoCertAlDia)
                nAtributoCertAlDia.AppendChild(xParametros.ImportNode(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion"), True))
                xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").AppendChild(nAtributoCertAlDia)
                ' LimitePagoTotal is a tolerance below the certificate total. Example: ValorTotal
                ' 1,020 and limit 30 give a threshold of 990, so 950 paid plus 60 credit counts as
                ' a total payment.
                Dim dLimitePagoTotal As Double = CDbl(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='LimitePagoTotal']").InnerText)
                If CDec(dValor) + oPrstm.PRSTMSSALDOS.SaldoAFavor >= (CDbl(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value) - dLimitePagoTotal) Then
                    ' An existing SPAGOTOTAL is replaced by the new certificate, and REFPT and
                    ' APLICAPAGOTOTAL keep their current values.
                    If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']") Is Nothing Then
                        xParametros.DocumentElement.RemoveChild(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']"))

                        nAtributoCertAlDia = xParametros.CreateElement("ATRIBUTO")
                        aAtributoCertAlDia = xParametros.CreateAttribute("ID")
                        aAtributoCertAlDia.Value = "SPAGOTOTAL"
                        nAtributoCertAlDia.Attributes.Append(aAtributoCertAlDia)
                        nAtributoCertAlDia.AppendChild(xParametros.ImportNode(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion"), True))
                        xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").AppendChild(nAtributoCertAlDia)
                    Else
                        ' First time the threshold is met: REFPT is added with PAGOTOTAL,
                        ' APLICAPAGOTOTAL is set to "1" (that node must already exist), and
                        ' SPAGOTOTAL is added.
                        nAtributoCertAlDia = xParametros.CreateElement("ATRIBUTO")
                        aAtributoCertAlDia = xParametros.CreateAttribute("ID")
                        aAtributoCertAlDia.Value = "REFPT"
                        nAtributoCertAlDia.Attributes.Append(aAtributoCertAlDia)
                        nAtributoCertAlDia.InnerText = "PAGOTOTAL"
                        xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").AppendChild(nAtributoCertAlDia)
                        xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS/ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText = "1"

                        nAtributoCertAlDia = xParametros.CreateElement("ATRIBUTO")
                        aAtributoCertAlDia = xParametros.CreateAttribute("ID")
                        aAtributoCertAlDia.Value = "SPAGOTOTAL"
                        nAtributoCertAlDia.Attributes.Append(aAtributoCertAlDia)
                        nAtributoCertAlDia.AppendChild(xParametros.ImportNode(xResultado.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion"), True))
                        xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").AppendChild(nAtributoCertAlDia)
                    End If
                Else
                    ' The payment falls short, so a previous total-payment marking is undone:
                    ' SPAGOTOTAL and REFPT are removed and APLICAPAGOTOTAL is set back to "0".
                    If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']") Is Nothing Then
                        xParametros.DocumentElement.RemoveChild(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']"))
                        xParametros.DocumentElement.RemoveChild(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REFPT']"))
                        xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS/ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText = "0"
                    End If
                End If

                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Generacion de nueva liquidacion")
            End If

            ' Also runs right after the reset above. It repeats the balance checks without the
            ' APLICAPAGOTOTAL test and applies the amount as a principal payment.
            If Not xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS/ATRIBUTO[@ID='APLICAPAGOTOTAL']") Is Nothing AndAlso xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS/ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText = "0" Then
                If oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK > CDec(retomarValor("@VMINIMO", xParametros, oCmdEjecutar)) AndAlso oPrstm.IdEstado.Trim.ToUpper <> "TERMINADO" AndAlso (CDec(dValor) + oPrstm.PRSTMSSALDOS.SaldoAFavor >= (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK)) _
                    AndAlso Not (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']") Is Nothing) Then
                    Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital por Reliquidacion Entro")
                    xrespuesta = aplicarAbonoACapital(xParametros, dValor, bUtilizoAFavor, dDiferencia, xrespuesta, oCmdEjecutar, lError, lIdiario, False, False)
                    Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital por Reliquidacion Salio")
                End If
            End If

        End If
        ' validar el pago de impuestos en cuotas 0 
        If dValorImpuestoParcial > 0 Then
            ' A pending partial tax amount replaces dValor and is also copied to gdValorPago. It
            ' is then cleared, so it is consumed by one payment only.
            dValor = dValorImpuestoParcial
            ' gdValorPago es el valor que se usara para dejar en cuenta transitoria el sobrante del pago
            gdValorPago = dValorImpuestoParcial
            dValorImpuestoParcial = 0
        End If
        ' validar si el pago incluye abono a capital a solicitud de usuario
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']") Is Nothing Then
            ' Runs whenever ABCAPITAL's APLICA is true, with no policy check, after the
            ' reliquidation block and any tax substitution.
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']").Attributes.ItemOf("APLICA").Value) Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital antes de saldo a favor Entro")
                xrespuesta = aplicarAbonoACapital(xParametros, dValor, bUtilizoAFavor, dDiferencia, xrespuesta, oCmdEjecutar, lError, lIdiario, False, False)
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital antes de saldo a favor Entro")
            End If
        End If
        ' The last step puts whatever dValor remains into credit balance. It uses the longer
        ' aumentarSaldoAFavor overload, which also receives bProcesoNormal.
        If validarPolitica("DURANTE", "ASFAVOR", xParametros, oCmdEjecutar) AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']").Attributes.ItemOf("APLICA").Value) Then
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Entro")
                xrespuesta = aumentarSaldoAFavor(xParametros, dValor, bUtilizoAFavor, dDiferencia, xrespuesta, oCmdEjecutar, lError, lIdiario, bProcesoNormal, False)
                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
            End If
        End If
        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado DURANTE Salio")
        ' Only the response from the last step that ran is returned; earlier responses are
        ' overwritten.
        Return xrespuesta
    End Function
#End Region

End Class
