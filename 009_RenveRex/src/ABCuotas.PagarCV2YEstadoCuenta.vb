' Classifies the instalments due on a loan as funder-owned or own-portfolio, and posts payments
' and account-statement headers for the loan held in the class field oPrstm. parcheAlta fills the
' shared HMTipoCuota map ("V" or "P" per instalment number) and returns the payment type and
' method through its ByRef arguments. pagarCEstadoCuenta and pagarCV2 each read the request
' attributes and the product's payment rules and transaction catalogue, then take the instalments
' due from the cached class field xAmortizacionT or fetch them. pagarCEstadoCuenta records a
' single "Estado de Cuenta" header. pagarCV2 posts each instalment that passes the rules and
' clears xAmortizacionT after a posting, so a later call fetches fresh data.
#Region "Imports"

Imports System.Xml
Imports System.Xml.XPath
Imports System.Data.SqlClient

Imports WE7EncCLV


Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices


#End Region


Partial Public Class ABCuotas

Implements MetodPago

    ''' <summary>
    ''' Splits the instalments in xAmortizacion between funder ("V") and own ("P") in HMTipoCuota,
    ''' and sets olsTipo/olsMetodo to match. An existing entry in HMTipoCuota is never overwritten,
    ''' so the first classification of an instalment number wins across calls.
    ''' </summary>
    Public Sub parcheAlta(ByVal xTRXs As XmlDocument, ByVal oRNegocio As FRNKatios, ByVal xAmortizacion As XmlDocument, _
                                                                   ByRef olsTipo As String, ByRef olsMetodo As String)

        Try

            ' The optional cutoff file lists, per loan CTIVO, the first instalment number that
            ' belongs to the funder; when it is absent, only the unconditional rules below apply.
            Dim xPagosVTAPEND As XmlDocument
            xPagosVTAPEND = New XmlDocument
            If IO.File.Exists("C:\Desarrollo\BD\VTAPEND.xml") Then
                xPagosVTAPEND.Load("C:\Desarrollo\BD\VTAPEND.xml")
            Else
                xPagosVTAPEND = Nothing
            End If
            ' Only a loan with both a funder document number and type is treated as funded.
            ' Otherwise every instalment is classified as own in the Else branch.
            If oPrstm.NDocFondeador <> "" And oPrstm.TDocFondeador <> "" Then
                If Not xPagosVTAPEND Is Nothing Then
                    If Not xPagosVTAPEND.SelectSingleNode("/RESPUESTA/PRESTAMO[@CTIVO='" & oPrstm.Ctivo & "']") Is Nothing Then


                        For Each oCuota As XmlNode In xAmortizacion.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")

                            Dim lNoCuota As Integer

                            lNoCuota = oCuota.Attributes("NoCuota").Value

                            ' The CUOTA text is compared numerically with the instalment number.
                            ' With CUOTA=5 and instalments 3 to 7, instalments 3 and 4 become "P"
                            ' and 5, 6 and 7 become "V".
                            If xPagosVTAPEND.SelectSingleNode("/RESPUESTA/PRESTAMO[@CTIVO='" & oPrstm.Ctivo & "']/@CUOTA").InnerText <= lNoCuota Then

                                If Not HMTipoCuota.ContainsKey(lNoCuota) Then
                                    HMTipoCuota.Add(lNoCuota, "V")
                                End If
                            Else
                                ' Setting PROPIO/0 here does not last, because the funded branch
                                ' later overwrites both values with FONDO and the funder's method.
                                olsTipo = "PROPIO"
                                olsMetodo = 0

                                If Not HMTipoCuota.ContainsKey(lNoCuota) Then
                                    HMTipoCuota.Add(lNoCuota, "P")
                                End If

                            End If

                        Next

                    End If
                End If

                ' Marks as "V" every instalment the cutoff step left unclassified, including every
                ' instalment when the file or the loan entry is missing. Those already marked "P"
                ' keep their mark.
                For Each oCuota As XmlNode In xAmortizacion.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")

                    Dim lNoCuota As Integer

                    lNoCuota = oCuota.Attributes("NoCuota").Value


                    If Not HMTipoCuota.ContainsKey(lNoCuota) Then
                        HMTipoCuota.Add(lNoCuota, "V")
                    End If

                Next

                ' The payment method comes from the funder's "FDMetodologiaPago" setting, looked
                ' up by its document number and type.
                olsMetodo = oRNegocio.getFondeadorPorValor(oPrstm.NDocFondeador, oPrstm.TDocFondeador, "FDMetodologiaPago")
                olsTipo = "FONDO"
            Else
                ' Without a funder, every instalment is own portfolio with method 0.
                For Each oCuota As XmlNode In xAmortizacion.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")

                    Dim lNoCuota As Integer

                    lNoCuota = oCuota.Attributes("NoCuota").Value

                    olsTipo = "PROPIO"
                    olsMetodo = 0

                    If Not HMTipoCuota.ContainsKey(lNoCuota) Then
                        HMTipoCuota.Add(lNoCuota, "P")
                    End If

                Next
            End If

        Catch ex As Exception
            ' Rethrows with the original stack, so a missing NoCuota attribute or a failed lookup
            ' reaches the caller unchanged.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Records one account-statement header for the loan and returns the instalments-due document.
    ''' A cached xAmortizacionT is reused, and a fetched one is cached for later calls.
    ''' </summary>
    Private Function pagarCEstadoCuenta(ByRef xParametros As XmlDocument, oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As XmlDocument Implements MetodPago.pagarCEstadoCuenta

        Dim oRNegocio As New FRNLorrinix(oPrstm.IdLorrinix)
        oRNegocio.OCPrestamo = oPrstm

        ' Every ATRIBUTO read below must be present in xParametros. A missing one raises a
        ' NullReferenceException before anything is posted.
        Dim dtFechaPago As DateTime = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

        Dim sNDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Dim sTDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        Dim sIUEmp As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim sTDocIDEmp As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sCorigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim sUrlStor As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='URLSTOR']").InnerText
        Dim bPostpago As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText
        Dim sDoc As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='XDOC']").InnerText

        Dim dtFechaAplicacion As DateTime = oPrstm.FechaInicial
        Dim oDetalle As New ADetalle
        Dim sCtivoFondo As String
        Dim lCentroCosto As Long
        Dim lCuenta As Long
        Dim sCodTransaccionFondo As String = ""
        Dim sNomTrans As String = ""
        Dim iNumerodeCuota As String = ""
        ' Header numbering restarts for each call, so the statement header always gets id 1.
        idEncabezado = 0

        Dim xProductoP As XmlDocument

        ' The product definition cached on the loan avoids a query. Otherwise it is loaded within
        ' the caller's command and transaction.
        If oPrstm.XProductoO Is Nothing Then
            xProductoP = oRNegocio.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xProductoP = oPrstm.XProductoO
        End If

        Dim xPagos As New XmlDocument
        Dim xTrxs As New XmlDocument

        'RECORRE Y CASTEA LOS PAGOS Y TRXS
        xPagos.LoadXml(xProductoP.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        ' The product row stores its payment rules and transaction catalogue as XML text in the
        ' "Pagos" and "Trxs" attributes, which are parsed into separate documents.
        xTrxs.LoadXml(xProductoP.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

        ' MTAMORA and NOCUOTASAFAVOR are required rules, while APLICASFCUOTA is optional and
        ' defaults to False.
        Dim sModo As String = xPagos.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
        Dim iNoCuotasaFavor As Integer = xPagos.DocumentElement.SelectSingleNode("Regla[@ID='NOCUOTASAFAVOR']").Attributes.GetNamedItem("Valor").Value
        Dim bAplicaSFCuota As Boolean = False
        If Not xPagos.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']") Is Nothing Then
            bAplicaSFCuota = xPagos.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']").Attributes.GetNamedItem("Valor").Value
        End If
        Dim dValorPagado As Decimal = -1
        Dim sFlags As String = "<FLAGS>"

        ' Copies every FLAG element into a standalone <FLAGS> fragment that is passed on to the
        ' payment query.
        For Each FLG As XmlNode In xParametros.DocumentElement.SelectNodes("ATRIBUTO[@ID='FLAGS']/FLAG")
            sFlags += FLG.OuterXml
        Next

        sFlags += "</FLAGS>"

        Dim glob As Globales = Globales.GetInstance
        ' The ASFCUOTA flag must be present. Its APLICA text is converted to Boolean, and when
        ' true the loan's credit balance (SaldoAFavor) is used as the payment amount.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value Then
            Trace.we7Trace.GetInstance().escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            bAplicaSFCuota = True
            dValorPago = oPrstm.PRSTMSSALDOS.SaldoAFavor
        Else
            bAplicaSFCuota = False
        End If

        Dim dtproxpag As DateTime = oPrstm.FechaInicial
        Dim iCuotaspagadas As Integer = 0
        If oPrstm.PRSTMSSALDOS.SCActual <> 0 Then iCuotaspagadas = oPrstm.PRSTMSSALDOS.Cpagadas

        Dim xRespCuotas As New XmlDocument
        If xAmortizacionT Is Nothing Then

            ' Fetches the instalments due only when nothing is cached, and caches the answer in
            ' xAmortizacionT.
            xRespCuotas = oRNegocio.get_OPrestamoPagoTrx(sTDocAct, sNDocAct, sUrlStor, sDoc, xParametros.OuterXml, oCmdEjecutar, lError, Nothing, sFlags, False)
            xAmortizacionT = xRespCuotas
        Else
            xRespCuotas = xAmortizacionT
        End If
        idEncabezado += 1
        ' A header is written only when at least one instalment is due. An empty CUOTAAPAGAR
        ' writes nothing, but the document is still returned.
        If xRespCuotas.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then


            ' The fund code comes back as "cost centre-account". For example, "12-3456" gives
            ' lCentroCosto 12 and lCuenta 3456, and any other shape fails the split or the Long
            ' conversion.
            sCtivoFondo = oRNegocio.get_CtivoFondo("5012", oCmdEjecutar, lError)
            lCentroCosto = sCtivoFondo.Split("-")(0)
            lCuenta = sCtivoFondo.Split("-")(1)

            ' The header carries zero amounts and the count of instalments already paid.
            oPrstm.oDetalle.addEValor(idEncabezado, "5012", 0, 0, oPrstm.PRSTMSSALDOS.Cpagadas, "Estado de Cuenta", lIdiario, oPrstm.IdPrestamo, lCuenta, lCentroCosto)
            ' Persists the header XML built by oDetalle inside the same command, so it belongs to
            ' the caller's transaction.
            oRNegocio.EncabezadoPrstms_add(oPrstm.oDetalle.getXMLEncabezado.OuterXml, oPrstm.IdPrestamo, oCmdEjecutar, lError)

        End If

        Return xAmortizacionT

    End Function

    ''' <summary>
    ''' Applies the payment amount in dValorPago to the instalments due. It chooses the accounting
    ''' transaction, posts each instalment that passes validarReglas, and updates the loan balances.
    ''' bPagaCuotaCompleta is reported as True, and the return value is always an empty document.
    ''' </summary>
    Private Function pagarCV2(ByVal xParametros As XmlDocument, ByVal sTipo As String, ByRef dValorPago As Decimal, ByRef bPagaCuotaCompleta As Boolean, oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As XmlDocument

        Dim oRNegocio As New FRNLorrinix(oPrstm.IdLorrinix)
        oRNegocio.OCPrestamo = oPrstm

        Dim dtFechaPago As DateTime = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

        Dim sNDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Dim sTDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        Dim sIUEmp As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim sTDocIDEmp As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sCorigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim sUrlStor As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='URLSTOR']").InnerText
        Dim bPostpago As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText
        Dim xRespuesta As XmlDocument
        Dim sDoc As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='XDOC']").InnerText

        Dim oDetalle As New ADetalle
        Dim sDescripcion As String = ""
        Dim sNomTrans As String = ""
        Dim sNumeroCuota As String = ""
        Dim lIdiarioAux As Long

        Dim xProductoP As XmlDocument

        If oPrstm.XProductoO Is Nothing Then
            xProductoP = oRNegocio.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xProductoP = oPrstm.XProductoO
        End If

        Dim xPagos As New XmlDocument
        Dim xTrxs As New XmlDocument

        'RECORRE Y CASTEA LOS PAGOS Y TRXS
        xPagos.LoadXml(xProductoP.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xTrxs.LoadXml(xProductoP.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

        Dim sModo As String = xPagos.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
        Dim iNoCuotasaFavor As Integer = xPagos.DocumentElement.SelectSingleNode("Regla[@ID='NOCUOTASAFAVOR']").Attributes.GetNamedItem("Valor").Value
        Dim bAplicaSFCuota As Boolean = False
        If Not xPagos.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']") Is Nothing Then
            bAplicaSFCuota = xPagos.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']").Attributes.GetNamedItem("Valor").Value
        End If
        Dim dValorPagado As Decimal = -1

        ' The instalment-type configuration defaults to "VENTAS" when the business object returns
        ' an empty string.
        Dim sConfTipoCuota As String = "VENTAS"
        If oRNegocio.getConfiguracionCargueTipoCuota() <> "" Then sConfTipoCuota = oRNegocio.getConfiguracionCargueTipoCuota()

        Dim sFlags As String = "<FLAGS>"

        For Each FLG As XmlNode In xParametros.DocumentElement.SelectNodes("ATRIBUTO[@ID='FLAGS']/FLAG")
            sFlags += FLG.OuterXml
        Next

        sFlags += "</FLAGS>"

        Dim glob As Globales = Globales.GetInstance
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value Then
            Trace.we7Trace.GetInstance().escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            bAplicaSFCuota = True
            dValorPago = oPrstm.PRSTMSSALDOS.SaldoAFavor
        Else
            bAplicaSFCuota = False
        End If

        ' Always reported as True. The loop below sets it again only when a transaction is found.
        bPagaCuotaCompleta = True
        Dim iCuotaspagadas As Integer = 0
        If oPrstm.PRSTMSSALDOS.SCActual <> 0 Then iCuotaspagadas = oPrstm.PRSTMSSALDOS.Cpagadas

        ' A zero or negative amount skips all processing, and the method returns an empty
        ' document.
        If dValorPago > 0 Then

            Dim xRespCuotas As New XmlDocument
            If xAmortizacionT Is Nothing Then
                ' Uses cuotaAPagar rather than the statement query, and caches the result in
                ' xAmortizacionT until a posting clears it.
                xRespCuotas = oRNegocio.cuotaAPagar(sTDocAct, sNDocAct, sUrlStor, sDoc, xParametros.OuterXml, oCmdEjecutar, lError, Nothing, sFlags)
                xAmortizacionT = xRespCuotas
            Else
                xRespCuotas = xAmortizacionT
            End If

            If xRespCuotas.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then

                ' The transaction lookups below filter on lsTipo and lsMetodo as they stand after
                ' this call.
                validarTipoCuotas(xRespCuotas, lsTipo, lsMetodo, sConfTipoCuota)

                Dim xTrxPago As XmlNode

                ' The collection branch applies only when there is exactly one Pago and its Accion
                ' equals "@CRECAUDO", ignoring case. Any other shape uses the level-based lookup.
                If xParametros.DocumentElement.SelectNodes("Pagos/Pago").Count = 1 AndAlso Not xParametros.DocumentElement.SelectNodes("Pagos/Pago")(0).Attributes.GetNamedItem("Accion") Is Nothing AndAlso xParametros.DocumentElement.SelectNodes("Pagos/Pago")(0).Attributes.GetNamedItem("Accion").Value.ToUpper().Equals("@CRECAUDO") Then

                    Dim sCuenta As String = xParametros.DocumentElement.SelectNodes("Pagos/Pago")(0).Attributes.GetNamedItem("Cuenta").Value
                    Dim sTipoPago As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TIPOPAGO']").InnerText
                    ' The collecting company comes from the KAsociada of the account receiving the
                    ' payment. The originating company comes from the product row.
                    Dim sEmpRecauda As String = oRNegocio.get_CuentaId(sCuenta).SelectSingleNode("RESPUESTA/Cuentas").Attributes("KAsociada").Value
                    Dim sEmpOriginadora As String = xProductoP.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("KAsociada").Value.Trim()

                    ' A fund payment uses type FONDO, and any other payment uses the originating
                    ' company as the type. Method 3 is used in both cases.
                    If sTipoPago = "FONDO" Then
                        lsTipo = "FONDO"
                        lsMetodo = "3"
                    Else
                        lsTipo = sEmpOriginadora
                        lsMetodo = "3"
                    End If

                    Dim sKAsociada As String = xProductoP.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("KAsociada").Value.Trim()

                    ' The match must also agree on the originating and collecting companies, and
                    ' must have NIVEL '*'.
                    xTrxPago = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='" & lsTipo & "' and @METODO='" & lsMetodo & "' and @NIVEL='*' and @EMPORIGINADORA='" & sEmpOriginadora & "' and  @EMPRECAUDA='" & sEmpRecauda & "' ]")
                Else
                    ' Several instalments due select the generic NIVEL '*' transaction, and
                    ' exactly one selects NIVEL '1'.
                    If xRespCuotas.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 1 Then
                        xTrxPago = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='" & lsTipo & "' and @METODO='" & lsMetodo & "' and @NIVEL='*' ]")
                    Else
                        xTrxPago = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='" & lsTipo & "' and @METODO='" & lsMetodo & "' and @NIVEL='1'  ]")
                    End If
                End If

                ' If no transaction matches, nothing is posted, updEstadoTRX is not called, and
                ' the empty document is still returned.
                If Not xTrxPago Is Nothing Then

                    lIdiarioAux = lIdiario
                    Dim xContabilidad As New XmlDocument
                    Dim iCpagadas As Integer = oPrstm.PRSTMSSALDOS.Cpagadas
                    Dim iCuotaInicial As Integer = oPrstm.PRSTMSSALDOS.Cpagadas
                    bPagaCuotaCompleta = True

                    ' Each instalment gets a fresh ADetalle, so the lines of one posting never mix
                    ' with those of the next.
                    For Each oCuota As XmlNode In xRespCuotas.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes

                        oPrstm.oDetalle = New ADetalle
                        Dim bPagada As Boolean = False
                        Dim sObservacion As String = ""
                        Dim iEstado As Integer = oCuota.Attributes.GetNamedItem("Estado").Value

                        ' And is not short-circuiting, so validarReglas runs even when the amount
                        ' has already reached zero. Because the amount is rechecked for each
                        ' instalment, the remaining instalments are skipped once it is no longer
                        ' positive.
                        If validarReglas(oCuota, bAplicaSFCuota, bPostpago, dValorPago, sTipo, oCmdEjecutar) And dValorPago > 0 Then

                            Dim dValorCuota As Decimal = dValorPago
                            ' Records the payment as a percentage of the full instalment value.
                            ' For example, paying 150 against a total of 300 stores 50.
                            oPrstm.PIncorporacion = dValorPago / oPrstm.ValorCuotaTotal * 100
                            Dim xConceptos As New XmlDocument

                            oPrstm.oDetalle.addValor("Total", "ACTUALIZACION", dValorCuota, "", CInt(oCuota.Attributes.GetNamedItem("NoCuota").Value), oCuota.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")

                            ' An instalment in state 5 is posted without raising the paid count or
                            ' reducing capital. Any other state adds 1 to the paid count and
                            ' credits its Capital against SaldoCapital.
                            If iEstado <> 5 Then
                                iCpagadas += 1
                                oPrstm.oDetalle.addValor("CPagadas", "DB", 1, "", CInt(oCuota.Attributes.GetNamedItem("NoCuota").Value), oCuota.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                                oPrstm.PRSTMSSALDOS.SaldoCapital -= CDec(oCuota.Attributes.GetNamedItem("Capital").Value)
                                oPrstm.oDetalle.addValor("SaldoCapital", "CR", CDec(oCuota.Attributes.GetNamedItem("Capital").Value), "", CInt(oCuota.Attributes.GetNamedItem("NoCuota").Value), oCuota.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                            End If

                            Dim dSaldoConceptos As Decimal = Nothing
                            For Each oConcepto As XmlNode In xConceptos.SelectNodes("CONCEPTOS/CONCEPTO")
                                dSaldoConceptos += oConcepto.Attributes("SC").Value
                            Next

                            lIdiarioAux = lIdiario
                            Dim sReferencia As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
                            ' Each posted instalment gets the next header id, continuing the
                            ' class-level counter.
                            idEncabezado += 1
                            oPrstm.oDetalle.addEValor(idEncabezado, "PAGO", dValorCuota, dValorPago, CInt(oCuota.Attributes.GetNamedItem("NoCuota").Value), sReferencia, lIdiarioAux, oPrstm.IdPrestamo, 0, idEncabezado)

                            ' A current-balance debit line is added only when capital plus
                            ' interest plus concepts is positive. The balance itself is always set
                            ' to that sum.
                            If oPrstm.PRSTMSSALDOS.SCAK + oPrstm.PRSTMSSALDOS.SCAI + dSaldoConceptos > 0 Then oPrstm.oDetalle.addValor("SCActual", "DB", oPrstm.PRSTMSSALDOS.SCAK + oPrstm.PRSTMSSALDOS.SCAI + dSaldoConceptos, oPrstm.PRSTMSSALDOS.SCActual, oPrstm.PRSTMSSALDOS.SCAK + oPrstm.PRSTMSSALDOS.SCAI + dSaldoConceptos, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            oPrstm.PRSTMSSALDOS.SCActual = oPrstm.PRSTMSSALDOS.SCAK + oPrstm.PRSTMSSALDOS.SCAI + dSaldoConceptos
                            oPrstm.PRSTMSSALDOS.Cpagadas = iCpagadas
                            oPrstm.PRSTMSSALDOS.FechaUltimoPago = dtFechaPago

                            sDescripcion = sNomTrans & " CUOTA " & oCuota.Attributes.GetNamedItem("NoCuota").Value & oPrstm.Nombre
                            ' Posts the instalment with transaction "0803" under the original
                            ' diary id. Its accounting header is then appended to sEncabezado.
                            oPrstm.procesar("0803", lIdiarioAux, oCmdEjecutar, lError, True, True, xConceptos.OuterXml, "", Nothing, False)
                            sEncabezado += oPrstm.oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
                            ' Clearing the detail and the cached instalments means the next call
                            ' fetches the instalments due again, after this posting.
                            oPrstm.oDetalle.clear()
                            xAmortizacionT = Nothing

                        End If

                    Next

                    Dim sMsjEstado As String = Nothing
                    ' Updates the transaction state once for the loan after all instalments are
                    ' processed.
                    oRNegocio.updEstadoTRX(oCmdEjecutar, oPrstm.IdLorrinix, oPrstm.IdPrestamo, lError, sMsjEstado)

                End If

            End If

        End If

        xRespuesta = New XmlDocument
        Return xRespuesta

    End Function

End Class
