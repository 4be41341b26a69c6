' Applies a payment to a loan's principal, using the method set in the loan product's
' configuration. It reads the request attributes from xParametros and loads the product rows, then
' picks the method. The method comes from the PAGOS/ABONOACAPITAL attribute, which an EXCEPCION
' entry matched on the initial method can override. Three method values hand the work to
' abonoACapitalMetInteresAbono, and "ESPECIFICO" goes through abonoACapitalSF. Any other value
' posts the payment itself: it lowers the capital balance, fills oPrstm.oDetalle and processes it,
' turns any excess into a credit balance, and can add a reliquidation or small-balance write-off.
' The class-level oPrstm, xDocConf, idEncabezado and sEncabezado are read and changed along the
' way.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports IDAutomation.NET

Partial Public Class ABCuotas
    Implements MetodPago
#Region "Abonos a capital"

    ''' <summary>
    ''' dValorPago is ByRef: the reliquidation sweep and the excess handling change it, so the
    ''' caller sees what is left. lError is passed by reference to every call below. The method
    ''' hands back the same xContabilidad it received, which barrerConceptosParcial may have
    ''' changed.
    ''' </summary>
    Private Function aplicarAbonoACapital(ByVal xParametros As XmlDocument, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean, ByVal dSaldoFavorIn As Decimal, ByRef xContabilidad As XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long, Optional bSigCuota As Boolean = False, Optional bPagCAnteriores As Boolean = False) As XmlDocument

        Dim sMetAbonoACapital As String
        Dim sMetPagoTotal As String
        Dim sMetLiquidacion As String
        Dim sConceptoD As String

        Dim dFechaPago As Date
        Dim iEncTrx As Integer
        Dim lIdTrxPrestamos As Long
        Dim lIdCTrxPrestamos As Long
        Dim iEMPRS As Long
        Dim lIdiarioTrx As Long
        Dim iEmpr As Long
        Dim sNDOCACT As String
        Dim sIUEMP As String
        Dim iTDOCIUEMP As String
        Dim sConceptoDOrigen As String
        Dim xCertAldiaSig As XmlDocument
        Dim oFRNKatios As FRNKatios
        Dim bTieneIntPer As Boolean
        Dim dLimiteSaldos As Decimal
        ' Stays empty unless the full-payment sweep fills it with the swept concepts. It is passed
        ' to every procesar call below.
        Dim sConceptosPagos As String
        Dim dValorPagoInicial As Double
        Dim dValorPagoAct1 As Decimal
        ' Stays Nothing unless the full-payment sweep branch runs. The later "IsNot Nothing"
        ' checks depend on this to skip the reliquidation header.
        Dim oDetallesEliminarPagos As ADetalle
        Dim sREF As String
        Dim nTDOCACT As String
        Dim sABONOACAPITAL As String

        Dim certSig As XmlDocument = New XmlDocument
        Dim certAldiaT24 As XmlDocument = New XmlDocument

        Dim atrIdCertAlDia As XmlAttribute
        Dim nodoCertAlDia As XmlNode

        Dim oDetallesDUP As XmlDocument
        Dim metInicial As String

        bTieneIntPer = False

        dValorPagoInicial = CDbl(dValorPago)

        ' One FRNKatios instance, built from the loan's IdKatios, serves both the product lookup
        ' and every get_CtivoFondo call below.
        oFRNKatios = New FRNKatios(oPrstm.IdKatios)

        sMetAbonoACapital = ""

        sMetLiquidacion = ""

        sConceptoD = ""

        dLimiteSaldos = 0

        xCertAldiaSig = New XmlDocument

        dValorPagoAct1 = 0

        ' Used as the total-payment method when the product configuration has no METPAGOTOTAL
        ' attribute.
        sMetPagoTotal = "ALDIA"

        sConceptosPagos = String.Empty
        sABONOACAPITAL = String.Empty
        metInicial = String.Empty

        oDetallesDUP = New XmlDocument
        ' VALIDAR PARAMETROS DE ENTRADA 

        Dim appMabc As XmlNode = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MABC']")

        ' The MABC attribute is optional. Its inner XML is parsed as its own document to read
        ' ABONO/TIPO and ABONO/METODOINICIAL.
        If appMabc IsNot Nothing Then
            Try
                oDetallesDUP.LoadXml(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MABC']").InnerXml)

                If oDetallesDUP.SelectSingleNode("ABONO/TIPO") IsNot Nothing Then sABONOACAPITAL = oDetallesDUP.SelectSingleNode("ABONO/TIPO").InnerText
                If oDetallesDUP.SelectSingleNode("ABONO/METODOINICIAL") IsNot Nothing Then metInicial = oDetallesDUP.SelectSingleNode("ABONO/METODOINICIAL").InnerText
            Catch ex As Exception
                ' If that XML cannot be parsed, both values fall back to empty, which turns off
                ' the exception lookup further down.
                oDetallesDUP.LoadXml("<ABONO><TIPO></TIPO><METODOINICIAL></METODOINICIAL></ABONO>")
                sABONOACAPITAL = String.Empty
                metInicial = String.Empty
            End Try
        End If

        Dim oConfPagosT24 As XmlNode = Nothing

        ' A missing mandatory attribute (FPG, NDOCACT, REF, LimitePagoTotal, the AEX flag…) makes
        ' SelectSingleNode return Nothing. Reading InnerText then throws, and the outer Catch only
        ' logs it, so nothing gets posted.
        Try

            Dim xProductosPrstm As XmlDocument

            ' CDate and CDec below parse the text with the current culture's formats.
            dFechaPago = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)

            sNDOCACT = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText

            nTDOCACT = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText

            sIUEMP = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText

            iTDOCIUEMP = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText

            sConceptoDOrigen = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText

            ' Tolerance for deciding that a remaining balance counts as settled. Both the
            ' TERMINADO check and the write-off check use it.
            dLimiteSaldos = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='LimitePagoTotal']").InnerText)

            ' When the AEX flag's APLICA is true, the default flow books the payment against
            ' SaldoDesembolsado. It also cannot switch to the full-payment sweep.
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes("APLICA").Value) Then bTieneIntPer = True

            ' Uses the product rows cached on the loan when they exist. Otherwise it queries them
            ' with the caller's command.
            If oPrstm.XProductoO Is Nothing Then
                xProductosPrstm = oFRNKatios.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
            Else
                xProductosPrstm = oPrstm.XProductoO
            End If

            ' The Pagos, Trxs and xAPLPago attributes of /RESPUESTA/row each hold a complete XML
            ' document as text, so each one is loaded separately.
            certAldiaT24.LoadXml(xProductosPrstm.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
            certSig.LoadXml(xProductosPrstm.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

            If xProductosPrstm IsNot Nothing Then
                xDocConf = New XmlDocument
                ' Assigning xDocConf, a class-level field, here lets other members of ABCuotas
                ' read this product's payment configuration.
                xDocConf.LoadXml(xProductosPrstm.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
                oConfPagosT24 = xProductosPrstm.SelectSingleNode("/RESPUESTA/row")
            End If

            ' CARGAR DE CONFIGURACIONES
            If xDocConf Is Nothing = False Then

                ' If ABONOACAPITAL is absent, sMetAbonoACapital stays empty and the Select below
                ' takes the Case Else flow.
                If xDocConf.SelectSingleNode("PAGOS").Attributes("ABONOACAPITAL") IsNot Nothing Then
                    sMetAbonoACapital = xDocConf.SelectSingleNode("PAGOS").Attributes("ABONOACAPITAL").Value
                End If

                If xDocConf.SelectSingleNode("PAGOS").Attributes("METPAGOTOTAL") IsNot Nothing Then
                    sMetPagoTotal = xDocConf.SelectSingleNode("PAGOS").Attributes("METPAGOTOTAL").Value
                End If

            End If

            ' sREF is passed into every getFlagsCXPCXC call. The value "APLSALDOS" also keeps the
            ' credit balance out of the full-payment test.
            sREF = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText

            'VERIFICAR si esta configurado excepciones de met abono a capital con respecto al met inicial
            If sABONOACAPITAL.Trim <> String.Empty AndAlso metInicial.Trim <> String.Empty Then

                ' Every EXCEPCION is checked and the last match wins. TIPO must be "ABONOCAPITAL"
                ' and METODOINICIAL must equal the request's initial method, ignoring case and
                ' spaces. Example: METODOINICIAL=" aldia " matches metInicial "ALDIA", and the
                ' method becomes that entry's METODODOFINAL in upper case.
                For Each excepcion1 As XmlNode In xDocConf.SelectNodes("PAGOS/EXCEPCIONES/EXCEPCION")
                    If excepcion1.Attributes("TIPO") IsNot Nothing AndAlso excepcion1.Attributes("METODOINICIAL") IsNot Nothing AndAlso excepcion1.Attributes("METODODOFINAL") IsNot Nothing Then

                        If excepcion1.Attributes("TIPO").Value.Trim.ToUpper = "ABONOCAPITAL" AndAlso excepcion1.Attributes("METODOINICIAL").Value.Trim.ToUpper = metInicial.Trim.ToUpper Then

                            sMetAbonoACapital = excepcion1.Attributes("METODODOFINAL").Value.Trim.ToUpper

                        End If

                    End If
                Next

            End If

            ' The method name is compared trimmed and in upper case, so configuration values are
            ' matched without regard to case.
            Select Case sMetAbonoACapital.Trim.ToUpper
                Case "INTDIASCA"
                    ' The three interest-based variants differ only in the CXC flag and the mode
                    ' text ("DIASCAUSADOS" or "NORMAL") passed on.
                    abonoACapitalMetInteresAbono(lError, dValorPago, dFechaPago, oFRNKatios, oCmdEjecutar, lIdiario, False, "DIASCAUSADOS")
                Case "INTERESABONO"
                    abonoACapitalMetInteresAbono(lError, dValorPago, dFechaPago, oFRNKatios, oCmdEjecutar, lIdiario, False, "NORMAL")
                Case "INTERESABONOCXC"
                    abonoACapitalMetInteresAbono(lError, dValorPago, dFechaPago, oFRNKatios, oCmdEjecutar, lIdiario, True, "NORMAL")
                Case "ESPECIFICO"

                    oPrstm.oDetalle = New ADetalle

                    ' When @RELIQUIDACION is set and the total-payment method is ALDIA, the
                    ' CERTALDIA attribute is rebuilt. Its new content is a copy of the SPAGOTOTAL
                    ' attribute.
                    If retomarValor("@RELIQUIDACION", xParametros, oCmdEjecutar, False, False, Nothing) Then
                        If sMetPagoTotal.Trim.ToUpper = "ALDIA" Then
                            xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").RemoveChild(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']"))
                            nodoCertAlDia = xParametros.CreateElement("ATRIBUTO")
                            atrIdCertAlDia = xParametros.CreateAttribute("ID")
                            atrIdCertAlDia.Value = "CERTALDIA"
                            nodoCertAlDia.Attributes.Append(atrIdCertAlDia)
                            ' ImportNode with deep=True makes a full copy, so the original
                            ' SPAGOTOTAL node stays where it is.
                            nodoCertAlDia.AppendChild(xParametros.ImportNode(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SPAGOTOTAL']"), True))
                            xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").AppendChild(nodoCertAlDia)
                        End If
                    End If

                    If retomarValor("@RELIQUIDACION", xParametros, oCmdEjecutar, False, False, Nothing) Then
                        Dim dSaldoAbono1 As Double             'verificar si paga pagos total para abono a capital
                        dSaldoAbono1 = CDbl(dValorPago)

                        ' Unless REF is "APLSALDOS", the loan's existing credit balance is counted
                        ' with the payment for the full-payment test.
                        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper <> "APLSALDOS" Then dSaldoAbono1 += oPrstm.PRSTMSSALDOS.SaldoAFavor

                        ' Example: payment 800, credit balance 300, SaldoCapital 1000, SCAK 50.
                        ' Then 1100 ≥ 1050, and with APLICAPAGOTOTAL = 0 the payment is widened to
                        ' 1100 to clear the loan.
                        If dSaldoAbono1 >= (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK) AndAlso CDbl(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText) = 0 Then
                            'si los saldos son mayores al saldo a capital se debe eliminar los conceptos de pago ya que aplicara todo al pago total
                            oDetallesEliminarPagos = New ADetalle

                            ' The credit balance has now been folded into the payment, so it is
                            ' reintegrated first to keep it from being counted twice.
                            If oPrstm.PRSTMSSALDOS.SaldoAFavor > 0 Then oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdiario, idEncabezado, sREF, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)

                            dValorPago = dSaldoAbono1

                            dValorPagoAct1 = dValorPago
                            ' barrerConceptosParcial spends dValorPago by reference and returns
                            ' the swept concepts in sConceptosPagos. The resulting update lines go
                            ' into oDetallesEliminarPagos.
                            barrerConceptosParcial(xParametros, dValorPago, xContabilidad, oCmdEjecutar, lError, lIdiario, oDetallesEliminarPagos, sConceptosPagos)

                            ' Renames the tags so the query result reads as a CONCEPTOS/CONCEPTO
                            ' document. After this, dValorPagoAct1 holds the amount the sweep
                            ' used, e.g. 1100 before and 300 left gives 800.
                            sConceptosPagos = sConceptosPagos.Replace("<CONCEPTOSXFONDO", "<CONCEPTO").Replace("</RESPUESTA>", "</CONCEPTOS>").Replace("<RESPUESTA>", "<CONCEPTOS>")

                            'sacar la reliquidacion
                            dValorPagoAct1 -= dValorPago

                            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Generacion de nueva liquidacion")

                        End If

                    End If

                    ' FLUJO PARA APLICARLE EL ABONO A CAPITAL A TODOS LOS PAGOS GENERADOS POR EL CERTIFICADO EN ALDIA
                    abonoACapitalSF(xParametros, dValorPago, bAplicaSF, dSaldoFavorIn, oCmdEjecutar, lError, lIdiario, bSigCuota, bPagCAnteriores)

                    ' The reliquidation header, code "5015", is only posted when the sweep ran and
                    ' recorded ACTUALIZACION lines.
                    If retomarValor("@RELIQUIDACION", xParametros, oCmdEjecutar, False, False, Nothing) AndAlso oDetallesEliminarPagos IsNot Nothing Then
                        If oDetallesEliminarPagos.isEmpty("ACTUALIZACION") = False Then
                            ' get_CtivoFondo returns "company-id" text. Both parts are parsed with
                            ' CLng, so a missing dash or empty part throws.
                            sMetLiquidacion = oFRNKatios.get_CtivoFondo("5015", oCmdEjecutar, lError)
                            iEmpr = CLng(sMetLiquidacion.Split("-")(0))
                            lIdCTrxPrestamos = CLng(sMetLiquidacion.Split("-")(1))
                            oPrstm.oDetalle = New ADetalle
                            ' The header is added to the sweep's own detail collection, so the
                            ' 5015 transaction carries the lines barrerConceptosParcial recorded.
                            oPrstm.oDetalle = oDetallesEliminarPagos
                            ' idEncabezado is raised before every header, so each header in this
                            ' payment gets its own id.
                            idEncabezado = idEncabezado + 1
                            oPrstm.oDetalle.addEValor(idEncabezado, "5015", dValorPagoAct1, dValorPago, oPrstm.PRSTMSSALDOS.Cpagadas, "RELIQUIDACION", lIdiario, oPrstm.IdPrestamo, lIdCTrxPrestamos, iEmpr)
                            oPrstm.procesar("5015", lIdiario, oCmdEjecutar, lError, True, True, sConceptosPagos, "", Nothing, False)
                        End If
                    End If

                Case Else

                    'FLUJO PARA ABONO A CAPITAL CONFIGURADO EN LA EMPRESA
                    oPrstm.oDetalle = New ADetalle

                    If retomarValor("@RELIQUIDACION", xParametros, oCmdEjecutar, False, False, Nothing) Then

                        If sMetPagoTotal.Trim.ToUpper = "ALDIA" Then
                            ' CERTALDIA is only replaced when it exists. The replacement wraps the
                            ' PRSTMSSaldosCertificacion node of a certificate computed for the
                            ' payment date.
                            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']") IsNot Nothing Then
                                xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").RemoveChild(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']"))
                                xCertAldiaSig = oPrstm.getCertificadoaldia(dFechaPago, oConfPagosT24, oCmdEjecutar, lError, -1, -1, True, sMetPagoTotal, "", -1)
                                nodoCertAlDia = xParametros.CreateElement("ATRIBUTO")
                                atrIdCertAlDia = xParametros.CreateAttribute("ID")
                                atrIdCertAlDia.Value = "CERTALDIA"
                                nodoCertAlDia.Attributes.Append(atrIdCertAlDia)
                                nodoCertAlDia.AppendChild(xParametros.ImportNode(xCertAldiaSig.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion"), True))
                                xParametros.DocumentElement.SelectSingleNode("//ATRIBUTOS").AppendChild(nodoCertAlDia)
                            End If
                        End If

                        Dim dSaldoAbono As Double             'verificar si paga pagos total para abono a capital
                        dSaldoAbono = CDbl(dValorPago)

                        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper <> "APLSALDOS" Then dSaldoAbono += oPrstm.PRSTMSSALDOS.SaldoAFavor

                        ' The same full-payment test as the ESPECIFICO branch, but a loan with the
                        ' AEX flag never takes it.
                        If dSaldoAbono >= (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK) AndAlso CDbl(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText) = 0 AndAlso Not bTieneIntPer Then
                            'si los saldos son mayores al saldo a capital se debe eliminar los conceptos de pago ya que aplicara todo al pago total
                            oDetallesEliminarPagos = New ADetalle

                            ' This branch passes different flags to getFlagsCXPCXC and passes
                            ' Nothing instead of a detail collection.
                            If oPrstm.PRSTMSSALDOS.SaldoAFavor > 0 Then oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdiario, idEncabezado, sREF, oPrstm.PRSTMSSALDOS.Cpagadas, False, True, False, True), oCmdEjecutar, lError, Nothing, False, False)

                            dValorPago = dSaldoAbono

                            dValorPagoAct1 = dValorPago
                            barrerConceptosParcial(xParametros, dValorPago, xContabilidad, oCmdEjecutar, lError, lIdiario, oDetallesEliminarPagos, sConceptosPagos)

                            sConceptosPagos = sConceptosPagos.Replace("<CONCEPTOSXFONDO", "<CONCEPTO").Replace("</RESPUESTA>", "</CONCEPTOS>").Replace("<RESPUESTA>", "<CONCEPTOS>")

                            'sacar la reliquidacion
                            dValorPagoAct1 -= dValorPago

                            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Generacion de nueva liquidacion")

                        End If

                    End If

                    ' Starts a fresh detail, so only the lines recorded from here on go into the
                    ' 5003 transaction.
                    oPrstm.oDetalle = New ADetalle

                    'REGISTRAR EL SALDO PENDIENTE PARA NO CAUSAR EN SALDOS DE LOS PRESTAMOS CON ABONO A CAPITAL ENSALDOS
                    If bTieneIntPer Then

                        ' With AEX, the payment is first added to SaldoDesembolsado and
                        ' SaldoCapital. Example: capital 1000, payment 200 → capital 1200, then
                        ' the step below takes 200 off → 1000. Capital ends unchanged while
                        ' KPAGADO and SaldoDesembolsado each rise by 200.
                        oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", dValorPago, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                        oPrstm.SaldoDesembolsado += dValorPago

                        oPrstm.oDetalle.addValor("SaldoCapital", "DB", dValorPago, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                        oPrstm.PRSTMSSALDOS.SaldoCapital = oPrstm.PRSTMSSALDOS.SaldoCapital + dValorPago
                    End If

                    Dim dValorAbocap5006 As Decimal

                    ' The principal applied is capped at the capital balance. Example: payment
                    ' 1200 on capital 1000 applies 1000, leaves capital at 0 and leaves 200 as
                    ' excess.
                    If CDbl(dValorPago) >= oPrstm.PRSTMSSALDOS.SaldoCapital Then
                        dValorAbocap5006 = oPrstm.PRSTMSSALDOS.SaldoCapital
                        oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                    Else
                        dValorAbocap5006 = CDec(dValorPago)
                        oPrstm.PRSTMSSALDOS.SaldoCapital -= CDbl(dValorPago)
                    End If

                    'PREGUNTAR EL SALDO DEL PRESTAMO LUEGO DEL PAGO SI ES CERO O ABONO DE GRACIA SE MARCAN COMO TERMINADOS
                    If oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK >= CDbl(-dLimiteSaldos) And oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK <= CDbl(dLimiteSaldos) Then

                        ' The loan is marked TERMINADO when capital plus SCAK lies within
                        ' ±dLimiteSaldos. Example: limit 5, capital 3, SCAK 0 → in range.
                        oPrstm.oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", oPrstm.IdEstado, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                        oPrstm.IdEstado = "TERMINADO"

                    End If

                    idEncabezado = idEncabezado + 1

                    ' A negative capital balance becomes a credit balance for its absolute value,
                    ' and capital is then reset to 0.
                    If oPrstm.PRSTMSSALDOS.SaldoCapital < 0 Then
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", -oPrstm.PRSTMSSALDOS.SaldoCapital, lIdiario, idEncabezado, sREF, oPrstm.PRSTMSSALDOS.Cpagadas, True, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                        oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                    End If

                    ' The count of paid installments is kept as the installment reference for the
                    ' 5003 header and the later 5015 header.
                    iEncTrx = oPrstm.PRSTMSSALDOS.Cpagadas
                    lIdiarioTrx = lIdiario

                    sMetLiquidacion = oFRNKatios.get_CtivoFondo("5003", oCmdEjecutar, lError)
                    iEMPRS = CLng(sMetLiquidacion.Split("-")(0))
                    lIdTrxPrestamos = CLng(sMetLiquidacion.Split("-")(1))
                    ' The second amount is the excess over the applied principal plus anything the
                    ' reliquidation sweep already used.
                    oPrstm.oDetalle.addEValor(idEncabezado, "5003", dValorPago, dValorPago - dValorAbocap5006 + dValorPagoAct1, iEncTrx, "ABONO A CAPITAL", lIdiarioTrx, oPrstm.IdPrestamo, lIdTrxPrestamos, iEMPRS)

                    'INICIO REINTEGRO DE CXP POR EL EXCESO GENERADO EN EL PAGO CONTRA LA EXIGIBLE
                    dValorPagoAct1 += dValorPago - dValorAbocap5006

                    ' The unapplied excess, dValorPago − dValorAbocap5006, is recorded as a credit
                    ' balance against the same header. The payment is then zeroed because it has
                    ' been fully allocated.
                    If dValorPago > 0 Then
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago - dValorAbocap5006, lIdiario, idEncabezado, sREF, iEncTrx, True, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                        dValorPago = 0
                    End If

                    ' Only the principal actually applied counts as paid capital. The matching
                    ' KPAGADO debit and SaldoCapital credit lines follow.
                    oPrstm.PRSTMSSALDOS.KPAGADO += CDbl(dValorAbocap5006)

                    oPrstm.oDetalle.addValor("KPAGADO", "DB", dValorAbocap5006, "", dValorAbocap5006, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                    oPrstm.oDetalle.addValor("SaldoCapital", "CR", dValorAbocap5006, "", dValorAbocap5006, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    oPrstm.oDetalle = oPrstm.oDetalle

                    lIdiarioTrx = lIdiario

                    sMetLiquidacion = ""

                    sConceptoD = ""

                    sMetLiquidacion = sConceptoD & " DESTINO CARTERA"

                    ' Posts transaction "5003" from the current detail. sConceptosPagos is empty
                    ' unless the full-payment sweep ran.
                    oPrstm.procesar("5003", lIdiario, oCmdEjecutar, lError, True, True, sConceptosPagos, "", Nothing, False)

                    ' The header XML is appended to the class-level sEncabezado before the detail
                    ' is cleared, which would otherwise lose it.
                    sEncabezado += oPrstm.oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml

                    ' Clearing both lines and headers keeps the next transaction from repeating
                    ' what was already processed.
                    oPrstm.oDetalle.clear()
                    oPrstm.oDetalle.clearEncabezados()

                    If retomarValor("@RELIQUIDACION", xParametros, oCmdEjecutar, False, False, Nothing) AndAlso oDetallesEliminarPagos IsNot Nothing Then
                        If oDetallesEliminarPagos.isEmpty("ACTUALIZACION") = False Then

                            sMetLiquidacion = oFRNKatios.get_CtivoFondo("5015", oCmdEjecutar, lError)
                            iEmpr = CLng(sMetLiquidacion.Split("-")(0))
                            lIdCTrxPrestamos = CLng(sMetLiquidacion.Split("-")(1))
                            oPrstm.oDetalle = New ADetalle
                            oPrstm.oDetalle = oDetallesEliminarPagos
                            idEncabezado = idEncabezado + 1
                            oPrstm.oDetalle.addEValor(idEncabezado, "5015", dValorPagoAct1, dValorPago, iEncTrx, "RELIQUIDACION", lIdiario, oPrstm.IdPrestamo, lIdCTrxPrestamos, iEmpr)
                            oPrstm.procesar("5015", lIdiario, oCmdEjecutar, lError, True, True, sConceptosPagos, "", Nothing, False)

                        End If

                        ' The write-off runs only when capital plus SCAK is above 0 and at most
                        ' dLimiteSaldos, and the "5019" lookup returns a non-empty id part.
                        Dim sMetFinAbCap As String = oFRNKatios.get_CtivoFondo("5019", oCmdEjecutar, lError)
                        If oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK <= CDbl(dLimiteSaldos) AndAlso oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK > 0 Then

                            If sMetFinAbCap.Split("-")(1) <> "" Then
                                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Inicia trx condonacion saldos menores")

                                Dim dValor1 As Double = 0
                                Dim oDetallesAnterior As New ADetalle

                                ' The current detail is saved and restored after the write-off, so
                                ' the sEncabezado append at the end reads the earlier detail.
                                oDetallesAnterior = oPrstm.oDetalle

                                oPrstm.oDetalle = New ADetalle

                                iEMPRS = CLng(sMetFinAbCap.Split("-")(0))
                                lIdTrxPrestamos = CLng(sMetFinAbCap.Split("-")(1))
                                idEncabezado += 1

                                'TRAER EL MONTO DE INICIO DE PAGO TOTAL
                                dValor1 = oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK
                                ' Example: capital 3, SCAK 1 → dValor1 = 4. KPAGADO rises by 4 and
                                ' SCActual drops by 1. SCAK is credited 1 and capital is credited
                                ' 3, then both are zeroed.
                                oPrstm.PRSTMSSALDOS.KPAGADO += dValor1
                                oPrstm.oDetalle.addValor("SCActual", "ACTUALIZACION", CDbl(oPrstm.PRSTMSSALDOS.SCActual) - oPrstm.PRSTMSSALDOS.SCAK, oPrstm.PRSTMSSALDOS.SCActual, CDbl(oPrstm.PRSTMSSALDOS.SCActual) - oPrstm.PRSTMSSALDOS.SCAK, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                oPrstm.PRSTMSSALDOS.SCActual = CDbl(oPrstm.PRSTMSSALDOS.SCActual) - oPrstm.PRSTMSSALDOS.SCAK
                                oPrstm.oDetalle.addValor("SCAK", "CR", oPrstm.PRSTMSSALDOS.SCAK, "", oPrstm.PRSTMSSALDOS.SCAK, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                oPrstm.oDetalle.addValor("KPAGADO", "DB", dValor1, "", dValor1, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                'GENERAR SALDOS INCOBRABLES
                                If oPrstm.PRSTMSSALDOS.SaldoCapital > 0 Then
                                    oPrstm.oDetalle.addValor("SaldoCapital", "CR", oPrstm.PRSTMSSALDOS.SaldoCapital, "", oPrstm.PRSTMSSALDOS.SaldoCapital, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                                End If
                                oPrstm.PRSTMSSALDOS.SCAK = 0
                                ' Both amounts of the write-off header equal the remaining balance
                                ' that was forgiven.
                                oPrstm.oDetalle.addEValor(idEncabezado, "5019", CDec(dValor1), CDec(dValor1), oPrstm.PRSTMSSALDOS.Cpagadas, "CONDONACION SALDOS MENORES", lIdiario, oPrstm.IdPrestamo, lIdTrxPrestamos, iEMPRS)
                                oPrstm.procesar("5019", lIdiario, oCmdEjecutar, lError, True, True, sConceptosPagos, "", Nothing, False)

                                oPrstm.oDetalle = New ADetalle
                                oPrstm.oDetalle = oDetallesAnterior

                                Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Termina trx condonacion saldos menores")

                            End If
                        End If

                    End If

                    ' Appends the header XML of whichever detail is current at this point.
                    sEncabezado += oPrstm.oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml

                    If dValorPago > 0 Then dValorPago -= dValorAbocap5006

            End Select

        Catch ex As Exception
            ' Every failure ends here with only a trace line. Transactions already processed above
            ' are not reversed by this method.
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Abono a capital falló error " & ex.Message)
        End Try

        ' The same document the caller passed in, possibly changed by barrerConceptosParcial.
        Return xContabilidad
    End Function

#End Region


End Class
