' Takes an amount from a loan's payable (CXP) concept balances and moves any shortfall into the
' matching receivable (CXC) concept. It reads an XML parameter list, loads the product's fund
' configuration and the loan's current concept balances through FRNLorrinix, then computes new
' balances. When the name is SF, the amount is spread across every configured account in ORDEN
' sequence. Each movement is recorded twice: as a credit or debit value on an ADetalle, and as a
' CONCEPTO element in a CONCEPTOS document that is saved for the loan. It may also set or reduce
' PRSTMSSALDOS.SaldoAFavor, wraps the detail's header XML in a DIARIO element, may run procesar,
' and returns a RESPUESTA document whose ERROR is 0, 1000 or 10006.
Imports System.Data.SqlClient
Imports System.Xml

Imports System
Imports System.Collections
Imports System.Xml.Serialization


Imports System.Xml.Xpath


Imports Coll = System.Collections.Generic



Partial Public Class PRSTSM

    ''' <summary>
    ''' lError is ByRef and is passed on to the lookup, save and procesar calls, so any of them can
    ''' turn the result into error 10006. When oDetalle is supplied, the values are appended to that
    ''' caller's detail instead of a new one.
    ''' </summary>
    Public Function ReintegrarCXPCXC(ByVal sParametros As String, _
                                     ByVal oCmdEjecutar As SqlCommand, _
                                     ByRef lError As Long, _
                                     Optional ByRef oDetalle As ADetalle = Nothing, Optional ByVal bProcesar As Boolean = False, Optional ByVal bAbonoCapital As Boolean = False) As XmlDocument

        Dim ndResult As New XmlDocument
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)
        ' The same account code is used for the consecutive lookup, the header entry and the later
        ' procesar call.
        Dim sCta1 As String = "5004"
        Dim DIARIO As Long
        Dim ENCABEZADO As Long
        Dim OPERACION As Long
        Dim STRANSACIONSQL As String
        Dim sXDetalle As String

        Dim sDESCRIPTRA As String = "REINTEGRO"

        Dim sNumEncabezado As String
        Dim IDREFERENCIA As String
        Dim sCuentaTpPpal As String = "CXP"
        Dim xDocParametros As XmlDocument = New XmlDocument

        Dim sCtivoFondo, sIdDiario As String

        Dim sNomCXP As String = "REINTEGRO"
        Dim sEnc As String = "1"


        Dim sVpropio As Boolean = False
        Dim lasigna As Boolean = False


        Dim sReferencia As String = ""


        ' The paid-installment count is only the default; a CUOTA parameter overrides it.
        Dim iNumCuota As Integer = PRSTMSSALDOS.Cpagadas
        Dim decExTCXCPagado As Decimal = 0D
        Dim decExTcxpPagado As Decimal = 0D
        Dim decExTCXCTotal As Decimal = 0D
        Dim decExTCXPTotal As Decimal = 0D

        Dim decTcxpPagado As Decimal = 0D
        Dim decTcxpTotal As Decimal = 0D

        Dim oDetalleR As New XmlDocument

        Dim decCXPSf As Decimal = 0D
        Dim bActualizaSaf As Boolean = False
        Dim iPagoExtraCxPSF As Boolean = True
        Dim decVCxPExtraTotal As Decimal = 0D
        Dim decCXPSfAplicado As Decimal = 0D
        Dim bAfectaSaf As Boolean = True

        Dim ndConceptosPrestamo As XmlDocument


        ' Every parameter is optional and keeps the default declared above when absent. These
        ' loads and conversions run before the Try, so malformed XML or a non-numeric VALOR or
        ' CUOTA raises to the caller instead of returning a RESPUESTA.
        xDocParametros.LoadXml(sParametros)

        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']") Is Nothing Then
            sNomCXP = xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']").InnerText
        End If

        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='VALOR']") Is Nothing Then
            decVCxPExtraTotal = CDec(xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='VALOR']").InnerText)
        End If

        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDDIARIO']") Is Nothing Then
            sIdDiario = xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDDIARIO']").InnerText
        End If
        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDENCABEZADO']") Is Nothing Then
            sEnc = xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDENCABEZADO']").InnerText
        End If
        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='REFERENCIA']") Is Nothing Then
            sReferencia = xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='REFERENCIA']").InnerText
        End If

        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='CUOTA']") Is Nothing Then
            iNumCuota = CInt(xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='CUOTA']").InnerText)
        End If

        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ENCPROPIO']") Is Nothing Then
            sVpropio = CBool(xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ENCPROPIO']").InnerText)
        End If
        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ASIGNA']") Is Nothing Then
            lasigna = CBool(xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ASIGNA']").InnerText)
        End If

        If Not xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='MODIFICASF']") Is Nothing Then
            bActualizaSaf = CBool(xDocParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='MODIFICASF']").InnerText)
        End If

        ' xDocParametros is reused for the product configuration once all parameters have been
        ' read. The cached XProductoO is preferred over a database lookup.
        If XProductoO Is Nothing Then
            xDocParametros = oLorrinix.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xDocParametros = XProductoO
        End If

        ' Balances for every concept are read as CONCEPTOSXFONDO elements with PAGADO and TOTAL
        ' attributes. A concept that is missing simply contributes zero below.
        ndConceptosPrestamo = oLorrinix.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)

        ' Without product configuration nothing is posted, and the method returns error 1000.
        If Not xDocParametros Is Nothing Then

            Dim XMLDato As New XmlDocument

            ' The PagoCuota attribute holds a whole XML document as text, so it is parsed into its
            ' own document.
            XMLDato.LoadXml(xDocParametros.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoCuota").Value)

            ' The CUENTA whose NOMBRE matches the parameter can override the description, AFECTASF
            ' (default True) and TPPAL. If no CUENTA matches, the defaults stay.
            If Not XMLDato.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNomCXP.Trim & "']") Is Nothing Then

                Dim vNodo As Object

                vNodo = XMLDato.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNomCXP.Trim & "']").Clone

                If Not vNodo Is Nothing Then
                    If Not vNodo.Attributes("DESCRIPCION") Is Nothing Then
                        sDESCRIPTRA = vNodo.Attributes("DESCRIPCION").Value
                    End If
                    If Not vNodo.Attributes("AFECTASF") Is Nothing Then
                        bAfectaSaf = CBool(vNodo.Attributes("AFECTASF").Value)
                    End If
                    If Not vNodo.Attributes("TPPAL") Is Nothing Then
                        sCuentaTpPpal = vNodo.Attributes("TPPAL").Value
                    End If

                End If

            End If

            Try

                Dim oDetallex As ADetalle
                ' A supplied detail keeps its headers only when ENCPROPIO is true. Otherwise they
                ' are cleared, and a fresh header is added further down.
                If oDetalle Is Nothing Then
                    oDetallex = New ADetalle
                Else
                    oDetallex = oDetalle
                    If Not sVpropio Then
                        oDetallex.clearEncabezados()
                    End If
                End If

                ' Only the opening tag is written here; it is closed after all concept lines are
                ' appended.
                Dim sXDetalleCXP As String = "<CONCEPTOS>"
                Dim vNodo2 As Object

                ' With MODIFICASF, the amount is first applied to the CXPSF balance. Any part it
                ' cannot cover is debited to CXCSF.
                If bActualizaSaf Then

                    vNodo2 = ndConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CXPSF']")
                    If Not vNodo2 Is Nothing Then
                        decExTcxpPagado += CDec(vNodo2.Attributes("PAGADO").Value)
                        decExTCXPTotal += CDec(vNodo2.Attributes("TOTAL").Value)
                    End If

                    ' Example: CXPSF PAGADO 300, TOTAL 500, VALOR 200 gives a credit of 200 and
                    ' new balances PAGADO 100, TOTAL 300.
                    If decExTcxpPagado >= decVCxPExtraTotal Then
                        iPagoExtraCxPSF = False

                        decCXPSfAplicado = decVCxPExtraTotal
                        oDetallex.addValor("CXPSFPAGADO", "CR", decVCxPExtraTotal, "", decVCxPExtraTotal, IdPrestamo, NDoc, TDoc, "0", "")
                        oDetallex.addValor("ICXPSFTOTAL", "CR", decVCxPExtraTotal, "", decVCxPExtraTotal, IdPrestamo, NDoc, TDoc, "0", "")
                        sXDetalleCXP &= "<CONCEPTO NOMBRE=""CXPSF"" SIGLA=""CXPSF"" SC=""" & 0 & """ PAGADO=""" & (decExTcxpPagado - decVCxPExtraTotal) & """ TOTAL=""" & (decExTCXPTotal - decVCxPExtraTotal) & """  />"

                    Else

                        ' Example: CXPSF PAGADO 300 with VALOR 500 credits the whole 300 and
                        ' zeroes CXPSF. The 200 shortfall is then debited to CXCSF.
                        If Not vNodo2 Is Nothing Then

                            oDetallex.addValor("CXPSFPAGADO", "CR", decExTcxpPagado, "", decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                            oDetallex.addValor("ICXPSFTOTAL", "CR", decExTcxpPagado, "", decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                            sXDetalleCXP &= "<CONCEPTO NOMBRE=""CXPSF"" SIGLA=""CXPSF"" SC=""" & 0 & """ PAGADO=""" & 0 & """ TOTAL=""" & 0 & """  />"

                        End If

                        ' The shortfall can be the full VALOR when there is no CXPSF concept,
                        ' since the paid figure is then zero.
                        decCXPSf = decVCxPExtraTotal - decExTcxpPagado

                        decExTcxpPagado = 0
                        decExTCXPTotal = 0
                        vNodo2 = ndConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CXCSF']")
                        If Not vNodo2 Is Nothing Then
                            ' From here decExTcxpPagado holds the CXCSF balance
                            ' alone. The CXCSF line below is built from it.
                            decExTcxpPagado += CDec(vNodo2.Attributes("PAGADO").Value)
                            decExTCXPTotal += CDec(vNodo2.Attributes("TOTAL").Value)
                        End If

                        decCXPSfAplicado = decCXPSf
                        oDetallex.addValor("CXCSFPAGADO", "DB", decCXPSf, "", decCXPSf, IdPrestamo, NDoc, TDoc, "0", "")
                        oDetallex.addValor("CXCSFTOTAL", "DB", decCXPSf, "", decCXPSf, IdPrestamo, NDoc, TDoc, "0", "")
                        sXDetalleCXP &= "<CONCEPTO NOMBRE=""CXCSF"" SIGLA=""CXCSF"" SC=""" & 0 & """ PAGADO=""" & (decExTcxpPagado + decCXPSf) & """ TOTAL=""" & (decExTCXPTotal + decCXPSf) & """  />"

                    End If

                    ' The accumulators are reset so the SF figures do not add into the CXP balance
                    ' of the named concept read next.
                    decExTcxpPagado = 0
                    decExTCXPTotal = 0

                End If

                Dim node3 As XmlNode

                ' The concept names are "CXP" or "CXC" plus the trimmed NOMBRE. The later
                ' Substring(0, 5) calls need a name of at least two characters; a shorter name
                ' throws inside the Try and yields error 10006.
                Dim sCuntaCXPa As String = "CXP" & sNomCXP.Trim

                node3 = ndConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & sCuntaCXPa & "']")
                If Not node3 Is Nothing Then
                    decExTcxpPagado += CDec(node3.Attributes("PAGADO").Value)
                    decExTCXPTotal += CDec(node3.Attributes("TOTAL").Value)
                End If

                ' The CXC balance is kept in separate accumulators. It is used only when the CXP
                ' balance falls short.
                sCuntaCXPa = "CXC" & sNomCXP.Trim
                node3 = ndConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & sCuntaCXPa & "']")
                If Not node3 Is Nothing Then
                    decExTCXCPagado += CDec(node3.Attributes("PAGADO").Value)
                    decExTCXCTotal += CDec(node3.Attributes("TOTAL").Value)
                End If

                ' Only when the detail does not bring its own header, a consecutive in the form
                ' "header-operation" is fetched and split on the hyphen. With ENCPROPIO true,
                ' ENCABEZADO and OPERACION stay 0.
                If Not sVpropio Then

                    sCtivoFondo = oLorrinix.get_CtivoFondo(sCta1, oCmdEjecutar, lError)
                    ENCABEZADO = sCtivoFondo.Split("-")(0)
                    OPERACION = sCtivoFondo.Split("-")(1)

                End If

                If Not sVpropio Then

                    ' The header carries the full VALOR, the installment number, the reference and
                    ' the diary id.
                    oDetallex.addEValor(sEnc, sCta1, decVCxPExtraTotal, 0D, iNumCuota, sReferencia, sIdDiario, IdPrestamo, OPERACION, ENCABEZADO)

                End If

                If bAfectaSaf Then


                    ' ASIGNA replaces the balance with VALOR; otherwise VALOR is subtracted, e.g.
                    ' 1000 − 200 leaves 800. The value is converted to Double for the shared
                    ' balance.
                    If lasigna Then
                        PRSTMSSALDOS.SaldoAFavor = CDbl(decVCxPExtraTotal)
                    Else
                        PRSTMSSALDOS.SaldoAFavor -= CDbl(decVCxPExtraTotal)
                    End If
                    oDetallex.addValor("SaldoAFavor", "CR", decVCxPExtraTotal, "", decVCxPExtraTotal, IdPrestamo, NDoc, TDoc, "0", "")

                End If

                ' Names other than SF use one concept pair. The SF case takes the third branch and
                ' is spread over all accounts.
                If decExTcxpPagado >= decVCxPExtraTotal And sNomCXP.Trim.ToUpper <> "SF" Then
                    sCuntaCXPa = "CXP" & sNomCXP.Trim
                    ' Example: CXP PAGADO 1000, TOTAL 1500, VALOR 400 yields PAGADO 600, TOTAL
                    ' 1100. The detail lines carry 400 as the value and 1000, the prior balance,
                    ' as their fifth argument.
                    sXDetalleCXP &= "<CONCEPTO NOMBRE=""" & sCuntaCXPa & """ SIGLA=""" & sCuntaCXPa.Substring(0, 5) & """ SC=""" & 0 & """ PAGADO=""" & (decExTcxpPagado - decVCxPExtraTotal) & """ TOTAL=""" & (decExTCXPTotal - decVCxPExtraTotal) & """  />"
                    oDetallex.addValor(sCuntaCXPa.Substring(0, 5) & "PAGADO", "CR", decVCxPExtraTotal, "", decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                    oDetallex.addValor("I" & sCuntaCXPa.Substring(0, 5) & "TOTAL", "CR", decVCxPExtraTotal, "", decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                ElseIf decExTcxpPagado < decVCxPExtraTotal And sNomCXP.Trim.ToUpper <> "SF" Then
                    sCuntaCXPa = "CXP" & sNomCXP.Trim
                    ' The CXP line is written only when there was a positive balance to clear.
                    If decExTcxpPagado > 0 Then
                        sXDetalleCXP &= "<CONCEPTO NOMBRE=""" & sCuntaCXPa & """ SIGLA=""" & sCuntaCXPa.Substring(0, 5) & """ SC=""" & 0 & """ PAGADO=""" & 0 & """ TOTAL=""" & 0 & """  />"
                        oDetallex.addValor(sCuntaCXPa.Substring(0, 5) & "PAGADO", "CR", decExTcxpPagado, "", decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                        oDetallex.addValor("I" & sCuntaCXPa.Substring(0, 5) & "TOTAL", "CR", decExTcxpPagado, "", decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                    End If

                    sCuntaCXPa = "CXC" & sNomCXP.Trim
                    ' Example: CXP 150 and VALOR 400 give a credit of 150 on CXP and a debit of
                    ' 250 on CXC.
                    oDetallex.addValor(sCuntaCXPa.Substring(0, 5) & "PAGADO", "DB", decVCxPExtraTotal - decExTcxpPagado, "", decVCxPExtraTotal - decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                    oDetallex.addValor("I" & sCuntaCXPa.Substring(0, 5) & "TOTAL", "DB", decVCxPExtraTotal - decExTcxpPagado, "", decVCxPExtraTotal - decExTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                    ' Continuing the example with CXC PAGADO 50, the new PAGADO is 50 + 400 − 150
                    ' = 300; TOTAL is adjusted the same way.
                    sXDetalleCXP &= "<CONCEPTO NOMBRE=""" & sCuntaCXPa & """ SIGLA=""" & sCuntaCXPa.Substring(0, 5) & """ SC=""" & 0 & """ PAGADO=""" & (decExTCXCPagado + decVCxPExtraTotal) - decExTcxpPagado & """ TOTAL=""" & (decExTCXCTotal + decVCxPExtraTotal) - decExTcxpPagado & """  />"

                ElseIf sNomCXP.Trim.ToUpper = "SF" Then
                    'por reintegro no se hace abono a capital por saldo a favor ya que esto se hace por pago extraordinario

                    Dim XML_CXPCXCCommand As String = ""
                    ' The loop runs over every CUENTA in the PagoCuota configuration, not just the
                    ' one matched above.
                    Dim reader As XPathNavigator = XMLDato.CreateNavigator()
                    Dim express As XPathExpression = reader.Compile("PGCUOTA/CXCXCP/CUENTA")

                    ' The numeric sort makes ORDEN 10 come after 9, so accounts are drawn down in
                    ' configured priority.
                    express.AddSort("@ORDEN", XmlSortOrder.Ascending, XmlCaseOrder.UpperFirst, String.Empty, XmlDataType.Number)
                    Dim iterator As XPathNodeIterator = reader.Select(express)

                    ' This running remainder shrinks as each account absorbs part of it. The loop
                    ' does nothing more once it reaches zero.
                    Dim decTotalPAgoSf As Decimal = decVCxPExtraTotal

                    For Each selement As Object In iterator

                        If decTotalPAgoSf > 0 Then

                            Dim ndCTA As New XmlDocument

                            ' Each navigator node is re-parsed into a small document so its
                            ' attributes can be read as an XmlNode.
                            ndCTA.LoadXml("<RESPUESTA>" & selement.OuterXml & "</RESPUESTA>")

                            Dim xCta As XmlNode = ndCTA.SelectSingleNode("RESPUESTA/CUENTA")
                            Dim vcuenta As String = xCta.Attributes("NOMBRE").Value
                            Dim vafecta As Boolean = True
                            If Not xCta.Attributes("AFECTASF") Is Nothing Then
                                vafecta = CBool(xCta.Attributes("AFECTASF").Value)
                            End If

                            Dim sCuntaCXP As String = "CXP" & vcuenta.Trim
                            Dim node4 As XmlNode

                            node4 = ndConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & sCuntaCXP & "']")

                            ' Accounts with AFECTASF false, or with no CXP concept for the loan,
                            ' are skipped and the remainder is unchanged.
                            If Not node4 Is Nothing AndAlso decTotalPAgoSf > 0 AndAlso vafecta Then

                                decTcxpPagado = 0D
                                decTcxpTotal = 0D
                                decTcxpPagado += CDec(node4.Attributes("PAGADO").Value)
                                decTcxpTotal += CDec(node4.Attributes("TOTAL").Value)

                                ' Example: remainder 500 with accounts at 300 then 400. The first
                                ' is cleared with a credit of 300, leaving 200.
                                If decTotalPAgoSf >= decTcxpPagado And decTcxpPagado > 0 Then

                                    sXDetalleCXP &= "<CONCEPTO NOMBRE=""" & sCuntaCXP & """ SIGLA=""" & sCuntaCXP.Substring(0, 5) & """ SC=""" & 0 & """ PAGADO=""" & 0 & """ TOTAL=""" & 0 & """  />"
                                    oDetallex.addValor(sCuntaCXP.Substring(0, 5) & "PAGADO", "CR", decTcxpPagado, "", decTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")
                                    oDetallex.addValor("I" & sCuntaCXP.Substring(0, 5) & "TOTAL", "CR", decTcxpPagado, "", decTcxpPagado, IdPrestamo, NDoc, TDoc, "0", "")

                                    decTotalPAgoSf -= decTcxpPagado

                                ElseIf decTcxpPagado > 0 Then
                                    sXDetalleCXP &= "<CONCEPTO NOMBRE=""" & sCuntaCXP & """ SIGLA=""" & sCuntaCXP.Substring(0, 5) & """ SC=""" & 0 & """ PAGADO=""" & (decTcxpPagado - decTotalPAgoSf) & """ TOTAL=""" & (decTcxpTotal - decTotalPAgoSf) & """  />"
                                    oDetallex.addValor(sCuntaCXP.Substring(0, 5) & "PAGADO", "CR", decTotalPAgoSf, "", decTotalPAgoSf, IdPrestamo, NDoc, TDoc, "0", "")
                                    oDetallex.addValor("I" & sCuntaCXP.Substring(0, 5) & "TOTAL", "CR", decTotalPAgoSf, "", decTotalPAgoSf, IdPrestamo, NDoc, TDoc, "0", "")

                                    decTotalPAgoSf = 0D
                                End If

                            End If


                        End If

                    Next
                End If

                Try
                    oDetalleR.LoadXml(sXDetalleCXP)
                Catch err As Exception

                End Try
                ' The root is closed only after every CONCEPTO line has been appended.
                sXDetalleCXP &= "</CONCEPTOS>"

                If sXDetalleCXP <> "" Then
                    ' The new balances are saved with the same command object used for the earlier
                    ' lookups.
                    oLorrinix.prestamosConcepto_InsertUpdate(IdPrestamo, sXDetalleCXP, oCmdEjecutar, lError)
                End If

                ' STRANSACIONSQL starts as Nothing, which VB concatenation treats as an empty
                ' string.
                STRANSACIONSQL &= "<DIARIO IdDiario=""" & sIdDiario & """>"

                Dim NODOENC As XmlElement

                STRANSACIONSQL &= "<TIPOTRX MOTOR='PRESTAMOS'>"
                ' The contents of the detail's accounting header document are embedded under a
                ' TIPOTRX element for the loans engine.
                STRANSACIONSQL &= oDetallex.getXMLEncabezadoContabilidad.DocumentElement.InnerXml
                STRANSACIONSQL &= "</TIPOTRX>"

                STRANSACIONSQL &= "</DIARIO>"

                ' The detail is published to Me.oDetalle when this call created its own header or
                ' when bProcesar asks for it.
                If Not sVpropio OrElse bProcesar Then


                    ' With bAbonoCapital, the detail is only stored, and procesar is not run here.
                    If bAbonoCapital Then

                        Me.oDetalle = oDetallex

                    Else

                        Me.oDetalle = oDetallex
                        procesar(sCta1, sIdDiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                    End If

                End If

                ' A nonzero lError from any call above replaces the DIARIO XML with a generic
                ' 10006 response.
                If lError = 0 Then
                    ndResult.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & STRANSACIONSQL & "</RESPUESTA>")
                Else
                    ndResult.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error Actualizando Prestamo Venta</DESCRIPCION></RESPUESTA>")
                End If

            Catch ex As Exception
                ' Any exception inside the Try is reported as 10006 with its message.
                lError = 10006
                ndResult.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & ex.Message & " </DESCRIPCION></RESPUESTA>")
            End Try

        Else
            ' This error is raised when the product configuration lookup returned nothing.
            lError = 1000

            ndResult.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>NO HAY CONFIGURACION DE DESCRIPCION o TIPO PARA UNO DE LOS NODOS EN CXPCXC</DESCRIPCION></RESPUESTA>")
        End If
        Return ndResult

    End Function

End Class
