' Applies one payment amount to the concepts of a single installment node, in the order set by the
' product's PagoCuota configuration sorted numerically by ORDEN. MORA goes to
' aplicarMetodologiaMora. Interest and capital are handled inline. CAPITAL can first trigger a
' full reliquidation through barrerConceptosParcial. Any other concept goes to
' aplicarConceptosDinamicos or a generic path that also covers a matured MAD portion. Each step
' takes money from the ByRef dValorPago, updates the balances held in oPrstm.PRSTMSSALDOS and
' oPrstm.SaldoDesembolsado, and records debit or credit movements in oPrstm.oDetalle;
' ReintegrarCXPCXC is also called when bAplicaSF is set. The result is a CONCEPTOS document with
' one CONCEPTO summary per applied concept.
Imports System.Data.SqlClient
Imports PrisaDex
Imports System.Xml
Imports System.Xml.XPath


Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' Beyond the returned summary, the method reports back through its ByRef arguments. dValorPago
    ''' is left holding the unspent remainder. bPagaCuotaCompleta is set to False whenever any
    ''' concept is only partly covered, and is never set back to True here. oDetAux is replaced and
    ''' oValorREL is set only when the reliquidation branch under CAPITAL runs.
    ''' </summary>
    Public Function barrerConceptos(ByVal bAplicaSF As Boolean, ByVal iCuotaPendiente As Integer, ByRef bPagaCuotaCompleta As Boolean, ByRef xNodeP As XmlNode, ByRef dValorPago As Decimal, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal bFirst As Boolean, ByVal bAplicaExcedente As Boolean, ByVal xParametros As Xml.XmlDocument, ByVal lIdiario As Long, ByRef oDetAux As ADetalle, ByRef oValorREL As Decimal, ByVal sMetodologiaMora As String, ByVal bAplicaSFCuota As Boolean, ByVal sFlags As String) As XmlDocument Implements MetodPago.barrerConceptos
        Dim oXDoc As New XmlDocument
        Dim lError As Long
        Dim dFechaInicio As Date
        ' A new detail object is created only on the first call of a sequence; calls with bFirst
        ' False keep appending movements to the detail left by the earlier calls.
        If bFirst Then
            oPrstm.oDetalle = New ADetalle()
        End If

        ' These six accumulators serve only the generic concept branch; they are reset for every
        ' concept before use, so values never leak from one concept to the next.
        Dim dValorPagadoCapital As Decimal = 0
        Dim dValorTotalCapital As Decimal = 0
        Dim dValorPAuxK As Decimal = 0
        Dim dValorPagadoCapitalMad As Decimal = 0
        Dim dValorDeducibleMAD As Decimal = 0
        Dim dValorTotalCapitalMad As Decimal = 0
        Dim oxmlDocCertificacion As New XmlDocument
        Dim oXDCert As New XmlDocument
        Dim xOXMLproductosP As New XmlDocument
        Dim oxmlVConceptosPrestamo As New XmlDocument
        ' The helper is built from the loan's IdKatios and supplies the concept snapshot, the
        ' product row when it is not cached, and the addSaldoCertificacion step of the
        ' reliquidation.
        Dim oFRNKatios As New FRNKatios(oPrstm.IdKatios)
        Dim dImpuestoParcial As Double = 0
        Dim dValorPAux As Double = 0
        ' The snapshot holds per-concept rows with PAGADO, SC and TOTAL attributes; the generic
        ' branch reads them as starting values and writes the new figures back, and the MORA
        ' branch receives the same document.
        oxmlVConceptosPrestamo = DirectCast(oFRNKatios.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar), XmlDocument)
        ' The summary is built by string concatenation, one self-closing CONCEPTO element per
        ' concept, and is only closed and parsed after the loop.
        Dim sXmlConceptos As String = "<CONCEPTOS>"
        Dim oXdConcepto As New XmlDocument()
        Dim oxmlCertificadoAlDia As New XmlDocument
        ' The limit defaults to 0 and acts as a tolerance in the full-payment test under CAPITAL.
        ' Example: SaldoCapital 1000, SCAK 50 and a limit of 20 mean a payment of 1030 already
        ' counts as enough.
        Dim dLimiteAplicaPagoTotal As Decimal = 0
        Dim objResult As Object
        Dim sNombreC As String
        Dim sOrdenC As String
        Dim bAplicoParcial As Boolean
        Dim sCamposAplica As String
        Dim dValorPagadoAuxC As Double

        ' The LimitePagoTotal parameter is optional; when that ATRIBUTO is absent, the tolerance
        ' stays at zero.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='LimitePagoTotal']") Is Nothing Then
            dLimiteAplicaPagoTotal = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='LimitePagoTotal']").InnerText)
        End If
        ' A product document already cached on the loan is reused; otherwise it is fetched using
        ' the same command, so the query stays within the caller's connection and transaction.
        If oPrstm.XProductoO Is Nothing Then
            xOXMLproductosP = oFRNKatios.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xOXMLproductosP = oPrstm.XProductoO
        End If
        ' Only the first RESPUESTA/row is used; its PagoCuota attribute holds a whole XML document
        ' as text, which is parsed here, and a missing row or attribute raises a
        ' NullReferenceException.
        Dim nodoProducto As XmlNode = xOXMLproductosP.SelectSingleNode("/RESPUESTA/row")
        oxmlDocCertificacion.LoadXml(nodoProducto.Attributes("PagoCuota").InnerText)

        Dim sListCampos As String = ""
        Dim oXPathNavigator As XPathNavigator = oxmlDocCertificacion.CreateNavigator()
        ' The numeric sort makes ORDEN "10" come after "9". The order decides which concept is
        ' paid first and therefore which one is left short when the money runs out.
        Dim xPExp As XPathExpression = oXPathNavigator.Compile("PGCUOTA/PCUOTA")
        xPExp.AddSort("@ORDEN", XmlSortOrder.Ascending, _
                            XmlCaseOrder.UpperFirst, String.Empty, _
                                 XmlDataType.Number)
        Dim xPni As Xml.XPath.XPathNodeIterator = oXPathNavigator.Select(xPExp)
        ' objResult is declared As Object, so each item is an XPathNavigator reached through late
        ' binding; the OuterXML call below depends on that.
        For Each objResult In xPni
            Dim oxdocC As New XmlDocument()
            ' Each PCUOTA is copied into its own small document so its attributes can be read
            ' through the ordinary XmlNode API rather than the navigator.
            oxdocC.LoadXml("<RESPUESTA>" & objResult.OuterXML & "</RESPUESTA>")
            Dim oNodeConcepto As XmlNode = oxdocC.SelectSingleNode("RESPUESTA/PCUOTA")


            sNombreC = oNodeConcepto.Attributes("NOMBRE").Value
            sOrdenC = oNodeConcepto.Attributes("ORDEN").Value
            ' Partial payment is allowed unless the concept carries APLPARCIAL with a false value;
            ' the flag matters only in the generic branch.
            bAplicoParcial = True

            If Not oNodeConcepto.Attributes("APLPARCIAL") Is Nothing Then
                bAplicoParcial = CBool(oNodeConcepto.Attributes("APLPARCIAL").Value)
            End If

            sCamposAplica = ""
            ' Matching is case-insensitive and ignores surrounding spaces; every name other than
            ' MORA, INTERESES, INTERES or CAPITAL falls to the generic branch.
            Select Case sNombreC.ToUpper.Trim
                Case "MORA"
                    ' MORA is handled entirely by the methodology routine with the same amount,
                    ' flags and snapshot; this method adds no CONCEPTO element for it.
                    aplicarMetodologiaMora(sMetodologiaMora, xNodeP, dValorPago, bAplicaSFCuota, bPagaCuotaCompleta, oCmdEjecutar, False, sFlags, bAplicaExcedente, oxmlVConceptosPrestamo, lIdiario, xParametros)
                Case "INTERESES", "INTERES"
                    ' The tax figure is reset for each interest concept so a value from an earlier
                    ' pass is never reused.
                    dImpuestoParcial = 0
                    sCamposAplica = "Interes"
                    ' An installment with zero interest skips all movements and only appends the
                    ' summary element below.
                    If CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) > 0 Then
                        ' Math.Round with zero decimals on a Double uses banker's rounding, so a
                        ' tax of 12.5 becomes 12 and 13.5 becomes 14.
                        dImpuestoParcial = Math.Round(Me.getValorImpuestoxConcepto("INTERES", xNodeP), 0)
                        'Modificacion para no recaudar la usura
                        If Not xNodeP.Attributes.GetNamedItem("BUsura") Is Nothing Then

                            ' The installment node itself is modified, so every later read of
                            ' Interes in this call, and by whoever holds xNodeP, sees the reduced
                            ' figure. Example: Interes 100 and BUsura 30 leave 70, and the 30 is
                            ' recorded as a BUsura credit.
                            xNodeP.Attributes.GetNamedItem("Interes").Value = CDbl(xNodeP.Attributes.GetNamedItem("Interes").Value) - CDbl(xNodeP.Attributes.GetNamedItem("BUsura").Value)
                            oPrstm.oDetalle.addValor("BUsura", "CR", xNodeP.Attributes.GetNamedItem("BUsura").Value, "", xNodeP.Attributes.GetNamedItem("BUsura").Value, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                        End If
                        ' Interest counts as fully covered when the payment reaches the interest
                        ' net of its tax. Example: Interes 70, tax 10 and a payment of 100 give
                        ' 100 >= 60, leaving 40 for the next concepts.
                        If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value - dImpuestoParcial) Then 'Modificacion Usura
                            dValorPago = dValorPago - (CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial) 'Modificacion Usura
                            ' With saldo-a-favor funding, the tax detail is booked against
                            ' SaldoAFavor first, and then the SF reimbursement is requested for
                            ' the net interest.
                            If bAplicaSF Then
                                adicionarValorDetalleImpuesto("INTERES", xNodeP, "SaldoAFavor", "CR")
                                ' When SaldoAFavor covers the net interest, the whole net amount
                                ' is reimbursed; otherwise the reimbursement is the net interest
                                ' minus what is still left in dValorPago.
                                If oPrstm.PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial Then
                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                Else
                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial - dValorPago, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                End If

                            End If
                            ' With excedente funding, the net interest is moved onto
                            ' SaldoDesembolsado and SaldoCapital as debits, or only the part not
                            ' covered by the remaining payment when SaldoDesembolsado is smaller.
                            If bAplicaExcedente Then
                                adicionarValorDetalleImpuesto("INTERES", xNodeP, "SaldoDesembolsado", "DB")
                                If oPrstm.SaldoDesembolsado >= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial Then
                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial, "", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Me.oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial
                                    oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial, "", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial
                                Else
                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dImpuestoParcial - dValorPago, "", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    ' In the shortfall case the disbursed balance is set to zero
                                    ' instead of being increased.
                                    Me.oPrstm.SaldoDesembolsado = 0
                                End If
                            End If

                            ' IPAGADO grows by the gross interest, tax included, whatever the
                            ' funding source.
                            Me.oPrstm.PRSTMSSALDOS.IPAGADO += CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                            oPrstm.oDetalle.addValor("IPAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), "", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            adicionarValorDetalleImpuesto("INTERES", xNodeP, "IPAGADO", "DB")
                            ' SCAI is reduced, and the matching credit recorded, only while it is
                            ' positive, and always by the gross interest.
                            If oPrstm.PRSTMSSALDOS.SCAI > 0 Then
                                oPrstm.PRSTMSSALDOS.SCAI -= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                                oPrstm.oDetalle.addValor("SCAI", "CR", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), "", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                adicionarValorDetalleImpuesto("INTERES", xNodeP, "SCAI", "CR")
                            End If

                        Else
                            ' On a partial payment the tax is recomputed from the amount actually
                            ' paid rather than from the full interest.
                            dImpuestoParcial = Math.Round(Me.getValorImpuestoxConceptoCuotaIncompleta("INTERES", xNodeP, dValorPago, xParametros), 0)
                            ' For any installment other than iCuotaPendiente, the unpaid part is
                            ' added to SCAI; for the pending one, SCAI is reduced by what is paid.
                            ' Example: Interes 80 and a payment of 30 give SCAI +50 in the first
                            ' case and -30 in the second.
                            If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                                Me.oPrstm.PRSTMSSALDOS.SCAI += CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dValorPago
                                oPrstm.oDetalle.addValor("SCAI", "DB", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dValorPago, "", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                adicionarValorDetalleImpuestoPagoNoCompleto("INTERES", xNodeP, "SCAI", "DB", dValorPago, xParametros)
                            Else
                                Me.oPrstm.PRSTMSSALDOS.SCAI -= dValorPago
                                oPrstm.oDetalle.addValor("SCAI", "CR", dValorPago, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                adicionarValorDetalleImpuestoPagoNoCompleto("INTERES", xNodeP, "SCAI", "CR", dValorPago, xParametros)
                            End If


                            ' IPAGADO takes the partial amount even when it is zero; the movements
                            ' below are written only for a positive amount.
                            Me.oPrstm.PRSTMSSALDOS.IPAGADO += dValorPago
                            If dValorPago > 0 Then
                                If bAplicaSF Then
                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(dValorPago) - dImpuestoParcial, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                    adicionarValorDetalleImpuestoPagoNoCompleto("INTERES", xNodeP, "SaldoAFavor", "CR", dValorPago, xParametros)
                                End If
                                If bAplicaExcedente Then
                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(dValorPago) - (dImpuestoParcial), "", CDec(dValorPago) - (dImpuestoParcial), _
                               oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    adicionarValorDetalleImpuestoPagoNoCompleto("INTERES", xNodeP, "SaldoDesembolsado", "DB", dValorPago, xParametros)
                                End If
                                oPrstm.oDetalle.addValor("IPAGADO", "DB", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                adicionarValorDetalleImpuestoPagoNoCompleto("INTERES", xNodeP, "IPAGADO", "DB", dValorPago, xParametros)
                                ' The amount is kept before dValorPago is zeroed, because the
                                ' excedente step below still needs it after all the money is
                                ' consumed.
                                Dim dValorPagoInteres As Decimal = dValorPago
                                dValorPago = 0
                                ' The class-level dValorImpuestoParcial is set only when partial
                                ' tax exists, and in that case SaldoAFavor is also cleared when
                                ' bAplicaSF is on.
                                If dImpuestoParcial > 0 Then
                                    dValorImpuestoParcial = CDec(dImpuestoParcial)
                                    If bAplicaSF Then
                                        Me.oPrstm.PRSTMSSALDOS.SaldoAFavor = 0
                                    End If
                                End If
                                If bAplicaExcedente Then
                                    Me.oPrstm.SaldoDesembolsado += CDec(dValorPagoInteres) - dImpuestoParcial
                                    oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(dValorPagoInteres) - dImpuestoParcial, "", CDec(dValorPagoInteres) - dImpuestoParcial, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(dValorPagoInteres) - dImpuestoParcial
                                End If
                            End If

                            ' Reaching this branch marks the installment as not fully paid, even
                            ' when the payment was already zero.
                            bPagaCuotaCompleta = False
                        End If
                    End If

                    ' The interest summary reports the updated SCAI and IPAGADO, with TOTAL fixed
                    ' at 0.
                    sXmlConceptos += "<CONCEPTO NOMBRE=""" & oNodeConcepto.Attributes("NOMBRE").Value & """ SIGLA=""" & oNodeConcepto.Attributes("SIGLA").Value & """ SC=""" & Me.oPrstm.PRSTMSSALDOS.SCAI & """ PAGADO=""" & Me.oPrstm.PRSTMSSALDOS.IPAGADO & """ TOTAL=""0""  />"
                Case "CAPITAL"
                    ' Before the ordinary capital application, a true RELIQUIDACION value makes
                    ' the code test whether this payment can settle the loan as a whole.
                    If CBool(retomarValor("@RELIQUIDACION", xParametros, oCmdEjecutar)) Then
                        ' The PagoTotal attribute of the same product row is another embedded XML
                        ' document; it is read here only to look for an ORDENLIQ attribute.
                        oXDCert.LoadXml(xOXMLproductosP.SelectSingleNode("/RESPUESTA/row/@PagoTotal").InnerText)
                        ' SaldoAFavor is added to the amount tested only when bAplicaSF is off.
                        If Not bAplicaSF Then
                            dValorPagadoAuxC = dValorPago + oPrstm.PRSTMSSALDOS.SaldoAFavor
                        Else
                            dValorPagadoAuxC = dValorPago
                        End If
                        ' This condition decides when reliquidation is skipped. It is skipped for
                        ' an installment before the last one (NoCuota below Plazo and ULTCuota not
                        ' TRUE). It is also skipped when the amount is under SaldoCapital + SCAK -
                        ' LimitePagoTotal, when APLICAPAGOTOTAL is not 0, when validarMomento
                        ' reports PREPAGO, or when ORDENLIQ is missing. AndAlso binds tighter than
                        ' OrElse, which groups the installment test. Example: Plazo 12, NoCuota
                        ' 12, paying 1030 against 1000 + 50 - 20 passes those clauses.
                        If (IsNothing(xParametros) OrElse CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) < oPrstm.Plazo AndAlso (xNodeP.Attributes.GetNamedItem("ULTCuota") Is Nothing OrElse xNodeP.Attributes.GetNamedItem("ULTCuota").Value.Trim.ToUpper <> "TRUE")) OrElse (Not dValorPagadoAuxC >= oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK - CDbl(dLimiteAplicaPagoTotal) OrElse xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText <> 0 OrElse validarMomento("PREPAGO", xParametros, oCmdEjecutar, bAplicaSF) OrElse oXDCert.SelectSingleNode("/PGTOTAL/PTOTAL/@ORDENLIQ") Is Nothing) Then

                        Else
                            ' oValorREL starts as the payment before SaldoAFavor is added. After
                            ' the partial sweep, the remainder is subtracted from it, so it ends
                            ' as the amount the reliquidation consumed.
                            oValorREL = dValorPago
                            ' Except when REF is APLSALDOS, the saldo a favor joins the money
                            ' available to the reliquidation.
                            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper <> "APLSALDOS" Then
                                dValorPago = dValorPago + oPrstm.PRSTMSSALDOS.SaldoAFavor
                            End If
                            ' The FPG text is converted implicitly to a Date, so its format must
                            ' be readable under the current culture.
                            dFechaInicio = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

                            Dim nodeATRIBUTO As XmlNode
                            Dim atributoK As XmlAttribute


                            ' The certificate as of the payment date is obtained on the same
                            ' command, and addSaldoCertificacion is then applied to it.
                            oxmlCertificadoAlDia = Me.oPrstm.getCertificadoaldia(dFechaInicio, Nothing, oCmdEjecutar, lError)
                            oFRNKatios.addSaldoCertificacion(oxmlCertificadoAlDia)

                            'Creamos el atributo donde vamos a poner el certificado al dia
                            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']") Is Nothing Then
                                xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").RemoveChild(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']"))
                            End If
                            nodeATRIBUTO = xParametros.CreateElement("ATRIBUTO")
                            atributoK = xParametros.CreateAttribute("ID")
                            atributoK.Value = "CERTALDIA"
                            nodeATRIBUTO.Attributes.Append(atributoK)
                            nodeATRIBUTO.AppendChild(xParametros.ImportNode(oxmlCertificadoAlDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion"), True))
                            xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").AppendChild(nodeATRIBUTO)

                            ' The caller's oDetAux reference is replaced with a fresh detail. When
                            ' bAplicaSF is off and a saldo a favor exists, that balance is moved
                            ' into it as a credit and cleared on the loan.
                            oDetAux = New ADetalle()
                            If oPrstm.PRSTMSSALDOS.SaldoAFavor > 0 And Not bAplicaSF Then
                                oDetAux.addValor("SaldoAFavor", "CR", oPrstm.PRSTMSSALDOS.SaldoAFavor, "", oPrstm.PRSTMSSALDOS.SaldoAFavor, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                oPrstm.PRSTMSSALDOS.SaldoAFavor = 0
                            End If

                            ' The snapshot is taken so the amount consumed by the sweep can be
                            ' computed afterwards as dValorPagoAux - dValorPago.
                            Dim dValorPagoAux As Double = dValorPago


                            barrerConceptosParcial(xParametros, dValorPago, oXDoc, oCmdEjecutar, lError, 0, oDetAux, sXmlConceptos)
                            ' Only the consumed part is reimbursed as SF. Example: 1030 going in
                            ' and 10 left over means 1020 is reimbursed; with an original payment
                            ' of 1000, oValorREL becomes 990.
                            If bAplicaSF And dValorPagoAux - dValorPago > 0 Then
                                oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", CDec(dValorPagoAux - dValorPago), lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                            End If
                            oValorREL -= dValorPago
                            Global.Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Generacion de nueva liquidacion")
                        End If
                    End If


                    ' The ordinary capital application always runs after the reliquidation check,
                    ' using whatever is still left in dValorPago.
                    sCamposAplica = "Capital"
                    ' CBool on the Decimal is true for any nonzero capital, so negative values
                    ' also enter this block.
                    If CBool(CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)) Then
                        If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) Then
                            dValorPago = dValorPago - CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                            If bAplicaSF Then
                                ' The attribute string is converted implicitly for the comparison.
                                ' The full-coverage reimbursement passes a different flag set
                                ' (True, False, True, True) from the partial one.
                                If oPrstm.PRSTMSSALDOS.SaldoAFavor >= xNodeP.Attributes.GetNamedItem("Capital").Value Then
                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, True, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                Else
                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                End If

                            End If
                            ' Both excedente cases add to SaldoDesembolsado and SaldoCapital: the
                            ' full capital, or capital minus the remaining payment when the
                            ' disbursed balance cannot cover it.
                            If bAplicaExcedente Then
                                If oPrstm.SaldoDesembolsado >= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) Then
                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), "", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Me.oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                                    oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), "", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                                Else
                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago, "", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Me.oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago
                                    oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago, "", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago
                                End If
                            End If
                            ' KPAGADO and dValorPAux take the gross capital, and SCAK is reduced
                            ' only while it is positive, mirroring the interest handling of SCAI.
                            Me.oPrstm.PRSTMSSALDOS.KPAGADO += CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                            dValorPAux = CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                            oPrstm.oDetalle.addValor("KPAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), "", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            If oPrstm.PRSTMSSALDOS.SCAK > 0 Then
                                Me.oPrstm.PRSTMSSALDOS.SCAK -= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                                oPrstm.oDetalle.addValor("SCAK", "CR", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), "", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            End If
                        Else

                            ' Partial capital follows the interest rule. For an installment other
                            ' than the pending one, the shortfall is added to SCAK; for the
                            ' pending one, SCAK drops by what is paid.
                            If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                                Me.oPrstm.PRSTMSSALDOS.SCAK += CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago
                                oPrstm.oDetalle.addValor("SCAK", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago, "", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            Else
                                Me.oPrstm.PRSTMSSALDOS.SCAK -= dValorPago
                                oPrstm.oDetalle.addValor("SCAK", "CR", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            End If
                            dValorPAux = dValorPago
                            Me.oPrstm.PRSTMSSALDOS.KPAGADO += dValorPago
                            ' Movements are written only for a positive amount; the remaining
                            ' payment is then zeroed so later concepts get nothing.
                            If dValorPago > 0 Then
                                If bAplicaSF Then
                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(dValorPago), lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                End If

                                If bAplicaExcedente Then
                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                End If
                                oPrstm.oDetalle.addValor("KPAGADO", "DB", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                dValorPago = 0
                            End If
                            bPagaCuotaCompleta = False
                        End If
                    End If
                    ' The capital summary reports SCAK, KPAGADO and, as TOTAL, the loan's IMTOTAL.
                    sXmlConceptos += "<CONCEPTO NOMBRE=""" & oNodeConcepto.Attributes("NOMBRE").Value & """ SIGLA=""" & oNodeConcepto.Attributes("SIGLA").Value & """ SC=""" & Me.oPrstm.PRSTMSSALDOS.SCAK & """ PAGADO=""" & Me.oPrstm.PRSTMSSALDOS.KPAGADO & """ TOTAL=""" & oPrstm.PRSTMSSALDOS.IMTOTAL & """  />"
                Case Else
                    Dim tipoConcepto As String = sNombreC.ToLower.Trim()
                    Dim strConcepto = ""
                    Dim BagregarOXML As Boolean = False
                    ' The attribute name is derived from the concept name, for example "COMISION "
                    ' becoming "Comision". xNodeP must carry that attribute, and an empty name
                    ' throws at First().
                    sCamposAplica = tipoConcepto.First().ToString.ToUpper + tipoConcepto.Substring(1)


                    Dim oXdRes As XmlElement = oxmlVConceptosPrestamo.DocumentElement()
                    ' The snapshot row is looked up first among CONCEPTOSXFONDO by exact NOMBRE
                    ' and SIGLA, then among CONCEPTO rows by the upper-cased values.
                    Dim oXdConsul As XmlNode = oXdRes.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & oNodeConcepto.Attributes("NOMBRE").Value & "' and @SIGLA='" & oNodeConcepto.Attributes("SIGLA").Value & "']")

                    If oXdConsul Is Nothing Then
                        oXdConsul = oxmlVConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTO[@NOMBRE='" & oNodeConcepto.Attributes("NOMBRE").Value.ToUpper & "' and @SIGLA='" & oNodeConcepto.Attributes("SIGLA").Value.ToUpper & "']")
                    End If

                    dValorPagadoCapital = 0
                    dValorTotalCapital = 0
                    dValorPAuxK = 0
                    ' A found row supplies the starting paid amount, SC balance and TOTAL; without
                    ' one, all three start at zero and a new row is appended later.
                    If Not oXdConsul Is Nothing Then
                        dValorPagadoCapital = CDec(oXdConsul.Attributes("PAGADO").Value)
                        dValorTotalCapital = CDec(oXdConsul.Attributes("SC").Value)
                        dValorPAuxK = CDec(oXdConsul.Attributes("TOTAL").Value)

                        BagregarOXML = False
                    Else
                        BagregarOXML = True
                    End If

                    ' Any result other than "NOAPLICA" is taken as the finished CONCEPTO XML. In
                    ' that case the generic application, the MAD portion and the snapshot update
                    ' below are all skipped for this concept.
                    strConcepto = Me.aplicarConceptosDinamicos(xNodeP, dValorPago, bAplicaSF, sFlags, oPrstm, oFRNKatios, sCamposAplica, dValorPagadoCapital, xParametros)
                    If strConcepto <> "NOAPLICA" Then
                        sXmlConceptos += strConcepto
                    Else
                        If CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) > 0 Then
                            ' Full coverage consumes the whole concept value; the funding
                            ' movements below follow the capital pattern under this concept's own
                            ' attribute.
                            If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) Then
                                dValorPago = dValorPago - CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                If bAplicaSF Then
                                    If oPrstm.PRSTMSSALDOS.SaldoAFavor >= xNodeP.Attributes.GetNamedItem(sCamposAplica).Value Then
                                        Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                    Else
                                        ' Here the partial SF reimbursement is the concept value
                                        ' minus SaldoAFavor, not minus the remaining payment as in
                                        ' the interest and capital branches.
                                        Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                    End If

                                End If
                                If bAplicaExcedente Then
                                    ' When SaldoDesembolsado covers the value, the full value is
                                    ' added to it and to SaldoCapital.
                                    If oPrstm.SaldoDesembolsado >= CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) Then
                                        oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                        Me.oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                        oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                        Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                    Else
                                        ' Otherwise the difference is recorded and added to
                                        ' SaldoCapital before SaldoDesembolsado is updated, which
                                        ' leaves the disbursed balance equal to the concept value;
                                        ' the order of these steps matters. Example: value 100 and
                                        ' SaldoDesembolsado 40 record 60, raise SaldoCapital by
                                        ' 60, and set SaldoDesembolsado to 100.
                                        oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado, "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                        oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado, "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                        Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado
                                        Me.oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado
                                    End If
                                End If

                                ' For SEGURO or SEGUROS, an installment whose Interes and Capital
                                ' are both zero gets a SaldoAFavor credit for whatever payment
                                ' remains.
                                If sCamposAplica.ToUpper.Trim = "SEGURO" Or sCamposAplica.ToUpper.Trim = "SEGUROS" Then
                                    If CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) <> 0 OrElse CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) <> 0 Then
                                        'nada
                                    Else
                                        oPrstm.oDetalle.addValor("SaldoAFavor", "CR", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    End If

                                End If

                                ' The paid figure is recorded under SIGLA plus "PAGADO"; the SC
                                ' balance is reduced, with a "SCA" plus SIGLA credit, only while
                                ' it is positive.
                                dValorPagadoCapital += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                oPrstm.oDetalle.addValor(oNodeConcepto.Attributes("SIGLA").Value & "PAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                If dValorTotalCapital > 0 Then
                                    dValorTotalCapital -= CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                    oPrstm.oDetalle.addValor("SCA" & oNodeConcepto.Attributes("SIGLA").Value, "CR", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                End If
                            Else
                                ' With partial payment allowed, the SC balance changes the same
                                ' way as SCAI and SCAK: shortfall added for other installments,
                                ' payment subtracted for the pending one.
                                If bAplicoParcial Then
                                    If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                                        dValorTotalCapital += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - dValorPago
                                        oPrstm.oDetalle.addValor("SCA" & oNodeConcepto.Attributes("SIGLA").Value, "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - dValorPago, "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    Else
                                        dValorTotalCapital -= dValorPago
                                        oPrstm.oDetalle.addValor("SCA" & oNodeConcepto.Attributes("SIGLA").Value, "CR", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    End If
                                    dValorPagadoCapital += CDec(dValorPago)
                                    If dValorPago > 0 Then
                                        If bAplicaSF Then
                                            Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(dValorPago), lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                        End If
                                        If bAplicaExcedente Then
                                            oPrstm.oDetalle.addValor("SaldoDesembolsado", "CR", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                        End If

                                        oPrstm.oDetalle.addValor(oNodeConcepto.Attributes("SIGLA").Value & "PAGADO", "DB", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                                        dValorPago = 0
                                        ' The disbursed balance is zeroed only when both excedente
                                        ' and saldo-a-favor funding are on.
                                        If bAplicaExcedente Then
                                            If bAplicaSF Then
                                                oPrstm.SaldoDesembolsado = 0

                                            End If

                                        End If

                                    End If
                                    bPagaCuotaCompleta = False
                                Else
                                    If Not bAplicoParcial Then

                                        ' When partial payment is not allowed and the money falls
                                        ' short, nothing is applied to the concept. The remainder
                                        ' is parked in SaldoAFavor when bAplicaSF is off, and the
                                        ' payment is zeroed, so every later concept sees nothing.
                                        If dValorPago < CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) Then
                                            If Not bAplicaSF Then
                                                oPrstm.oDetalle.addValor("SaldoAFavor", "DB", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                Me.oPrstm.PRSTMSSALDOS.SaldoAFavor += dValorPago


                                            End If

                                            bPagaCuotaCompleta = False
                                            dValorPago = 0
                                        End If
                                    End If
                                End If

                            End If
                        End If

                        'Calculamos los que no fueron maduros
                        dValorPagadoCapitalMad = 0
                        dValorDeducibleMAD = 0
                        dValorTotalCapitalMad = 0
                        ' A concept with MADURADA "1" has a second portion read from the attribute
                        ' with the "MAD" suffix, for example "Seguro" becoming "SeguroMAD"; it is
                        ' applied only if xNodeP carries that attribute.
                        If Not oNodeConcepto.Attributes("MADURADA") Is Nothing Then
                            If oNodeConcepto.Attributes("MADURADA").Value = "1" Then
                                tipoConcepto = sNombreC.ToLower.Trim()
                                sCamposAplica = tipoConcepto.First().ToString.ToUpper + tipoConcepto.Substring(1)
                                sCamposAplica = String.Concat(sCamposAplica, "MAD")
                                If Not xNodeP.Attributes.GetNamedItem(sCamposAplica) Is Nothing Then
                                    ' The MAD row is searched only among CONCEPTOSXFONDO, using
                                    ' NOMBRE plus "MAD" and SIGLA plus "M", with no fallback
                                    ' lookup.
                                    Dim oXdConsulMad As XmlNode = oxmlVConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & oNodeConcepto.Attributes("NOMBRE").Value + "MAD' and @SIGLA='" & oNodeConcepto.Attributes("SIGLA").Value + "M']")

                                    If Not oXdConsulMad Is Nothing Then
                                        dValorPagadoCapitalMad = CDec(oXdConsulMad.Attributes("PAGADO").Value)
                                        dValorDeducibleMAD = CDec(oXdConsulMad.Attributes("SC").Value)
                                        dValorTotalCapitalMad = CDec(oXdConsulMad.Attributes("TOTAL").Value)
                                    End If

                                    ' The MAD portion repeats the generic application, but records
                                    ' SIGLA plus "MPAGADO" and "SCA" plus SIGLA plus "M".
                                    If CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) > 0 Then
                                        If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) Then
                                            dValorPago = dValorPago - CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                            If bAplicaSF Then
                                                If oPrstm.PRSTMSSALDOS.SaldoAFavor >= xNodeP.Attributes.GetNamedItem(sCamposAplica).Value Then
                                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                                Else
                                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                                End If

                                            End If
                                            If bAplicaExcedente Then
                                                If oPrstm.SaldoDesembolsado >= CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) Then
                                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    Me.oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                                    oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                                Else
                                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado, "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado, "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    Me.oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado
                                                    Me.oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value) - oPrstm.SaldoDesembolsado
                                                End If
                                            End If

                                            If sCamposAplica.ToUpper.Trim = "SEGURO" Or sCamposAplica.ToUpper.Trim = "SEGUROS" Then
                                                If CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) <> 0 OrElse CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) <> 0 Then
                                                    'nada
                                                Else
                                                    oPrstm.oDetalle.addValor("SaldoAFavor", "CR", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                End If

                                            End If


                                            dValorPagadoCapitalMad += CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                            oPrstm.oDetalle.addValor(oNodeConcepto.Attributes("SIGLA").Value & "MPAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                                            If dValorDeducibleMAD > 0 Then
                                                dValorDeducibleMAD -= CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value)
                                                oPrstm.oDetalle.addValor("SCA" + oNodeConcepto.Attributes("SIGLA").Value + "M", "CR", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), "", CDec(xNodeP.Attributes.GetNamedItem(sCamposAplica).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            End If

                                        Else
                                            ' On partial MAD payment, the deductible always drops
                                            ' by the amount paid; there is no APLPARCIAL check and
                                            ' no pending-installment distinction here.
                                            dValorDeducibleMAD -= dValorPago
                                            oPrstm.oDetalle.addValor("SCA" + oNodeConcepto.Attributes("SIGLA").Value + "M", "CR", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            dValorPagadoCapitalMad += CDec(dValorPago)
                                            If dValorPago > 0 Then
                                                If bAplicaSF Then
                                                    Me.oPrstm.ReintegrarCXPCXC(Me.oPrstm.getFlagsCXPCXC("SF", CDec(dValorPago), lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle)
                                                End If
                                                If bAplicaExcedente Then
                                                    oPrstm.oDetalle.addValor("SaldoDesembolsado", "CR", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                End If

                                                oPrstm.oDetalle.addValor(oNodeConcepto.Attributes("SIGLA").Value + "MPAGADO", "DB", CDec(dValorPago), "", CDec(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                                                dValorPago = 0
                                                If bAplicaExcedente Then
                                                    If bAplicaSF Then
                                                        oPrstm.SaldoDesembolsado = 0

                                                    End If

                                                End If

                                            End If
                                            bPagaCuotaCompleta = False
                                        End If
                                    End If
                                    ' The MAD summary element is appended only when the MAD
                                    ' attribute exists on the installment.
                                    sXmlConceptos += "<CONCEPTO NOMBRE=""" & oNodeConcepto.Attributes("NOMBRE").Value + "MAD"" SIGLA=""" & oNodeConcepto.Attributes("SIGLA").Value + "M"" SC=""" & dValorDeducibleMAD & """ PAGADO=""" & dValorPagadoCapitalMad & """ TOTAL=""" & dValorTotalCapitalMad & """  />"
                                End If
                            End If
                        End If

                        ' A new snapshot row is appended when none was found or the found row
                        ' lacks PAGADO; otherwise the found row is updated in place.
                        If Not oXdConsul Is Nothing Then
                            If Not oXdConsul.Attributes("PAGADO") Is Nothing Then
                                BagregarOXML = False
                            Else
                                BagregarOXML = True
                            End If
                        Else
                            BagregarOXML = True
                        End If

                        If BagregarOXML Then
                            Dim xDocAgregarConcepto As New Xml.XmlDocument
                            ' The stored paid figure combines the regular and matured amounts, so
                            ' PAGADO reflects both portions under the single concept row.
                            Dim sXMLToAgregar As String = "<CONCEPTO NOMBRE=""" & oNodeConcepto.Attributes("NOMBRE").Value & """ SIGLA=""" & oNodeConcepto.Attributes("SIGLA").Value & """ SC=""" & dValorTotalCapital & """ PAGADO=""" & dValorPagadoCapital + dValorPagadoCapitalMad & """ TOTAL=""" & dValorPAuxK & """  />"
                            xDocAgregarConcepto.LoadXml(sXMLToAgregar)
                            ' The appended CONCEPTO row can be found by the fallback lookup if a
                            ' later concept in the same loop has the same NOMBRE and SIGLA.
                            oxmlVConceptosPrestamo.DocumentElement.AppendChild(oxmlVConceptosPrestamo.ImportNode(xDocAgregarConcepto.DocumentElement, True))
                        Else
                            oXdConsul.Attributes("PAGADO").Value = dValorPagadoCapital + dValorPagadoCapitalMad
                            oXdConsul.Attributes("SC").Value = dValorTotalCapital
                            oXdConsul.Attributes("TOTAL").Value = dValorPAuxK
                        End If

                        ' The summary element repeats the figures written to the snapshot for this
                        ' concept.
                        sXmlConceptos += "<CONCEPTO NOMBRE=""" & oNodeConcepto.Attributes("NOMBRE").Value & """ SIGLA=""" & oNodeConcepto.Attributes("SIGLA").Value & """ SC=""" & dValorTotalCapital & """ PAGADO=""" & dValorPagadoCapital + dValorPagadoCapitalMad & """ TOTAL=""" & dValorPAuxK & """  />"
                    End If
            End Select

        Next
        sXmlConceptos += "</CONCEPTOS>"
        Try
            ' On success, LoadXml replaces any content oXDoc already held. A parse failure is
            ' caught and ignored, so the caller gets oXDoc back instead of an exception.
            oXDoc.LoadXml(sXmlConceptos)
        Catch lEx As Exception
        End Try

        Return oXDoc
    End Function


End Class
