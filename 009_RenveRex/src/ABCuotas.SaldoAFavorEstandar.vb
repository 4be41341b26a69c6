' Records a loan payment as a balance in the borrower's favour (the "SF" concept) and, when that
' balance is large enough, applies it to outstanding capital. saldoAFavorEstandar reads the
' payment attributes from xParametros, loads the product's payment and transaction templates, and
' checks the SF flags returned by oPrstm.getFlagsCXPCXC. It then either posts a capital payment
' through oPrstm.oDetalle and oPrstm.procesar, or creates or reintegrates SF items with GenCXPCXC
' and ReintegrarCXPCXC. Along the way it calls agregarSaldoAFavorReferencia to add the amount to
' the loan's accumulated SF concept. All work runs on the caller's SqlCommand and shares the class
' members oPrstm, idEncabezado and sEncabezado.
Imports System.Data.SqlClient

Partial Public Class ABCuotas
    Implements MetodPago


    ''' <summary>
    ''' Adds dValorPago to the PAGADO total of the loan's SF concept for the given reference and
    ''' writes the result back with prestamosConcepto_InsertUpdate on the same command. The
    ''' reference either shares the common "REFERENCIAS" concept or gets its own concept, depending
    ''' on the product's payment setup.
    ''' </summary>
    Private Function agregarSaldoAFavorReferencia(ByVal sRef As String, ByVal loRNALorrinix As FRNKatios, ByVal dValorPago As Decimal, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long)
        Dim bGeneral As Boolean
        ' Nothing is read or written unless gsMomento, trimmed and upper-cased, equals "PRE".
        If gsMomento.Trim.ToUpper = "PRE" Then
            Dim xParamentors2 As New Xml.XmlDocument
            Dim xConceptosR As New Xml.XmlDocument
            Dim dvaloR As Decimal = 0
            xConceptosR = loRNALorrinix.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)


            Dim xProducto As Xml.XmlDocument
            xProducto = New Xml.XmlDocument
            bGeneral = True
            ' The product XML cached on oPrstm is used when present, so the database is only
            ' queried when the cache is empty.
            If oPrstm.XProductoO Is Nothing Then
                xProducto = loRNALorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
            Else
                xProducto = oPrstm.XProductoO
            End If
            Dim xPagos As Xml.XmlDocument
            If xProducto IsNot Nothing Then
                xPagos = New Xml.XmlDocument
                ' The xAPLPago attribute holds a whole XML document as text, so it is parsed into
                ' its own XmlDocument. The /RESPUESTA/row node must exist, or this line throws.
                xPagos.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
            ' Only the reference is upper-cased before matching, so ITEM names must be stored in
            ' upper case. bGeneral stays True unless the matching ITEM has a GENERAL attribute,
            ' whose text is converted implicitly to Boolean ("True"/"False").
            If xPagos IsNot Nothing AndAlso xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='REFERENCIAS']/ITEM[@NOMBRE='" & sRef.Trim.ToUpper & "']") IsNot Nothing Then
                If xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='REFERENCIAS']/ITEM[@NOMBRE='" & sRef.Trim.ToUpper & "']").Attributes("GENERAL") IsNot Nothing Then
                    bGeneral = xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='REFERENCIAS']/ITEM[@NOMBRE='" & sRef.Trim.ToUpper & "']").Attributes("GENERAL").Value
                End If
            End If
            Dim sRef2 As String
            ' General references all accumulate under the single concept SFREFERENCIAS, while
            ' others use SF plus the reference itself. sRef2 must be non-empty because its first
            ' letter becomes the SIGLA.
            If bGeneral Then
                sRef2 = "REFERENCIAS"
            Else
                sRef2 = sRef.Trim.ToUpper
            End If
            ' A missing concept contributes nothing, so the first payment for a reference starts
            ' from zero.
            Dim ox As Xml.XmlNode = xConceptosR.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SF" & sRef2 & "']")
            If ox IsNot Nothing Then
                dvaloR += CDec(ox.Attributes("PAGADO").Value)
            End If
            ' Example: a general reference with a stored PAGADO of 200 and a payment of 50 gives
            ' NOMBRE SFREFERENCIAS, SIGLA SR and PAGADO 250.
            Dim Conceptos = "<CONCEPTOS>" &
                                 "<CONCEPTO NOMBRE=""SF" & sRef2 & """ SIGLA=""S" & sRef2.Substring(0, 1) & """ SC=""" & "0" & """ PAGADO=""" & (dvaloR + dValorPago).ToString & """ TOTAL=""" & "0" & """  />" &
                               "</CONCEPTOS>"
            ' Loading the string only checks that it is well-formed XML. Parse errors are
            ' swallowed, and the same string is still sent on.
            Try
                xParamentors2.LoadXml(Conceptos)
            Catch ex As Exception

            End Try
            If Not Conceptos = "" Then
                loRNALorrinix.prestamosConcepto_InsertUpdate(oPrstm.IdPrestamo, Conceptos, oCmdEjecutar, lError)
            End If
        End If

    End Function

    ''' <summary>
    ''' Applies a payment as a balance in favour. dValorPago is ByRef: after a capital payment it
    ''' holds the amount left over, or 0 once the loan is marked TERMINADO. dSaldoFavorIn = -1 means
    ''' no incoming balance to compare. bAplicaSF means the payment is already included in
    ''' SaldoAFavor.
    ''' </summary>
    Private Function saldoAFavorEstandar(ByVal xParametros As Xml.XmlDocument, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean, ByVal dSaldoFavorIn As Decimal, ByRef xContabilidad As Xml.XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long, Optional ByVal bSigCuota As Boolean = False, Optional ByVal bPagCAnteriores As Boolean = False, Optional ByVal bEspecifico As Boolean = False)
        Dim loRNALorrinix As New FRNLorrinix(oPrstm.IdLorrinix)
        Dim Momento As String
        Dim FP As Date
        Dim lIddiocf, NumeroFila As Long
        Dim iI As Integer
        Dim xProducto As New Xml.XmlDocument
        ' Each of these ATRIBUTO nodes must exist, because InnerText on the Nothing returned for a
        ' missing node throws. FPG must also convert to a Date.
        FP = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim NDOC As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Dim TDOC As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        Dim IUEM As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim TDOCIUEMP As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sCorigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim sRef As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        Dim xPagos As New Xml.XmlDocument
        Dim xTrx As New Xml.XmlDocument
        Dim xParams As New Xml.XmlDocument
        Dim xParamsC As New Xml.XmlDocument
        Dim bcontinuar As Boolean = True
        ' These flags are requested while iI is still 0, before it is set from Cpagadas.
        Dim sFlagCXPCXC = oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, iI, False, True, True, False)
        Dim xFlagCXPCXC As New Xml.XmlDocument
        xFlagCXPCXC.LoadXml(sFlagCXPCXC)
        ' Processing stops (bcontinuar False) when the flags name a concept other than SF, or when
        ' they name SF with MODIFICASF set to false. A missing NOMBRE or MODIFICASF leaves
        ' processing enabled.
        If xFlagCXPCXC.SelectSingleNode("PARAMETROS/PARAMETRO") IsNot Nothing Then
            If xFlagCXPCXC.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']") Is Nothing OrElse xFlagCXPCXC.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']").InnerText.Trim.ToUpper = "SF" Then

            Else
                bcontinuar = False
            End If
            If xFlagCXPCXC.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']") Is Nothing OrElse xFlagCXPCXC.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']").InnerText.Trim.ToUpper <> "SF" OrElse xFlagCXPCXC.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='MODIFICASF']") Is Nothing OrElse CBool(xFlagCXPCXC.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='MODIFICASF']").InnerText) Then
            Else
                bcontinuar = False
            End If
        End If
        Dim dVrRetorno As Double = 0
        ' dNCF is a number of installments. Together with ValorCuotaTotal it sets how much balance
        ' must build up before it is applied to capital.
        Dim dNCF As Double = retomarValor("NOCUOTASFAVOR", xParametros, oCmdEjecutar, False, False, Nothing)
        If oPrstm.XProductoO Is Nothing Then
            xProducto = loRNALorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xProducto = oPrstm.XProductoO
        End If
        ' The Pagos and Trxs attributes of the product row are themselves XML documents and are
        ' parsed separately.
        xPagos.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xTrx.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
        Dim XParamsSrf = "<PARAMETROS>" &
                "<ATRIBUTO ID='FPG'>" & FP & "</ATRIBUTO>" &
                "<ATRIBUTO ID='VLR'>" & dValorPago.ToString & "</ATRIBUTO>" &
                "<ATRIBUTO ID='AMR'>" & "1" & "</ATRIBUTO>" &
                "<ATRIBUTO ID='AMRS'>" & "1" & "</ATRIBUTO>" &
                "<ATRIBUTO ID='REF'>" & "SALDOAFAVORA-" & sRef & "</ATRIBUTO>" &
          "</PARAMETROS>"
        xParamsC.LoadXml(XParamsSrf)
        ' From here on, iI is the count of paid installments and is passed as the installment
        ' index to every entry below.
        iI = oPrstm.PRSTMSSALDOS.Cpagadas
        ' With a zero payment and no non-zero HONORARIOS, nothing is posted and sEncabezado is
        ' left untouched.
        If dValorPago <> 0 OrElse (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") Is Nothing OrElse xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0")) Then

            oPrstm.oDetalle = New ADetalle
            Try
                ' Loans with no funder document use the PROPIO level-1 PAGO template, and the
                ' others use the FONDO template with METODO 1. If no template matches, the
                ' exception is swallowed and oDetalle keeps no transaction.
                If oPrstm.NDocFondeador = "" Then
                    xParams.LoadXml(xTrx.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='PROPIO' and @NIVEL='1'  ]").OuterXml)
                Else
                    xParams.LoadXml(xTrx.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='FONDO' and @METODO='" & 1 & "'  and @NIVEL='1'  ]").OuterXml)
                End If
                oPrstm.oDetalle.setTrx(xParams)
            Catch ex As Exception

            End Try
            ' Payments of 1000 or less, or any payment when the flags stopped processing, fall to
            ' the Else branch further down. The exception is a zero payment that carries non-zero
            ' HONORARIOS.
            If (dValorPago > 1000 And bcontinuar) OrElse (dValorPago = 0 AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0" And bcontinuar) Then

                'Nuevo proceso para imputacion SaldoAFavor/Capital
                Dim dSaldoFavor As Decimal
                ' Example: SaldoAFavor 300 and a payment of 2000 not yet applied gives 2300. With
                ' bAplicaSF the payment is already inside the 300.
                If Not bAplicaSF Then
                    dSaldoFavor = dValorPago + oPrstm.PRSTMSSALDOS.SaldoAFavor
                Else
                    dSaldoFavor = oPrstm.PRSTMSSALDOS.SaldoAFavor
                End If
                ' Example: dNCF 2 and ValorCuotaTotal 1000 set a threshold of 2000. A balance of
                ' 2300 then qualifies, provided capital remains, the loan is not TERMINADO and the
                ' PREABONO moment is valid.
                If dSaldoFavor > dNCF * oPrstm.ValorCuotaTotal AndAlso oPrstm.PRSTMSSALDOS.SaldoCapital > 0 AndAlso Not oPrstm.IdEstado.Trim.ToUpper = "TERMINADO" And validarMomento("PREABONO", xParametros, oCmdEjecutar, False, False, Nothing) Then
                    ' The amount applied never exceeds the capital. Example: a balance of 2300
                    ' against capital of 1500 applies 1500, leaves dVrRetorno at 800 and sets
                    ' capital to 0.
                    If dSaldoFavor >= oPrstm.PRSTMSSALDOS.SaldoCapital Then
                        dVrRetorno = dSaldoFavor - oPrstm.PRSTMSSALDOS.SaldoCapital
                        dSaldoFavor = oPrstm.PRSTMSSALDOS.SaldoCapital
                        oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                    Else
                        oPrstm.PRSTMSSALDOS.SaldoCapital -= dSaldoFavor
                    End If

                    ' The balance being applied is reintegrated. With bAplicaSF the payment amount
                    ' is used, otherwise the current SaldoAFavor.
                    If bAplicaSF Then
                        oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper(), oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    Else
                        oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper(), oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    End If
                    ' The balance is captured before the following reintegration so it can be
                    ' added back when the leftover payment is worked out below.
                    Dim dsdoaFav As Double = oPrstm.PRSTMSSALDOS.SaldoAFavor
                    oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper(), oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    ' Any capital left negative after the reintegrations becomes a new SF item for
                    ' its absolute value, and capital is then set to 0.
                    If oPrstm.PRSTMSSALDOS.SaldoCapital < 0 Then
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", -oPrstm.PRSTMSSALDOS.SaldoCapital, lIdiario, idEncabezado, sRef, iI, False, False, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                        oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                    End If

                    lIdiario = lIdiario
                    ' The result has the form "id-row", so it must contain a hyphen. The two parts
                    ' feed the header entry below.
                    Momento = loRNALorrinix.get_CtivoFondo("5003", oCmdEjecutar, lError)
                    lIddiocf = Momento.Split("-")(0)
                    NumeroFila = Momento.Split("-")(1)
                    ' idEncabezado counts the headers built in this run, and a value of 1 marks
                    ' the first one. Honorarios and FechaUltimoPago are recorded only then.
                    idEncabezado += 1

                    ' A "5003" header is posted for the applied amount, capital is credited and
                    ' KPAGADO is debited by the same value, so KPAGADO and its detail stay in
                    ' step.
                    oPrstm.oDetalle.addEValor(idEncabezado, "5003", dSaldoFavor, 0, iI, "ABONO A CAPITAL", lIdiario, oPrstm.IdPrestamo, NumeroFila, lIddiocf)
                    oPrstm.oDetalle.addValor("SaldoCapital", "CR", dSaldoFavor, "0", dSaldoFavor, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    oPrstm.PRSTMSSALDOS.KPAGADO += dSaldoFavor
                    oPrstm.oDetalle.addValor("KPAGADO", "DB", dSaldoFavor, "", dSaldoFavor, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                    ' Example: a payment of 2000, 1500 applied and a captured balance of 300 leave
                    ' 800. If the payment was smaller than the amount applied, the part of the
                    ' balance above capital (dVrRetorno) is returned instead.
                    If dValorPago >= dSaldoFavor Then
                        dValorPago = dValorPago - dSaldoFavor + dsdoaFav
                    Else
                        dValorPago = dVrRetorno
                    End If


                    ' Honorarios are recorded only on the first header, so repeated calls do not
                    ' duplicate them.
                    If (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0")) AndAlso idEncabezado = 1 Then
                        oPrstm.oDetalle.addValor("HONORARIOS", "DB", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, "", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    End If

                    ' The loan is terminated when capital plus SCAK falls within plus or minus
                    ' @VMINIMO. Example: with @VMINIMO 100, capital 0 and SCAK 50 terminate it.
                    ' Any leftover payment then becomes an SF item and dValorPago returns 0.
                    If oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK >= -CDec(retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) And oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK <= CDec(retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) Then
                        oPrstm.oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", oPrstm.IdEstado, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        oPrstm.IdEstado = "TERMINADO"
                        If dValorPago > 0 Then
                            oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, iI, True, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                            dValorPago = 0
                        End If
                    End If
                    'Se crea la variable en la clase prestamos para utilizar el ADetalle tradicional, el olspvs
                    oPrstm.oDetalle = oPrstm.oDetalle
                    ' The parameters are rebuilt with the leftover value and the ABONOCAPITAL
                    ' reference.
                    XParamsSrf = "<PARAMETROS>" &
                    "<ATRIBUTO ID='FPG'>" & FP & "</ATRIBUTO>" &
                    "<ATRIBUTO ID='VLR'>" & dValorPago.ToString & "</ATRIBUTO>" &
                    "<ATRIBUTO ID='AMR'>" & "1" & "</ATRIBUTO>" &
                    "<ATRIBUTO ID='AMRS'>" & "1" & "</ATRIBUTO>" &
                    "<ATRIBUTO ID='REF'>" & "ABONOCAPITAL" & "</ATRIBUTO>" &
                    "</PARAMETROS>"

                    xParamsC.LoadXml(XParamsSrf)
                    lIdiario = lIdiario
                    oPrstm.oDetalle = oPrstm.oDetalle
                    Momento = oPrstm.Descripcion & " ABONO A CAPITAL "
                    ' The previous FechaUltimoPago is kept in the detail as the old value before
                    ' the new payment date replaces it.
                    If idEncabezado = 1 Then
                        oPrstm.oDetalle.addValor("FechaUltimoPago", "ACTUALIZACION", FP, oPrstm.PRSTMSSALDOS.FechaUltimoPago, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        oPrstm.PRSTMSSALDOS.FechaUltimoPago = FP
                    End If

                    ' Processes movement "5003" with the detail accumulated above in
                    ' oPrstm.oDetalle.
                    oPrstm.procesar("5003", lIdiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                ElseIf dSaldoFavorIn <> -1 AndAlso dSaldoFavorIn <> oPrstm.PRSTMSSALDOS.SaldoAFavor Then
                    If Not bAplicaSF Then
                        agregarSaldoAFavorReferencia(sRef, loRNALorrinix, dValorPago, oCmdEjecutar, lError)
                        idEncabezado += 1
                        If (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0")) AndAlso idEncabezado = 1 Then
                            oPrstm.oDetalle.addValor("HONORARIOS", "DB", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, "", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        End If
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, iI, False, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    End If
                ElseIf ((bAplicaSF AndAlso Not (bAplicaSF And idEncabezado <> 0)) OrElse dValorPago <= 0 AndAlso (dValorPago <> 0 OrElse xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") Is Nothing OrElse xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim = "0" OrElse idEncabezado <> 0)) Then
                Else
                    ' The concept is updated only for payments not yet inside the balance, because
                    ' applied ones were counted when they first arrived.
                    If Not bAplicaSF Then
                        agregarSaldoAFavorReferencia(sRef, loRNALorrinix, dValorPago, oCmdEjecutar, lError)
                    End If

                    idEncabezado += 1
                    If (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0")) AndAlso idEncabezado = 1 Then
                        oPrstm.oDetalle.addValor("HONORARIOS", "DB", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, "", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    End If
                    ' For an applied payment after the first header, the SF item is reintegrated
                    ' and then regenerated against the previous header (idEncabezado - 1). On the
                    ' first header it is generated directly.
                    If bAplicaSF And idEncabezado <> 1 Then
                        oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    End If
                    If bAplicaSF And idEncabezado <> 1 Then
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado - 1, sRef, iI, False, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    ElseIf bAplicaSF And idEncabezado = 1 Then
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, iI, False, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    Else
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, iI, False, False, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    End If
                End If

            Else
                ' Small payments, or those stopped by the flags, take this path. A changed
                ' incoming balance with bAplicaSF records the concept and an SF item.
                If dSaldoFavorIn <> -1 AndAlso dSaldoFavorIn <> oPrstm.PRSTMSSALDOS.SaldoAFavor Then
                    If bAplicaSF Then
                        agregarSaldoAFavorReferencia(sRef, loRNALorrinix, dValorPago, oCmdEjecutar, lError)
                        idEncabezado += 1
                        If (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0")) AndAlso idEncabezado = 1 Then
                            oPrstm.oDetalle.addValor("HONORARIOS", "DB", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, "", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        End If
                        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, iI, False, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                    End If
                ElseIf (Not bAplicaSF) AndAlso dValorPago > 0 Then
                    agregarSaldoAFavorReferencia(sRef, loRNALorrinix, dValorPago, oCmdEjecutar, lError)
                    idEncabezado += 1
                    If (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") IsNot Nothing AndAlso (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0")) AndAlso idEncabezado = 1 Then
                        oPrstm.oDetalle.addValor("HONORARIOS", "DB", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, "", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    End If
                    oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRef, iI, False, False, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                End If
            End If

            'Se pasa del ADetalle tradicional al olspvs
            sEncabezado &= oPrstm.oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
        End If
    End Function


End Class
