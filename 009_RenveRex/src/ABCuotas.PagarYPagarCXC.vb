' Applies a loan payment to its receivable accounts and builds the journal XML that records it.
' pagarCXC walks the CXC/CUENTA entries passed in the parameters and handles each one in turn.
' Capital lowers the capital balance directly. Concepts listed in the product's PagoCuota setup
' become CONCEPTO lines, and every other account generates CXP/CXC entries. The remaining amount
' is then posted as a 5001 header. pagar picks a PRE, DURANTE or POST stage and tags the journal
' with an accounting type and method. Both methods share oPrstm, sEncabezado and the payment
' flags, and both finish by wrapping sEncabezado in DIARIO/TIPOTRX and passing it to
' totalizarCuotas.
Imports System.Xml.XPath
Imports System.Data.SqlClient
Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' Every ATRIBUTO lookup below reads InnerText directly. If a node is missing, the call throws
    ''' before anything is posted, and lError is only set by the called posting routines.
    ''' </summary>
    Public Function pagarCXC(ByRef xParametros As System.Xml.XmlDocument, _
                             ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As System.Xml.XmlDocument Implements MetodPago.pagarCXC
        Dim sAtributosD As String
        Dim sDiario As String

        Trace.we7Trace.GetInstance.escribir(enumTipoMensaje.Informacion, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Entro")

        Dim dFechaPago As Date = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)

        Trace.we7Trace.GetInstance.escribir(enumTipoMensaje.Informacion, "Libranza " + CStr(oPrstm.Ctivo) + " Pago Fecha " + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, "Pago")

        Dim sCXC As String
        Dim sNombre As String
        Dim sSigla As String
        Dim sSiglaCuenta As String
        Dim iValorPago As Decimal
        Dim iSaldo As Decimal
        Dim oDetalle As ADetalle
        Dim sRef As String
        Dim sDocumentoActual As String
        Dim sTipoDocActual As String
        Dim sDocumento As String
        Dim sTipoDoc As String
        Dim xAplicaciones As System.Xml.XmlDocument
        Dim oFrnLorrinix As New FRNLorrinix(oPrstm.IdLorrinix)
        Dim iPagadoL As Decimal
        Dim iSCL As Decimal
        Dim iTotalL As Decimal
        Dim sConceptos As String
        Dim sTrxCxC As String
        Dim xConceptosxfondo As System.Xml.XmlDocument
        Dim xDiario As System.Xml.XmlDocument
        Dim xPagoCuotas As System.Xml.XmlDocument
        Dim xProcesamientoHist As System.Xml.XmlDocument
        Dim xProductoO As System.Xml.XmlDocument
        Dim xDiarioD As New System.Xml.XmlDocument
        sDocumentoActual = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        sTipoDocActual = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        sDocumento = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        sTipoDoc = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sCorigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim sPuntoVenta As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='URLSTOR']").InnerText
        ' CBool accepts "True", "False" or numeric text. Any other text raises
        ' InvalidCastException.
        Dim bPostpac As Boolean = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText)
        Dim sListaDocumentosCxc As String
        sListaDocumentosCxc = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='XDOC']").InnerText
        sRef = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        Dim spcxc As String
        ' The OuterXml of the CXC element is kept, so in xPcxcAcumulado it becomes the document
        ' root. That is why the loop below selects "CXC/CUENTA" from the document.
        spcxc = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']/CXC").OuterXml

        Dim dUltimoPago As Date

        dUltimoPago = oPrstm.FechaInicial


        oDetalle = New ADetalle

        Dim xListaDocumento As String
        Dim sBanco As String

        sCXC = ""
        xListaDocumento = ""
        sSigla = ""
        sBanco = ""

        xProcesamientoHist = New System.Xml.XmlDocument
        Dim xProcesamientoWork As New System.Xml.XmlDocument
        xAplicaciones = New System.Xml.XmlDocument

        iPagadoL = 0
        iSCL = 0
        iTotalL = 0
        sNombre = ""
        sSiglaCuenta = ""
        iValorPago = 0
        iSaldo = 0

        xPagoCuotas = New System.Xml.XmlDocument
        sConceptos = "<CONCEPTOS>"
        xConceptosxfondo = New System.Xml.XmlDocument

        ' Resets class-level state left by an earlier payment on this instance. Because
        ' idEncabezado starts at 0, the 5001 header created below gets id 1.
        bPago = False
        gdValorPago = -1
        idEncabezado = 0
        bPrincipal = True
        xAmortizacionT = Nothing

        Dim xPcxcAcumulado As System.Xml.XmlDocument
        Dim ex As Exception
        Dim icontrol As Long
        Dim ILibranza As Long
        Dim lDiarioCxc As Long

        ' Reuses the product configuration cached on oPrstm when there is one. Otherwise it is
        ' fetched through the same command, so it is read within the caller's connection.
        If oPrstm.XProductoO Is Nothing Then
            xProductoO = oFrnLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xProductoO = oPrstm.XProductoO
        End If

        ' The product row carries three embedded XML strings in the attributes Pagos, Trxs and
        ' PagoCuota, and each is parsed into its own document. A missing row or attribute throws
        ' here.
        xProcesamientoHist.LoadXml(xProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xProcesamientoWork.LoadXml(xProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
        xPagoCuotas.LoadXml(xProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoCuota").Value)

        ' Holds the loan's per-concept balances (PAGADO, SC, TOTAL), which are matched below on
        ' NOMBRE and SIGLA.
        xConceptosxfondo = oFrnLorrinix.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)
        oPrstm.oDetalle = New ADetalle
        xPcxcAcumulado = New System.Xml.XmlDocument
        xPcxcAcumulado.LoadXml(spcxc)

        ' dValorPago holds the unapplied payment. After each account is handled, its PAGO is
        ' subtracted from it.
        dValorPago = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        For Each xCuenta As System.Xml.XmlNode In xPcxcAcumulado.SelectNodes("CXC/CUENTA")
            sNombre = xCuenta.Attributes("NOMBRE").Value
            sSiglaCuenta = xCuenta.Attributes("SIGLA").Value
            iValorPago = CDec(xCuenta.Attributes("PAGO").Value)
            iSaldo = CDec(xCuenta.Attributes("NSALDO").Value)
            ' An account is handled only while the remainder is still positive, and the test uses
            ' the remainder before subtraction. Example: VLR 100 with PAGO 60 then 50 handles both
            ' accounts and leaves dValorPago at -10.
            If dValorPago > 0 And iValorPago > 0 Then

                Select Case sNombre.ToUpper.Trim
                    Case "CAPITAL"
                        ' Capital is only touched when a balance exists, and the credit is capped
                        ' at that balance. Example: IMTOTAL 500 with PAGO 700 credits 500 and sets
                        ' it to 0. With PAGO 200 it credits 200 and leaves 300.
                        If oPrstm.PRSTMSSALDOS.IMTOTAL > 0 Then
                            If iValorPago >= oPrstm.PRSTMSSALDOS.IMTOTAL Then
                                oPrstm.oDetalle.addValor("IMTOTAL", "CR", oPrstm.PRSTMSSALDOS.IMTOTAL, oPrstm.PRSTMSSALDOS.IMTOTAL, oPrstm.PRSTMSSALDOS.IMTOTAL, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                oPrstm.PRSTMSSALDOS.IMTOTAL = 0
                            Else
                                'el ABONO NO CANCELA TODO EL SALDO
                                oPrstm.oDetalle.addValor("IMTOTAL", "CR", iValorPago, oPrstm.PRSTMSSALDOS.IMTOTAL, iValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")


                                oPrstm.PRSTMSSALDOS.IMTOTAL -= iValorPago

                            End If
                        End If

                    Case Else
                        ' Accounts configured in PagoCuota only add a CONCEPTO line to sConceptos.
                        ' An account that is not configured goes through GenCXPCXC instead, and a
                        ' configured account with no matching concept balance adds nothing.
                        If Not xPagoCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & sNombre & "' and @SIGLA='" & sSiglaCuenta & "']") Is Nothing Then
                            Dim xConceptosFondo As Xml.XmlNode
                            xConceptosFondo = xConceptosxfondo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & sNombre & "' and @SIGLA='" & sSiglaCuenta & "']")
                            If Not xConceptosFondo Is Nothing Then
                                iPagadoL = CDec(xConceptosFondo.Attributes("PAGADO").Value)
                                iSCL = CDec(xConceptosFondo.Attributes("SC").Value)
                                iTotalL = CDec(xConceptosFondo.Attributes("TOTAL").Value)
                            ' The new TOTAL never goes below zero, while SC and PAGADO are copied
                            ' unchanged. Example: TOTAL 80 with PAGO 100 gives 0, and TOTAL 80
                            ' with PAGO 30 gives 50.
                            If iValorPago >= iTotalL Then
                                sConceptos = sConceptos & "<CONCEPTO NOMBRE=""" & xConceptosFondo.Attributes("NOMBRE").Value & """ SIGLA=""" & xConceptosFondo.Attributes("SIGLA").Value & """ SC=""" & iSCL & """ PAGADO=""" & iPagadoL & """ TOTAL=""" & 0 & """  />"
                            Else
                                sConceptos = sConceptos & "<CONCEPTO NOMBRE=""" & xConceptosFondo.Attributes("NOMBRE").Value & """ SIGLA=""" & xConceptosFondo.Attributes("SIGLA").Value & """ SC=""" & iSCL & """ PAGADO=""" & iPagadoL & """ TOTAL=""" & (iTotalL - iValorPago) & """  />"
                            End If
                            End If
                        Else
                            ' "CXC" is removed from the account name before the flags are built.
                            ' The resulting detail entries go into oPrstm.oDetalle, and errors
                            ' come back through lError.
                            oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC(sNombre.Replace("CXC", ""), iValorPago, sSigla, "1", sRef, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, True, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, True)
                        End If
                End Select
                dValorPago -= iValorPago
            End If
        Next
        icontrol = lIdiario
        sConceptos += "</CONCEPTOS>"
        ' This parse only tests the built text, and a failure is swallowed. procesar below
        ' receives the sConceptos string itself.
        Try
            xConceptosxfondo.LoadXml(sConceptos)
        Catch ex
        End Try
        ' The returned text is split on "-" into two numbers: the first becomes ILibranza and the
        ' second the diario id. Example: "12-345" gives 12 and 345. Text without a hyphen throws
        ' at the second split.
        sTrxCxC = oFrnLorrinix.get_CtivoFondo("5001", oCmdEjecutar, lError)


        ILibranza = CLng(sTrxCxC.Split("-")(0))
        lDiarioCxc = CLng(sTrxCxC.Split("-")(1))
        bPago = True
        idEncabezado += 1
        ' The 5001 header carries whatever is left of the payment after all accounts were handled,
        ' not the original VLR.
        oPrstm.oDetalle.addEValor(CStr(idEncabezado), "5001", CStr(dValorPago), 0, oPrstm.PRSTMSSALDOS.Cpagadas, sRef, CStr(icontrol), oPrstm.IdPrestamo, CStr(lDiarioCxc), ILibranza)
        ' icontrol equals the caller's lIdiario, so the processed transaction is tied to that
        ' journal.
        oPrstm.procesar("5001", icontrol, oCmdEjecutar, lError, True, True, sConceptos, "", Nothing, False)
        ' The header XML is appended to the shared sEncabezado. Neither method here clears it
        ' first, so any earlier content stays in front.
        sEncabezado += (oPrstm.oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml)

        xDiario = oFrnLorrinix.get_DetalleDiario(CStr(lIdiario), oCmdEjecutar)

        If Not xDiario Is Nothing Then
            If Not xDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes Is Nothing Then

                ' IDDIARIO is skipped because it is written explicitly on the DIARIO element. The
                ' other attributes are copied with &, <, > and ' escaped so they fit in the
                ' single-quoted attribute text.
                For Each atributo As System.Xml.XmlAttribute In xDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                    If atributo.Name.ToUpper.Trim <> "IDDIARIO" Then sAtributosD += " " & atributo.Name & "='" & atributo.Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;") & "'"
                Next
            End If
        End If

        ' IDDIARIO is written with double quotes, and the copied attributes use single quotes.
        ' That is why apostrophes in their values were escaped.
        sDiario += "<DIARIO IDDIARIO=""" & lIdiario & """" & sAtributosD & ">"
        sDiario += "<TIPOTRX MOTOR='PRESTAMOS'>"
        sDiario += sEncabezado
        sDiario += "</TIPOTRX>"
        sDiario += "</DIARIO>"

        ' If sEncabezado is not well-formed XML, the whole journal fails to load and the method
        ' throws.
        xDiarioD.LoadXml(sDiario)
        ' totalizarCuotas receives the assembled journal, and its result is what the caller gets.
        Return totalizarCuotas(xDiarioD, oFrnLorrinix)
    End Function

    ''' <summary>
    ''' Reads the MetodologiaCont attribute from the quota methodology document. Any failure,
    ''' including a missing node, returns 1, which becomes the string "1".
    ''' </summary>
    Private Function getMetodoContabilidad(oPrstm As PRSTSM) As String
        Dim MetodologiaCont As String
        Try
            Dim xCuota As New System.Xml.XmlDocument
            Dim oFrnLorrinix As New FRNLorrinix(oPrstm.IdLorrinix)
            xCuota = oFrnLorrinix.getMetodologiaCuota(oPrstm)

            MetodologiaCont = xCuota.SelectSingleNode("/RESPUESTA/VD/@MetodologiaCont").InnerText
            Return MetodologiaCont
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Returns "PROPIO" unless both of these hold: the origin account has a Categoria, and the
    ''' product's xAPLPago table has a CUENTA with that CATEGORIA. In that case the TIPO of that
    ''' entry is returned.
    ''' </summary>
    Private Function getTipoContabilidad(ByVal sCuentaOrigen As String, ByVal oCmdEjecutar As SqlCommand)
        Dim oFrnLorrinix As New FRNLorrinix(oPrstm.IdLorrinix)
        Dim xAplicaciones As System.Xml.XmlDocument
        Dim xProducto As New System.Xml.XmlDocument
        Dim xcuentaTipo As System.Xml.XmlDocument
        Dim sCategoria As String
        Dim sTipoContabilidad As String

        xAplicaciones = New System.Xml.XmlDocument
        xcuentaTipo = New System.Xml.XmlDocument

        sCategoria = ""
        sTipoContabilidad = "PROPIO"

        ' get_CuentaId is called without oCmdEjecutar, so it does not receive the caller's
        ' command.
        xcuentaTipo = oFrnLorrinix.get_CuentaId(sCuentaOrigen)


        If Not xcuentaTipo.SelectSingleNode("RESPUESTA/Cuentas") Is Nothing Then
            If Not xcuentaTipo.SelectSingleNode("RESPUESTA/Cuentas").Attributes("Categoria") Is Nothing Then
                sCategoria = xcuentaTipo.SelectSingleNode("RESPUESTA/Cuentas").Attributes("Categoria").Value
            End If
        End If


        If oPrstm.XProductoO Is Nothing Then
            xProducto = oFrnLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)

        Else
            xProducto = oPrstm.XProductoO


        End If

        ' A product without xAPLPago sets xAplicaciones to Nothing, which keeps the default type.
        If Not xProducto.SelectSingleNode("/RESPUESTA/row/@xAPLPago") Is Nothing Then
            xAplicaciones.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row/@xAPLPago").InnerText)
        Else
            xAplicaciones = Nothing
        End If

        If Not xAplicaciones Is Nothing AndAlso sCategoria.Trim <> "" Then
            If Not xAplicaciones.SelectSingleNode("PAGOS/CUENTAS/CUENTA[@CATEGORIA='" & sCategoria.Trim & "']") Is Nothing Then
                sTipoContabilidad = xAplicaciones.SelectSingleNode("PAGOS/CUENTAS/CUENTA[@CATEGORIA='" & sCategoria.Trim & "']").Attributes("TIPO").Value
            End If
        End If
        Return sTipoContabilidad
    End Function

    ''' <summary>
    ''' Chooses one payment stage, then rebuilds the response as the journal for lIdiario from
    ''' whatever the stage appended to sEncabezado.
    ''' </summary>
    Public Function pagar(ByRef xParametros As System.Xml.XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As System.Xml.XmlDocument Implements MetodPago.pagar
        Dim dUltimoPago As Date

        Trace.we7Trace.GetInstance.escribir(enumTipoMensaje.Informacion, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Entro")

        ' FPG text is converted to a Date implicitly, using the current culture.
        dUltimoPago = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

        Trace.we7Trace.GetInstance.escribir(enumTipoMensaje.Informacion, "Libranza " + CStr(oPrstm.Ctivo) + " Pago Fecha " + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, "Pago")
        bPago = False
        gdValorPago = -1
        idEncabezado = 0
        ' A caller can pass IDENCABEZADO to continue an existing header sequence instead of
        ' starting from 0.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDENCABEZADO']") Is Nothing Then
            idEncabezado = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDENCABEZADO']").InnerText
        End If
        bPrincipal = True
        xAmortizacionT = Nothing
        Dim xReturn As System.Xml.XmlDocument
        Dim xDetalleDiario As System.Xml.XmlDocument
        Dim sAtributosD As String
        Dim sDiario As String


        Dim oFrnLorrinix As New FRNLorrinix(oPrstm.IdLorrinix)

        xReturn = New System.Xml.XmlDocument
        ' The order decides the stage. PRE needs the payment date on or before FechaInicial and a
        ' passing PRE check. Otherwise, a loan whose capital and SCActual both round to 0 goes to
        ' post without any check. DURANTE is tried before POST.
        If dUltimoPago <= oPrstm.FechaInicial AndAlso validarMomento("PRE", xParametros, oCmdEjecutar) Then
            xReturn = pre(xParametros, oCmdEjecutar, lError, lIdiario)
        ElseIf (Math.Round(oPrstm.PRSTMSSALDOS.SaldoCapital, 0) = 0 AndAlso Math.Round(Decimal.Parse(oPrstm.PRSTMSSALDOS.SCActual), 0) = 0) Then
            xReturn = post(xParametros, oCmdEjecutar, lError, lIdiario)
        ElseIf validarMomento("DURANTE", xParametros, oCmdEjecutar) Then
            xReturn = durante(xParametros, oCmdEjecutar, lError, lIdiario)
        ElseIf validarMomento("POST", xParametros, oCmdEjecutar) Then
            xReturn = post(xParametros, oCmdEjecutar, lError, lIdiario)
        End If

        ' Guarantees a RESPUESTA root even if the stage returned nothing or an empty document.
        If xReturn Is Nothing Then
            xReturn = New System.Xml.XmlDocument
            xReturn.LoadXml("<RESPUESTA></RESPUESTA>")
        End If

        If xReturn.OuterXml = "" Then
            xReturn.LoadXml("<RESPUESTA></RESPUESTA>")
        End If
        ' Cleared again after the stage so the amortization table is not kept between calls.
        xAmortizacionT = Nothing

        xDetalleDiario = oFrnLorrinix.get_DetalleDiario(CStr(lIdiario), oCmdEjecutar)

        If Not xDetalleDiario Is Nothing Then
            If Not xDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes Is Nothing Then
                ' Copies the stored journal's attributes except IDDIARIO, with &, <, > and '
                ' escaped for the single-quoted attribute text.
                For Each atributo As System.Xml.XmlAttribute In xDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                    If atributo.Name.ToUpper.Trim <> "IDDIARIO" Then sAtributosD += " " & atributo.Name & "='" & atributo.Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;") & "'"
                Next
            End If
        End If

        sDiario += "<DIARIO IDDIARIO=""" & lIdiario & """" & sAtributosD & ">"
        ' TIPO comes from the CORIGEN account's category and METODO from the loan's quota
        ' methodology, so both helpers run on every payment.
        sDiario += "<TIPOTRX MOTOR='PRESTAMOS' TIPO='" & getTipoContabilidad(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText, oCmdEjecutar) & "' METODO='" & getMetodoContabilidad(oPrstm) & "' >"
        sDiario += sEncabezado
        sDiario += "</TIPOTRX>"
        sDiario += "</DIARIO>"
        ' This replaces the stage's returned document. What the stage contributed reaches the
        ' journal only through sEncabezado.
        xReturn.LoadXml(sDiario)
        Return totalizarCuotas(xReturn, oFrnLorrinix)
    End Function

End Class
