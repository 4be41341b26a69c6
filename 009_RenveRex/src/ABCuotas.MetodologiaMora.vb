' Applies the late-payment charge (mora) of one installment node to a loan payment, using one of
' three methodologies picked by a code. The product's PagoCuota XML lists the installment
' concepts, and an optional flags XML decides which concepts add their own mora in methodology 1.
' Methodology 1 takes the mora out of the payment and records detail entries, credit-balance
' reintegrations and balance increases on the shared oPrstm object. Methodology 2 leaves the
' payment alone and adds the mora to running receivable totals and to the loan's concept document,
' while methodology 3 hands off to metodologiaMoraParcial. Option Strict Off matters because
' attribute strings are used directly as Booleans and Decimals.
Option Strict Off
Imports System.Xml

Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' The caller sees the effects through ByRef values: dValorPago shrinks by what was applied or
    ''' drops to 0, bPagaCuotaCompleta is cleared when some mora was not covered, and xConceptos is
    ''' loaded on first use and updated in place. xNodeP must carry ValorMoraC and DiasMoraC
    ''' attributes, plus an optional attribute named ValorMora followed by a concept's SIGLA.
    ''' </summary>
    Function aplicarMetodologiaMora(ByVal sMetodologiaMora As String, ByVal xNodeP As XmlNode, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean, ByRef bPagaCuotaCompleta As Boolean _
                                    , ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal isFirst As Boolean, ByVal sFlags As String,
                                    ByVal bAplicaExcedente As Boolean, ByRef xConceptos As XmlDocument, ByVal lIdDiario As Long, ByVal xParametros As XmlDocument) As Boolean
        Dim oProducto As FRNLorrinix
        Dim xTempDoc As New XmlDocument
        Dim xTempDocProd As New XmlDocument
        Dim xNodeProducto As XmlNode
        ' The product object is used to fetch the product definition when oPrstm has none cached
        ' and, in methodology 2, to load the loan's concept document.
        oProducto = New FRNLorrinix(oPrstm.IdLorrinix)
        ' Assigning Nothing gives Decimal's default of 0, so the tax stays zero until a branch
        ' computes it.
        Dim dValorImpuesto As Decimal = Nothing
        Dim sConceptos As String
        Dim lIdMovPRSTM As Long
        Dim xFlags As XmlDocument
        Dim dMora As Double
        Dim dValoresMora_Ant As New Dictionary(Of String, Decimal)
        Dim dValorMoraTotal As New Dictionary(Of String, Decimal)


        ' A product document already held on oPrstm is reused, which avoids a new lookup for each
        ' installment.
        If oPrstm.xProductoO Is Nothing Then
            xTempDocProd = oProducto.empresa_DProductosxFondo(oPrstm.Producto)
        Else
            xTempDocProd = oPrstm.xProductoO
        End If
        ' Flags are parsed only from a non-empty string; otherwise xFlags stays Nothing and
        ' methodology 1 adds no per-concept mora.
        If Not sFlags Is Nothing Then
            If sFlags <> "" Then
                xFlags = New XmlDocument
                xFlags.LoadXml(sFlags)
            End If
        End If
        xNodeProducto = xTempDocProd.SelectSingleNode("/RESPUESTA/row")
        ' The PagoCuota attribute of the first /RESPUESTA/row holds a second XML document that
        ' lists the installment concepts as PGCUOTA/PCUOTA; a response without a row makes this
        ' line throw.
        xTempDoc.LoadXml(xNodeProducto.Attributes.Item("PagoCuota").InnerText)
        Dim sConceptoCXC As String
        sConceptos = ""
        sConceptoCXC = "<CONCEPTOS>"
        lIdMovPRSTM = 0

        ' A code other than "1", "2" or "3" matches no case, so the function falls through and
        ' returns False.
        Select Case sMetodologiaMora
            Case "1"

                ' Total mora starts with the base charge ValorMoraC. Each active MORA concept
                ' whose flag has MORA true adds its ValorMora<SIGLA> amount; with ValorMoraC 100
                ' and one flagged concept at 20, dMora is 120.
                dMora = CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value)
                For Each xNodeC As XmlNode In xTempDoc.SelectNodes("PGCUOTA/PCUOTA")
                    ' ACTIVO and the flag's MORA attribute are strings converted implicitly to
                    ' Boolean, so they must hold values such as "True", "False" or a number.
                    ' AndAlso stops a node without REGLA before ACTIVO is read.
                    If (Not xNodeC.Attributes.Item("REGLA") Is Nothing) AndAlso (xNodeC.Attributes.Item("ACTIVO").Value) Then
                        If xNodeC.Attributes.Item("REGLA").Value.Trim = "MORA" And xNodeC.Attributes.Item("ACTIVO").Value Then
                            If Not xFlags Is Nothing Then
                                If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNodeC.Attributes.Item("NOMBRE").Value & "']") Is Nothing Then
                                    If xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNodeC.Attributes.Item("NOMBRE").Value & "']").Attributes("MORA").Value Then
                                        If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value) Is Nothing Then
                                            dMora += CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' A payment below the total mora is consumed entirely. Without the
                ' credit balance, a positive payment is recorded as an SF movement instead. With
                ' 120 due, a payment of 119 leaves 0.
                If dValorPago < dMora Then
                    If Not bAplicaSF Then
                        If dValorPago > 0 Then
                            ' The movement reference is the REF attribute of xParametros, trimmed
                            ' and upper-cased; every SF movement in this function is tagged the
                            ' same way.
                            oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, True, True, False), oCmdEjecutar, lIdMovPRSTM, oPrstm.oDetalle, False, False)
                        End If
                    Else
                        ' When the credit balance is in use, the shortfall is only signalled to
                        ' the caller through the shared bInteresesMoraIncompletos flag.
                        bInteresesMoraIncompletos = True
                    End If
                    dValorPago = 0
                End If
                ' After a short payment dValorPago is 0 here, so this branch is skipped unless
                ' ValorMoraC is itself 0, and the else branch marks the installment incomplete.
                If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) Then
                    dValorImpuesto = Math.Round(getValorImpuestoxConceptoCuotaIncompleta("MORA", xNodeP, CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), xParametros), 0)

                    ' Only the mora net of its rounded tax is taken from the payment: with
                    ' ValorMoraC 100 and a tax of 19, the payment drops by 81. The IMTOTAL debit
                    ' below still records the gross 100, and the tax is recorded by the following
                    ' call.
                    dValorPago = dValorPago - (CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - dValorImpuesto)
                    oPrstm.oDetalle.addValor("IMTOTAL", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value),,
                                             CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                    adicionarValorDetalleImpuestoPagoNoCompleto("MORA", xNodeP, "IMTOTAL", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), xParametros)
                    oPrstm.oDetalle.addValor("DIASMORA", "ACTUALIZACION", CDec(xNodeP.Attributes.GetNamedItem("DiasMoraC").Value),,
                                             CDec(xNodeP.Attributes.GetNamedItem("DiasMoraC").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                    ' The credit balance is drawn for the mora amount, or for all of it when it
                    ' holds less: a SaldoAFavor of 60 against a mora of 100 reintegrates 60.
                    If bAplicaSF Then
                        If oPrstm.PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) Then
                            oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, _
                                                oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lIdMovPRSTM, oPrstm.oDetalle, False, False)
                        Else
                            oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, _
                                                 oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lIdMovPRSTM, oPrstm.oDetalle, False, False)
                        End If
                    End If
                    ' When SaldoDesembolsado covers the mora, both it and SaldoCapital grow by the
                    ' full amount. Otherwise only the shortfall is added, and SaldoDesembolsado
                    ' ends equal to the mora.
                    If bAplicaExcedente Then
                        If oPrstm.SaldoDesembolsado >= CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) Then
                            oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), oPrstm.PRSTMSSALDOS.SaldoAFavor, CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                            oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value)
                            oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), oPrstm.PRSTMSSALDOS.SaldoAFavor, CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                            oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value)

                        Else
                            oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - oPrstm.SaldoDesembolsado, oPrstm.PRSTMSSALDOS.SaldoAFavor, CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                            oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - oPrstm.SaldoDesembolsado, oPrstm.PRSTMSSALDOS.SaldoAFavor, CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                            ' SaldoCapital must be updated before SaldoDesembolsado because both
                            ' use the old SaldoDesembolsado. With a mora of 100 and
                            ' SaldoDesembolsado 30, capital grows by 70 and SaldoDesembolsado
                            ' becomes 100; with the two lines swapped, capital would grow by 0.
                            oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - oPrstm.SaldoDesembolsado
                            oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - oPrstm.SaldoDesembolsado
                        End If
                    End If
                Else
                    dValorPago = 0
                    bPagaCuotaCompleta = False
                End If

                ' This pass selects the same flagged concepts as the first loop, now recording
                ' each one's mora. Its I<SIGLA>TOTAL debit is recorded for the full amount before
                ' any check of whether the payment covers it.
                For Each xNodeC As XmlNode In xTempDoc.SelectNodes("PGCUOTA/PCUOTA")
                    If (Not xNodeC.Attributes.Item("REGLA") Is Nothing) AndAlso (xNodeC.Attributes.Item("ACTIVO").Value) Then
                        If xNodeC.Attributes.Item("REGLA").Value.Trim = "MORA" And xNodeC.Attributes.Item("ACTIVO").Value Then
                            If Not xFlags Is Nothing Then
                                If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNodeC.Attributes.Item("NOMBRE").Value & "']") Is Nothing Then
                                    If xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNodeC.Attributes.Item("NOMBRE").Value & "']").Attributes("MORA").Value Then
                                        If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value) Is Nothing Then
                                            oPrstm.oDetalle.addValor("I" & xNodeC.Attributes.Item("SIGLA").Value & "TOTAL", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value),,
                                                     CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                                            ' Concepts are settled in document order from what the
                                            ' base mora left over. The first concept the payment
                                            ' cannot cover sets the payment to zero, so every
                                            ' later concept with a positive amount also fails this
                                            ' test.
                                            If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value) Then
                                                dValorPago = dValorPago - CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value)
                                                If bAplicaSF Then
                                                    If oPrstm.PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value) Then
                                                        oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value), lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, _
                                                                            oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lIdMovPRSTM, oPrstm.oDetalle, False, False)
                                                    Else
                                                        oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, _
                                                                            oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lIdMovPRSTM, oPrstm.oDetalle, False, False)
                                                    End If
                                                End If
                                                If bAplicaExcedente Then
                                                    If oPrstm.SaldoDesembolsado >= CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value) Then
                                                        oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value), oPrstm.PRSTMSSALDOS.SaldoAFavor, CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                                                        oPrstm.SaldoDesembolsado += CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value)
                                                        oPrstm.oDetalle.addValor("SaldoCapital", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value), oPrstm.PRSTMSSALDOS.SaldoAFavor, CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                                                        oPrstm.PRSTMSSALDOS.SaldoCapital += CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value)

                                                    Else
                                                        oPrstm.SaldoDesembolsado = 0
                                                    End If
                                                End If
                                            Else
                                                dValorPago = 0
                                                bPagaCuotaCompleta = False
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Methodology 1 always returns True; partial coverage shows only through
                ' dValorPago and bPagaCuotaCompleta.
                Return True

            Case "2"
                ' On the first installment a fresh ADetalle replaces oPrstm.oDetalle; later calls
                ' with isFirst false keep adding to that same detail.
                If isFirst Then
                    oPrstm.oDetalle = New ADetalle
                End If
                ' The net mora (ValorMoraC minus the rounded tax) is added to dCXCActualesK and to
                ' PRSTMSSALDOS.IMTOTAL. With ValorMoraC 100 and a tax of 19, both grow by 81; a
                ' zero or negative mora records nothing.
                If CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) > 0 Then
                    dValorImpuesto = Math.Round(getValorImpuestoxConcepto("MORA", xNodeP), 0)
                    dCXCActualesK += CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - dValorImpuesto
                    adicionarValorDetalleImpuesto("MORA", xNodeP, "SaldoAFavor", "CR")
                    oPrstm.PRSTMSSALDOS.IMTOTAL += CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - dValorImpuesto
                    oPrstm.oDetalle.addValor("IMTOTAL", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - dValorImpuesto,, CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) - dValorImpuesto, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                    adicionarValorDetalleImpuesto("MORA", xNodeP, "IMTOTAL", "DB")
                    oPrstm.oDetalle.addValor("DIASMORA", "ACTUALIZACION", CDec(xNodeP.Attributes.GetNamedItem("DiasMoraC").Value), , CDec(xNodeP.Attributes.GetNamedItem("DiasMoraC").Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)
                End If
                ' xConceptos is ByRef, so the concept document loaded on the first call stays with
                ' the caller and is reused and extended on later calls.
                If xConceptos Is Nothing Then
                    xConceptos = oProducto.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)
                End If

                For Each xNodeC As XmlNode In xTempDoc.SelectNodes("PGCUOTA/PCUOTA")
                    ' Each installment concept is matched to the loan's concept row by NOMBRE and
                    ' SIGLA. The row's PAGADO, SC and TOTAL become the starting values, or all
                    ' three stay zero when there is no row.
                    Dim xNodeConceptoPrestamo As XmlNode = xConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & xNodeC.Attributes.Item("NOMBRE").Value & "' and @SIGLA='" & xNodeC.Attributes.Item("SIGLA").Value & "']")
                    Dim dPagadoConcepto As Decimal = 0
                    Dim dSCConcepto As Decimal = 0
                    Dim dTotal As Decimal = 0
                    Dim bnuevoconecpto As Boolean = True
                    If Not xNodeConceptoPrestamo Is Nothing Then

                        dPagadoConcepto = xNodeConceptoPrestamo.Attributes.Item("PAGADO").Value
                        dSCConcepto = xNodeConceptoPrestamo.Attributes.Item("SC").Value
                        dTotal = xNodeConceptoPrestamo.Attributes.Item("TOTAL").Value
                        bnuevoconecpto = False
                    End If
                    ' Unlike methodology 1, this check reads no ACTIVO attribute and no flag, so
                    ' any MORA concept with a ValorMora<SIGLA> attribute counts.
                    If (Not xNodeC.Attributes.Item("REGLA") Is Nothing) Then
                        If xNodeC.Attributes.Item("REGLA").Value.Trim = "MORA" Then
                            If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value) Is Nothing Then
                                ' The amount is used as a Boolean condition, so a zero amount is
                                ' skipped and any non-zero amount, even a negative one, is added.
                                If CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value) Then
                                    dTotal += CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value)
                                    dCXCActualesOC += CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value)
                                    ' dCXCActualesDetalle keeps one running total per
                                    ' I<SIGLA>TOTAL key across calls: the first amount creates the
                                    ' entry and later ones add to it.
                                    If dCXCActualesDetalle.ContainsKey("I" & xNodeC.Attributes.Item("SIGLA").Value & "TOTAL") Then
                                        dCXCActualesDetalle("I" & xNodeC.Attributes.Item("SIGLA").Value & "TOTAL") += CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value)
                                    Else
                                        dCXCActualesDetalle.Add("I" & xNodeC.Attributes.Item("SIGLA").Value & "TOTAL", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value))
                                    End If
                                    oPrstm.oDetalle.addValor("I" & xNodeC.Attributes.Item("SIGLA").Value & "TOTAL", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value),,
                                         CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNodeC.Attributes.Item("SIGLA").Value).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc)


                                End If
                            End If
                        End If
                    End If
                    ' A concept with no row gets a new CONCEPTO element with zero PAGADO and SC
                    ' and its accrued TOTAL. This happens for every such PCUOTA, MORA or not, and
                    ' ImportNode is needed because the element is built in a separate document.
                    If bnuevoconecpto Then
                        Dim xNodoAnexo As New XmlDocument
                        sConceptoCXC = "<CONCEPTO NOMBRE=""" & xNodeC.Attributes.Item("NOMBRE").Value & """ SIGLA=""" & xNodeC.Attributes.Item("SIGLA").Value & """ SC=""" & dSCConcepto & """ PAGADO=""" & dPagadoConcepto & """ TOTAL=""" & dTotal & """  />"
                        xNodoAnexo.LoadXml(sConceptoCXC)
                        xConceptos.DocumentElement.AppendChild(xConceptos.ImportNode(xNodoAnexo.DocumentElement, True))
                    Else
                        ' An existing row gets its values written back, and only TOTAL can have
                        ' changed: a TOTAL of 50 with a ValorMoraX of 10 becomes 60.
                        xNodeConceptoPrestamo.Attributes.Item("PAGADO").Value = dPagadoConcepto
                        xNodeConceptoPrestamo.Attributes.Item("SC").Value = dSCConcepto
                        xNodeConceptoPrestamo.Attributes.Item("TOTAL").Value = dTotal
                    End If
                Next
                Return True

            Case "3"
                ' Methodology 3 passes the parsed concept and flag documents to
                ' metodologiaMoraParcial, and its result becomes this function's result.
                Return metodologiaMoraParcial(xNodeP, xTempDoc, bAplicaSF, _
                                        lIdDiario, xParametros, xFlags, _
                                       bAplicaExcedente, bPagaCuotaCompleta, oCmdEjecutar, dValorPago, xConceptos)
        End Select
    End Function

End Class
