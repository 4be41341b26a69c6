' Applies a full payoff to the loan held in the class's oPrstm, inside the caller's SqlCommand.
' The money received, plus fees and any credit balance, is spent against the certified balances in
' the SPAGOTOTAL summary, one concept at a time in the ORDEN sequence of the product's validated
' payoff rule set. Each movement is recorded in oPrstm.oDetalle and posted under code 5014 through
' oPrstm.procesar. A leftover capital within LimitePagoTotal is then forgiven in a second posting
' under 5019. The class fields idEncabezado and sEncabezado carry header numbering and header XML
' across calls, and exceptions are traced rather than raised.
Imports System.Xml
Imports System.Xml.XPath
Imports PrisaDex
Imports ElraZo

Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' Returns the xContabilidad it was given, unchanged here. The results go into oPrstm, the
    ''' class fields idEncabezado, sEncabezado and xDocConf, and the postings made by procesar. The
    ''' ByRef dValorPago ends holding the part of the money that no concept took. Nothing is applied
    ''' when xParametros has no SPAGOTOTAL attribute.
    ''' </summary>
    Private Function aplicarPagoTotal(xParametros As XmlDocument, ByRef dValorPago As Decimal, bAplicaSF As Boolean, dSaldoFavorIn As Decimal,
                                 ByRef xContabilidad As XmlDocument, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, lIdiario As Long,
                                 Optional bSigCuota As Boolean = False, Optional bPagCAnteriores As Boolean = False) As XmlDocument
        ' Any exception, such as a missing ATRIBUTO node, a non-numeric value or a code string
        ' without a hyphen, ends in the Catch below. That Catch only writes a trace line, so the
        ' method still returns normally.
        Try
            ' The attribute texts are converted implicitly to Date and Decimal, so each ATRIBUTO
            ' listed must exist and must parse. LimitePagoTotal is the tolerance used throughout,
            ' both for accepting a concept and for closing or forgiving the loan.
            Dim fechaPagoNormal As Date = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
            Dim nDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
            Dim tDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
            Dim idTercero As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
            Dim tdocTercero As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
            Dim sCOrigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
            Dim dLimiteCapital As Decimal = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='LimitePagoTotal']").InnerText
            ' Transaction code of the payoff header. Its fund numbering is looked up below.
            Dim codigoAbono As String = "5014"
            Dim xPagos As New XmlDocument
            Dim xDocTrxs As New XmlDocument
            Dim bAplicaExcedente As Boolean = False
            Dim ref As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
            Dim fondo As New FRNKatios(oPrstm.IdKatios)
            Dim xCalculado As New XmlDocument
            Dim dValorPagoConcepto As Decimal = 0
            Dim dSaldoCapital As Decimal = 0
            Dim dValorTotal As Decimal = 0
            Dim xDScgsPendientes As New XmlDocument
            Dim xPagoTotal As New XmlDocument
            Dim xDocConceptosRta As New XmlDocument
            Dim dValorPagoCapital As Double = 0
            Dim sNoCobroSF As String = ""
            Dim dValorPagoIntereses As Double = 0
            Dim xDocPTOTAL As New XmlDocument
            Dim xResumenSaldos As New XmlDocument
            Dim xResumenF As New XmlDocument
            Dim bAplicaRecibo As Boolean = True
            Dim xCtesMonet As New XmlDocument
            Dim iPagadoA As Decimal = 0
            Dim iSCA As Decimal = 0
            Dim iTotal As Decimal = 0
            ' get_CtivoFondo returns two numbers joined by a hyphen. Both parts are split out
            ' below and passed to addEValor, the second part first.
            Dim sCtivoAbono As String = fondo.get_CtivoFondo(codigoAbono, oCmdEjecutar, lError)
            Dim oDetalleAnterior As New ADetalle
            Dim oDetalleAux As New ADetalle
            Dim dSaldoFavorAplicado As Double = 0
            Dim dValorPagoTT As Double = dValorPago
            Dim lCtivoAbono As Long = CLng(sCtivoAbono.Split("-")(0))
            Dim lCodCtivoAbono As Long = CLng(sCtivoAbono.Split("-")(1))
            Dim bAplicaPTOT As Boolean = False
            Dim lIdiarioAux As Long
            Dim sCargosPrestamo As String
            Dim sCargosPrestamoF As String
            Dim sRefAF As String
            Dim xDocProducto As XmlDocument

            ' All of the work runs only when the caller supplies a SPAGOTOTAL summary. Its inner
            ' XML becomes xResumenSaldos, whose PRSTMSSaldosCertificacion element holds the
            ' certified amounts that each concept is looked up in by attribute name.
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']") IsNot Nothing Then
                xResumenSaldos.LoadXml(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']").InnerXml)
                ' When no money came in but there is a credit balance and a current installment
                ' balance, the credit balance is first applied to the current installments. The
                ' ASFCUOTA flag is raised and REF is set to APLSALDOS for the pagarC call only;
                ' both are restored right after, so later steps see the caller's values.
                If dValorPago = 0 And oPrstm.PRSTMSSALDOS.SaldoAFavor > 0 And CDbl(oPrstm.PRSTMSSALDOS.SCActual) > 0 Then
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value = 1
                    sRefAF = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText = "APLSALDOS"
                    xResumenF = pagarC(xParametros, "ACTUALES", dValorPago, bAplicaRecibo, oCmdEjecutar, lError, lIdiario)
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText = sRefAF
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value = 0
                    ' Set to zero so the amount handled by pagarC is not spent a second time. The
                    ' credit balance still on the loan is added later from oPrstm.
                    dValorPago = 0
                End If
                ' A non-zero HONORARIOS value enlarges the amount to distribute. For example, a
                ' payment of 1000 with HONORARIOS 50 distributes 1050.
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso CDbl(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim) <> 0 Then
                    dValorPago += CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim)
                End If
                ' The payoff header is posted with this copy, while the forgiveness header below
                ' uses lIdiario directly. Both hold the same value.
                lIdiarioAux = lIdiario
                If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes("APLICA").Value) Then
                    bAplicaExcedente = True
                End If
                ' The product definition comes from the cached oPrstm.XProductoO when it exists,
                ' otherwise from the fund. Attributes of its RESPUESTA/row hold embedded XML for
                ' payments, transactions, payment configuration and payoff rules.
                If oPrstm.XProductoO Is Nothing Then
                    xDocProducto = fondo.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
                Else
                    xDocProducto = oPrstm.XProductoO
                End If
                xPagos.LoadXml(xDocProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
                xDocTrxs.LoadXml(xDocProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
                If xDocProducto IsNot Nothing Then
                    ' xDocConf is a class field, so the xAPLPago configuration loaded here
                    ' outlives this call.
                    xDocConf = New XmlDocument
                    xDocConf.LoadXml(xDocProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
                End If
                xDocConceptosRta = fondo.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)
                ' Collects one CONCEPTO element per concept paid. It is closed after the loop and
                ' handed to procesar as the concept summary.
                sCargosPrestamo = "<CONCEPTOS>"
                'Realiza la validacion de reglas para pago total
                If oPrstm.XProductoO Is Nothing Then
                    xPagoTotal = fondo.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
                Else
                    xPagoTotal = oPrstm.XProductoO
                End If
                Dim xRowPT As XmlNode = xPagoTotal.SelectSingleNode("/RESPUESTA/row")
                xDScgsPendientes.LoadXml(xRowPT.Attributes.Item("PagoTotal").InnerText)
                ' Each inner PGTOTAL rule set is checked with fondo.validarReglasPagoTotal. When
                ' one passes, the document is replaced by that element alone, so the path compiled
                ' below finds that element's PTOTAL children. If none passes, the path runs
                ' against the outer PGTOTAL root instead.
                For Each cNodotmp As XmlNode In xDScgsPendientes.SelectNodes("/PGTOTAL/PGTOTAL")
                    If fondo.validarReglasPagoTotal(xParametros, oPrstm, oCmdEjecutar, cNodotmp) Then
                        xDScgsPendientes.LoadXml(cNodotmp.OuterXml)
                    End If
                Next
                Dim xNavigatorTmp = xDScgsPendientes.CreateNavigator
                ' Sorts the PTOTAL nodes numerically by ORDEN. For example, ORDEN 10 comes after
                ' 2, where a text sort would put it first.
                Dim xExpr As XPathExpression = xNavigatorTmp.Compile("PGTOTAL/PTOTAL")
                xExpr.AddSort("@ORDEN", XmlSortOrder.Ascending, XmlCaseOrder.UpperFirst, String.Empty, XmlDataType.Number)
                Dim xNi As XPathNodeIterator = xNavigatorTmp.Select(xExpr)
                ' Future installments are paid first when the certificate shows a positive
                ' CuotaMes and a certified capital below the loan's capital minus the limit. For
                ' example, loan capital 1000, limit 5 and certified capital 900 give 900 < 995, so
                ' pagarC pays FUTURAS. A positive CuotaMes requires the SaldoCapital attribute to
                ' be present.
                If xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item("CuotaMes") IsNot Nothing Then
                    If CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item("CuotaMes").Value) > 0 AndAlso
                            CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item("SaldoCapital").Value) < oPrstm.PRSTMSSALDOS.SaldoCapital - dLimiteCapital Then
                        xResumenF = pagarC(xParametros, "FUTURAS", dValorPago, bAplicaRecibo, oCmdEjecutar, lError, lIdiario)
                    End If
                End If
                ' If the loan is TERMINADO at this point, possibly because of the pagarC call
                ' above, the payoff is not applied.
                If oPrstm.IdEstado.ToUpper.Trim = "TERMINADO" Then
                    Return xContabilidad
                End If
                ' The whole credit balance joins the money to distribute. For example, 1050 plus a
                ' credit of 200 gives 1250.
                If (oPrstm.PRSTMSSALDOS.SaldoAFavor > 0) Then
                    dSaldoFavorAplicado = oPrstm.PRSTMSSALDOS.SaldoAFavor
                    dValorPago += dSaldoFavorAplicado
                End If
                ' idEncabezado is a class-level counter. This header takes the next number, and
                ' the forgiveness header below takes another.
                idEncabezado += 1
                ' A fresh detail collects every movement of the payoff header. It is cleared once
                ' its XML has been added to sEncabezado.
                oPrstm.oDetalle = New ADetalle
                If (oPrstm.PRSTMSSALDOS.SaldoAFavor > 0) Then
                    ' The credit balance just added to the payment is taken out of its account on
                    ' this header. This keeps it from counting both as credit and as payment.
                    oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor), lIdiario, idEncabezado, ref, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                End If
                ' Gross amount for the header: payment plus fees plus credit balance, captured
                ' before the loop uses up dValorPago.
                dValorPagoTT = dValorPago
                ' Concepts are handled in ORDEN sequence and each draws from what is left of
                ' dValorPago. An earlier concept can therefore leave nothing for a later one.
                For Each oNodo In xNi
                    xDocPTOTAL.LoadXml("<RESPUESTA>" & oNodo.OuterXML & "</RESPUESTA>")
                    Dim xRecorrer As XmlNode = xDocPTOTAL.SelectSingleNode("RESPUESTA/PTOTAL")
                    Dim sNombre As String = xRecorrer.Attributes("NOMBRE").Value
                    Dim sOrden As String = xRecorrer.Attributes("ORDEN").Value
                    Dim sConceptoAF As String = Nothing
                    ' Reset on each pass. A concept whose AUMENTASF converts to True is skipped
                    ' entirely, and so is one without a DESCRIPCION.
                    bAplicaPTOT = False
                    If xRecorrer.Attributes("AUMENTASF") IsNot Nothing Then
                        bAplicaPTOT = xRecorrer.Attributes("AUMENTASF").Value
                    End If
                    If xRecorrer.Attributes("CONCEPTOAF") IsNot Nothing Then
                        sConceptoAF = xRecorrer.Attributes("CONCEPTOAF").Value
                    End If
                    If xRecorrer.Attributes("DESCRIPCION") IsNot Nothing AndAlso Not bAplicaPTOT Then
                        Dim sDESCRIPCION As String = xRecorrer.Attributes("DESCRIPCION").Value
                        ' DESCRIPCION names the PRSTMSSaldosCertificacion attribute that holds the
                        ' certified amount for the concept. A concept whose attribute is absent is
                        ' skipped.
                        Select Case sNombre.ToUpper
                            Case "CAPITAL"
                                If xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion") IsNot Nothing Then
                                    If xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION) IsNot Nothing Then
                                        ' A concept is taken when the remaining money reaches its
                                        ' certified amount less the limit. With capital 1000,
                                        ' limit 5 and 997 left, 995 <= 997, and since 1000 > 997
                                        ' the concept takes all 997 and the money drops to 0. With
                                        ' 990 left, the capital is not touched.
                                        If CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) - dLimiteCapital <= dValorPago Then
                                            If CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) <= dValorPago Then
                                                dValorPago -= CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value)
                                                dValorPagoConcepto = CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value)
                                            Else
                                                dValorPagoConcepto = dValorPago
                                                dValorPago = 0
                                            End If
                                            ' The capital paid is booked as a KPAGADO debit and a
                                            ' SaldoCapital credit of the same amount.
                                            oPrstm.PRSTMSSALDOS.KPAGADO += dValorPagoConcepto
                                            oPrstm.PRSTMSSALDOS.SaldoCapital -= dValorPagoConcepto
                                            oPrstm.oDetalle.addValor("KPAGADO", "DB", dValorPagoConcepto, "", dValorPagoConcepto, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            oPrstm.oDetalle.addValor("SaldoCapital", "CR", dValorPagoConcepto, "", dValorPagoConcepto, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            ' Capital pushed below zero is booked as a credit
                                            ' balance. The capital is then set back to zero.
                                            If oPrstm.PRSTMSSALDOS.SaldoCapital < 0 Then
                                                oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", CDec(-oPrstm.PRSTMSSALDOS.SaldoCapital), lIdiario, idEncabezado, ref, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                                                oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                                            End If
                                            ' Capital plus SCAK within plus or minus the limit
                                            ' closes the loan; with a limit of 5, any sum from -5
                                            ' to 5 counts. Any money still left then becomes
                                            ' credit balance, and dValorPago is set to 0.
                                            If oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK >= -dLimiteCapital _
                                                And oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK <= dLimiteCapital Then
                                                oPrstm.oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", oPrstm.IdEstado, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                oPrstm.IdEstado = "TERMINADO"
                                                If dValorPago > 0 Then
                                                    oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, ref, oPrstm.PRSTMSSALDOS.Cpagadas, True, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                                                    dValorPago = 0
                                                End If
                                            End If
                                            ' The CAPITAL entry reports SCAK, the accumulated
                                            ' KPAGADO and IMTOTAL as they stand after this
                                            ' payment.
                                            sCargosPrestamo += "<CONCEPTO NOMBRE='CAPITAL' SIGLA='K' SC=""" & oPrstm.PRSTMSSALDOS.SCAK & """ PAGADO=""" & oPrstm.PRSTMSSALDOS.KPAGADO & """ TOTAL=""" & oPrstm.PRSTMSSALDOS.IMTOTAL & """  />"
                                        End If
                                    End If
                                End If
                            Case "CXC"
                                If xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion") IsNot Nothing Then
                                    If xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION) IsNot Nothing Then
                                        If CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) - dLimiteCapital <= dValorPago Then
                                            If CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) <= dValorPago Then
                                                dValorPago -= CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value)
                                                dValorPagoIntereses = CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value)
                                            Else
                                                ' If the money falls short of the full amount, the
                                                ' amount recorded is the certified amount less the
                                                ' limit, and the money is set to zero. For example,
                                                ' 300 with a limit of 5 records 295.
                                                dValorPagoIntereses = CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) - dLimiteCapital
                                                dValorPago -= (CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) - dLimiteCapital)
                                                dValorPago = 0
                                            End If
                                            ' Reloads the loan's concept list. Each entry that is
                                            ' CAPITAL, or that matches one of
                                            ' oPrstm.PrestamosCargos on its trimmed upper-case
                                            ' NOMBRE, has its total credited off and is rewritten
                                            ' with TOTAL 0, keeping its SC and PAGADO.
                                            xCtesMonet = fondo.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)
                                            iPagadoA = 0
                                            iSCA = 0
                                            iTotal = 0
                                            sCargosPrestamoF = "<CONCEPTOS>"
                                            For Each Nodo As XmlNode In xCtesMonet.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                                                If oPrstm.PrestamosCargos.Find(Function(e) e.IdVariable = (Nodo.Attributes.Item("NOMBRE").Value.Trim.ToUpper)) IsNot Nothing OrElse
                                                    Nodo.Attributes.Item("NOMBRE").Value.Trim.ToUpper = "CAPITAL" Then
                                                    iPagadoA = CDec(Nodo.Attributes.Item("PAGADO").Value)
                                                    iSCA = CDec(Nodo.Attributes.Item("SC").Value)
                                                    iTotal = CDec(Nodo.Attributes.Item("TOTAL").Value)

                                                    ' Concepts other than CAPITAL credit their TOTAL to
                                                    ' I<SIGLA>TOTAL. CAPITAL credits the loan's IMTOTAL
                                                    ' to both IMTOTAL and IKTOTAL and then sets IMTOTAL
                                                    ' to zero.
                                                    If Nodo.Attributes.Item("NOMBRE").Value.Trim.ToUpper <> "CAPITAL" Then
                                                        Dim sSigla As String = "I" & Nodo.Attributes.Item("SIGLA").Value & "TOTAL"
                                                        oPrstm.oDetalle.addValor(sSigla, "CR", iTotal, "", iTotal, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    Else
                                                        oPrstm.oDetalle.addValor("IMTOTAL", "CR", oPrstm.PRSTMSSALDOS.IMTOTAL, "", oPrstm.PRSTMSSALDOS.IMTOTAL, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                        oPrstm.oDetalle.addValor("IKTOTAL", "CR", oPrstm.PRSTMSSALDOS.IMTOTAL, "", oPrstm.PRSTMSSALDOS.IMTOTAL, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                        oPrstm.PRSTMSSALDOS.IMTOTAL = 0
                                                    End If
                                                    iTotal = 0
                                                    sCargosPrestamoF += "<CONCEPTO NOMBRE=""" & Nodo.Attributes.Item("NOMBRE").Value & """ SIGLA=""" & Nodo.Attributes.Item("SIGLA").Value & """ SC=""" & iSCA & """ PAGADO=""" & iPagadoA & """ TOTAL=""" & iTotal & """  />"
                                                End If
                                                iPagadoA = 0
                                                iSCA = 0
                                                iTotal = 0
                                            Next
                                            sCargosPrestamoF += "</CONCEPTOS>"

                                            ' Saves the rewritten concept totals for the loan
                                            ' through the fund, using the caller's command.
                                            fondo.prestamosConcepto_InsertUpdate(oPrstm.IdPrestamo, sCargosPrestamoF, oCmdEjecutar, lError)
                                            ' The CXC debit uses the full certified amount, even
                                            ' when the shortfall branch above recorded a smaller
                                            ' one.
                                            dValorPagoConcepto = CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value)
                                            oPrstm.oDetalle.addValor("CXC", "DB", dValorPagoConcepto, "", dValorPagoConcepto, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            ' dSaldoCapital and dValorTotal are only ever reset
                                            ' inside this loop, so the SC and TOTAL written here
                                            ' are 0.
                                            sCargosPrestamo += "<CONCEPTO NOMBRE=""" & xRecorrer.Attributes("NOMBRE").Value & """ SIGLA=""" & xRecorrer.Attributes("SIGLA").Value & """ SC=""" & dSaldoCapital & """ PAGADO=""" & dValorPagoConcepto & """ TOTAL=""" & dValorTotal & """  />"
                                        End If
                                    End If
                                End If
                            Case Else
                                Dim iTipoMovimiento As String = "DB"
                                If xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion") IsNot Nothing Then
                                    If xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION) IsNot Nothing Then
                                        If CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) - dLimiteCapital <= dValorPago Then
                                            If CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value) <= dValorPago Then
                                                dValorPago -= CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value)
                                                dValorPagoConcepto = CDec(xResumenSaldos.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes.Item(sDESCRIPCION).Value)
                                            Else
                                                dValorPagoConcepto = dValorPago
                                                dValorPago = 0
                                            End If
                                            ' A negative final interest or insurance amount is
                                            ' turned into a credit. With IntFinales -20 and 100
                                            ' left, the concept is taken, the money rises to 120,
                                            ' and 20 is booked as CR.
                                            If dValorPagoConcepto < 0 AndAlso (sDESCRIPCION = "IntFinales" OrElse sDESCRIPCION = "SegFinales") Then
                                                dValorPagoConcepto *= -1
                                                iTipoMovimiento = "CR"
                                            End If
                                            ' CONCEPTOAF also adds the amount to IPAGADO or
                                            ' KPAGADO and appends a matching INTERES or CAPITAL
                                            ' entry. Any other value adds nothing.
                                            If sConceptoAF IsNot Nothing Then
                                                Select Case sConceptoAF.Trim.ToUpper
                                                    Case "IPAGADO"
                                                        oPrstm.PRSTMSSALDOS.IPAGADO += dValorPagoConcepto
                                                        oPrstm.oDetalle.addValor("IPAGADO", "DB", dValorPagoConcepto, "", dValorPagoConcepto, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                        sCargosPrestamo += "<CONCEPTO NOMBRE='INTERES' SIGLA='I' SC=""" & oPrstm.PRSTMSSALDOS.SCAI & """ PAGADO=""" & oPrstm.PRSTMSSALDOS.IPAGADO & """ TOTAL=""" & 0 & """  />"
                                                    Case "KPAGADO"
                                                        oPrstm.PRSTMSSALDOS.KPAGADO += dValorPagoConcepto
                                                        oPrstm.oDetalle.addValor("KPAGADO", "DB", dValorPagoConcepto, "", dValorPagoConcepto, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                        sCargosPrestamo += "<CONCEPTO NOMBRE='CAPITAL' SIGLA='K' SC=""" & oPrstm.PRSTMSSALDOS.SCAK & """ PAGADO=""" & oPrstm.PRSTMSSALDOS.KPAGADO & """ TOTAL=""" & oPrstm.PRSTMSSALDOS.IMTOTAL & """  />"
                                                End Select
                                            End If
                                            ' The DESCRIPCION text itself is used as the detail
                                            ' field name for this movement.
                                            oPrstm.oDetalle.addValor(sDESCRIPCION, iTipoMovimiento, dValorPagoConcepto, "", dValorPagoConcepto, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            sCargosPrestamo += "<CONCEPTO NOMBRE=""" & xRecorrer.Attributes("NOMBRE").Value & """ SIGLA=""" & xRecorrer.Attributes("SIGLA").Value & """ SC=""" & dSaldoCapital & """ PAGADO=""" & dValorPagoConcepto & """ TOTAL=""" & dValorTotal & """  />"
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                    ' Per-concept values are cleared so that nothing carries over into the next
                    ' PTOTAL.
                    sNombre = ""
                    sOrden = ""
                    xDocPTOTAL = New XmlDocument
                    xRecorrer = Nothing
                    dSaldoCapital = 0
                    dValorPagoConcepto = 0
                    dValorTotal = 0
                Next
                sCargosPrestamo += "</CONCEPTOS>"
                ' Replaces the concept list loaded before the loop with the summary of what this
                ' payoff paid.
                xDocConceptosRta.LoadXml(sCargosPrestamo)
                ' The header carries the gross amount and the part left unassigned. For example,
                ' 1250 received with 20 left over.
                oPrstm.oDetalle.addEValor(idEncabezado, codigoAbono, dValorPagoTT, dValorPago, oPrstm.PRSTMSSALDOS.Cpagadas, "PAGO TOTAL", lIdiarioAux, oPrstm.IdPrestamo, lCodCtivoAbono, lCtivoAbono)
                ' Posts the collected detail under code 5014, together with the concept summary
                ' XML.
                oPrstm.procesar(codigoAbono, lIdiarioAux, oCmdEjecutar, lError, True, True, xDocConceptosRta.OuterXml, "", Nothing, False)
                ' Numbering for forgiveness code 5019, in the same hyphenated form as the payoff
                ' numbering. An empty part after the hyphen skips forgiveness.
                Dim condonacion As String = fondo.get_CtivoFondo("5019", oCmdEjecutar, lError)

                ' A leftover of capital plus SCAK above 0 and up to the limit is forgiven. With
                ' capital 3, SCAK 1 and limit 5, 4 is forgiven; a sum of 0 or of 6 is not.
                If (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK <= dLimiteCapital) AndAlso (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK > 0) AndAlso condonacion.Split("-")(1) <> "" Then
                    Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Inicia trx condonacion saldos menores")
                    Dim dValor As Double = 0
                    ' The payoff detail is set aside so the forgiveness movements get their own
                    ' detail and header. It is put back after posting.
                    Dim oDetalleTemp As ADetalle = New ADetalle
                    oDetalleTemp = oPrstm.oDetalle
                    oPrstm.oDetalle = New ADetalle
                    Dim ycondonacion As Long = CLng(condonacion.Split("-")(0))
                    Dim zcondonacion As Long = CLng(condonacion.Split("-")(1))
                    idEncabezado += 1
                    dValor = oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK
                    oPrstm.PRSTMSSALDOS.KPAGADO += dValor
                    ' SCActual loses SCAK and KPAGADO gains the forgiven total, while SCAK and any
                    ' positive SaldoCapital are credited down to zero.
                    oPrstm.oDetalle.addValor("SCActual", "ACTUALIZACION", oPrstm.PRSTMSSALDOS.SCActual - oPrstm.PRSTMSSALDOS.SCAK, oPrstm.PRSTMSSALDOS.SCActual, oPrstm.PRSTMSSALDOS.SCActual - oPrstm.PRSTMSSALDOS.SCAK, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    oPrstm.PRSTMSSALDOS.SCActual = oPrstm.PRSTMSSALDOS.SCActual - oPrstm.PRSTMSSALDOS.SCAK
                    oPrstm.oDetalle.addValor("SCAK", "CR", oPrstm.PRSTMSSALDOS.SCAK, "", oPrstm.PRSTMSSALDOS.SCAK, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    oPrstm.oDetalle.addValor("KPAGADO", "DB", dValor, "", dValor, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    If oPrstm.PRSTMSSALDOS.SaldoCapital > 0 Then
                        oPrstm.oDetalle.addValor("SaldoCapital", "CR", CStr(oPrstm.PRSTMSSALDOS.SaldoCapital), "", CStr(oPrstm.PRSTMSSALDOS.SaldoCapital), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                    End If
                    oPrstm.PRSTMSSALDOS.SCAK = 0
                    ' This header passes the forgiven amount as both of its amounts.
                    oPrstm.oDetalle.addEValor(idEncabezado, "5019", CDec(dValor), CDec(dValor), oPrstm.PRSTMSSALDOS.Cpagadas, "CONDONACION SALDOS MENORES", lIdiario, oPrstm.IdPrestamo, zcondonacion, ycondonacion)
                    oPrstm.procesar("5019", lIdiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                    oPrstm.oDetalle = New ADetalle
                    oPrstm.oDetalle = oDetalleTemp
                    Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Termina trx condonacion saldos menores")
                End If
                ' sEncabezado is a class field that gathers header XML across calls. At this point
                ' it receives the payoff detail's headers.
                sEncabezado &= oPrstm.oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml

                ' Empties the payoff detail so its movements are not posted or reported again.
                oPrstm.oDetalle.clear()
            End If
        Catch ex As Exception
            ' The error is written to the trace only, with the loan's Ctivo in the label.
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Abono a capital falló error " & ex.Message)
        End Try
        ' Returned as received, whether or not the payoff was applied.
        Return xContabilidad
    End Function

End Class
