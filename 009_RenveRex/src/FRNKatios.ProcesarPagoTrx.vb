' Applies a customer payment to a loan and records its accounting in up to three stages that share
' one SQL command and the ByRef error code lError. It reads the amount, date and options from the
' ATRIBUTO nodes of sParametros. It creates a journal transaction with crearTransaccionDiario,
' lets the loan object compute the payment through pago (optionally preceded by prePago), and
' posts the result with AplicarContabilidadTotal. It then runs postPagoTrx for APAGOFUT and
' APAGOVEN. When the PAGOCXC policy holds, it repeats the journal-and-accounting sequence for the
' part of the amount that goes to accounts receivable. The result is an XmlDocument from
' ArmarRtaError, or the error document returned by a failing step.
Imports System.Xml

Partial Public Class FRNKatios


    Public Function procesarPagoTrx(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByRef bAplPagoAnt As Boolean, Optional ByVal isAbonoCapital As Boolean = False, Optional ByVal isPostPago As Boolean = False, Optional ByVal isPostPagoSaldo As Boolean = False, Optional ByVal bPagoCAnteriores As Boolean = False, Optional ByRef soIdDiario As String = "", Optional ByVal isIdDiarioPapa As String = "") As XmlDocument
        Trace.we7Trace.GetInstance.escribir(1, "procesarPagoTrx ", "procesarPagoTrx Inicio")
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim xDMatriz As New XmlDocument
        Dim xParam As New XmlDocument
        Dim xDiario1 As New XmlDocument
        Dim rtaUnionContabilidad As New XmlDocument
        Dim rtaUnionContabilidad1 As New XmlDocument
        Dim oDatos As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim gl As Globales = Globales.GetInstance
        Dim oParam As New SqlClient.SqlParameter
        ' Starts as True but is overwritten below: it is True only when an APLContabilidad
        ' attribute is present and parses as True.
        Dim bAplicaContabilidad As Boolean = True
        Dim bCapMayorSaldo As Boolean = False
        xParam.LoadXml(sParametros)
        Dim sRtaFinal As String
        Dim sObs As String
        Dim dVlrCapitalOpago As Decimal
        Dim dFecha As Date
        Dim dValor As Decimal
        Dim bAnticipoManual As Boolean
        Dim sRecibos As String
        Dim sRefer As String
        Dim sNDoc As String
        Dim sMemo As String
        Dim sIdDiario, sCtivo, sCod_Actvo, sCodProducto As String
        Dim sTipoSeguro As String
        Dim sError As String
        Dim sIdTrx As String
        Dim sPagoCliente As String
        Dim xResp As XmlDocument
        Dim sErrorPago As String
        Dim sError_diario As String
        Dim sErrorTodos As String
        Dim sTrx As String
        Dim sCppto As String
        Dim sErrorPagoCXC As String
        Dim sError_diarioCXC As String
        Dim sErrorTodosCXC As String
        Dim sTrxCXC As String
        Dim sCodCtivoPagoCliente As String

        ' The company configuration is loaded once and kept in the class field, so later calls on
        ' the same instance reuse it.
        If xConfigEmpresa Is Nothing Then
            xConfigEmpresa = empresa_Configuracionv2()
        End If

        Dim sConfigPagoXML As String = String.Empty
        ' This lookup and the VLR and FPG reads below run outside the Try block. A missing katios
        ' node, a missing VLR or FPG attribute, or an unparsable value raises an exception to the
        ' caller instead of setting lError.
        Dim xConfigPagos As XmlNode = xConfigEmpresa.SelectSingleNode("/RESPUESTA/katios")
        If Not xConfigPagos.Attributes("XMLConfigPagos") Is Nothing Then
            sConfigPagoXML = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(xConfigPagos.Attributes("XMLConfigPagos").InnerText)
        End If
        dValor = CDec(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        dFecha = CDate(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        bAnticipoManual = False
        sRefer = ""
        sNDoc = "0"
        ' Work is done only for a positive amount, or for a zero amount that carries a HONORARIOS
        ' attribute other than "0". Otherwise nothing is posted, lError is left as the caller
        ' passed it, and only the final response is built.
        If dValor > 0 OrElse (dValor = 0 AndAlso Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") Is Nothing AndAlso xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim() <> "0") Then
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']") Is Nothing Then
                ' PCXC splits the amount. The PAGO attribute of its CXC child is the part kept for
                ' the receivables stage, and the rest goes to the main payment. Example: VLR 1000
                ' with PAGO 300 leaves dValor 700 here, and 300 is restored into VLR before the
                ' PAGOCXC stage.
                bCapMayorSaldo = True
                dVlrCapitalOpago = CDec(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']/CXC").Attributes("PAGO").Value)
                dValor = dValor - dVlrCapitalOpago
            End If
            'comprobante
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']") Is Nothing Then
                sNDoc = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']").InnerText
            End If
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
                sRefer = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
            End If
            If dFecha.ToString("yyyy/MM/dd") = "2012/03/05" Then
                sMemo = ""
            End If
            ' FECHAPROC overwrites the FPG attribute inside xParam itself, so pago, pagoCXC and
            ' postPagoTrx all see the processing date, not the original payment date.
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAPROC']") Is Nothing Then
                'modificado 2013-09-05
                xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAPROC']").InnerText
                'modificado 2013-09-05
                dFecha = CDate(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
            End If
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then
                bAnticipoManual = CBool(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText)
            End If
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLContabilidad']") Is Nothing Then
                bAplicaContabilidad = CBool(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLContabilidad']").InnerText)
            Else
                bAplicaContabilidad = False
            End If
            Dim oPrestamo As PRSTSM
            ' The loan object is reused from OCPrestamo when one is already set. Otherwise it is
            ' built from the active user, storage URL, document and the shared command.
            If OCPrestamo Is Nothing Then
                oPrestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, oCmdEjecutar, lError, True, "", "", "", Nothing)
            Else
                oPrestamo = OCPrestamo
            End If
            Dim sTRXppal As String = "PAGOCLIENTE"
            Dim sNodoRealizo As String = "PAGO"
            Dim xDProducto As New XmlDocument
            Dim XTrxsPPal1 As New XmlDocument
            Dim xIdTransC As New XmlDocument
            Dim XDCuentas1 As New XmlDocument
            Dim sPasos1 As New XmlDocument
            ' Product data is looked up by the loan's product. It is handed to the loan only when
            ' the loan has none yet, so an existing XProductoO is kept.
            xDProducto = empresa_DProductosxFondo(oPrestamo.Producto)
            If oPrestamo.XProductoO Is Nothing Then
                'asignamos datos del plan de cuentas antes de aplicar la transaccion
                oPrestamo.XProductoO = xDProducto
            End If
            Dim Producto1 As XmlNode = xDProducto.SelectSingleNode("/RESPUESTA/row")
            ' TrxsPPal holds the list of main transactions and their IDTRX codes. Its inner XML is
            ' loaded as a document, so it must have a single root element.
            XTrxsPPal1.LoadXml(Producto1.SelectSingleNode("//TrxsPPal").InnerXml)
            Try
                ' The same test as above, but applied after the PCXC deduction. Example: VLR 300
                ' with PCXC PAGO 300 gives dValor 0, so the main payment is skipped unless
                ' HONORARIOS applies, while postPagoTrx and the PAGOCXC stage below still run.
                If dValor > 0 OrElse (dValor = 0 AndAlso Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") Is Nothing AndAlso xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim() <> "0") Then
                    ' The three checks make sure a PAGOCLIENTE entry exists, has an IDTRX
                    ' attribute, and that the attribute is not blank, before any journal row is
                    ' created.
                    If XTrxsPPal1.SelectSingleNode("//TRX[@TRX='" & sTRXppal.Trim.ToUpper & "']") Is Nothing Then
                        Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                    End If
                    If XTrxsPPal1.SelectSingleNode("//TRX[@TRX='" & sTRXppal.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
                        Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                    End If
                    sIdTrx = XTrxsPPal1.SelectSingleNode("//TRX[@TRX='" & sTRXppal.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()
                    If sIdTrx.Trim.Equals(String.Empty) Then
                        Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                    End If
                    ' Without a parent journal id, the transaction is created with "P" and parent
                    ' "0". With one, it is created with "H" and linked to isIdDiarioPapa.
                    If isIdDiarioPapa.Trim.Equals(String.Empty) Then
                        xIdTransC = crearTransaccionDiario(sIdTrx, CDbl(dValor), oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, oPrestamo.Descripcion, oPrestamo.IdPrestamo, sRefer, CStr(dFecha), oCmdEjecutar, "P", CStr(0), sNDoc, "", sTDocUsuarioActivo, sNDocUsuarioActivo, "", "", "")
                    Else
                        xIdTransC = crearTransaccionDiario(sIdTrx, CDbl(dValor), oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, oPrestamo.Descripcion, oPrestamo.IdPrestamo, sRefer, CStr(dFecha), oCmdEjecutar, "H", isIdDiarioPapa, sNDoc, "", sTDocUsuarioActivo, sNDocUsuarioActivo, "", "", "")
                    End If

                    ' The journal answer must carry ERROR "0" and the IdDiario, CodCtivo and Ctivo
                    ' attributes. If the ERROR node is absent, the comparison raises a null
                    ' reference exception, and the outer handler turns that into lError 1000.
                    If Not xIdTransC.SelectSingleNode("//ERROR").InnerText = "0" Then
                        Throw New Exception("Error creando transaccion en el diario")
                    End If
                    If xIdTransC.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    If xIdTransC.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    If xIdTransC.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    sIdDiario = xIdTransC.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                    sCod_Actvo = xIdTransC.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                    sCtivo = xIdTransC.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

                    XDCuentas1.LoadXml(Producto1.Attributes("Trxs").InnerText)
                    ' prePago runs only when the PREPAGO/AUMSF policy holds. Its returned string
                    ' is replaced by the result of pago on the next line, so only pago's DIARIO
                    ' XML is used for accounting.
                    If oPrestamo.validarPolitica("PREPAGO", "AUMSF", xParam, oCmdEjecutar, True) Then
                        sRtaFinal = oPrestamo.prePago(xParam, bAplicaSF, isAbonoCapital, isPostPagoSaldo, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, isPostPago, oCmdEjecutar, lError, sIdDiario, bAplPagoAnt, bPagoCAnteriores, False, "")
                    End If
                    sRtaFinal = oPrestamo.pago(xParam, bAplicaSF, isAbonoCapital, isPostPagoSaldo, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, isPostPago, oCmdEjecutar, lError, sIdDiario, bAplPagoAnt, bPagoCAnteriores, False, "")
                    ' The journal id is handed back through the ByRef parameter right away, so the
                    ' caller gets it even if a later step fails.
                    soIdDiario = sIdDiario
                    If lError <> 0 Then
                        'rollback
                        sErrorPago = ""
                    End If

                    xDiario1.LoadXml(sRtaFinal)

                    ' A filter is built from the TIPO and METODO that pago reports in
                    ' DIARIO/TIPOTRX, plus APLSALDOS when saldo application is on. Example: TIPO X
                    ' and METODO Y select /TRXS/TRX[@TRX='PAGO' and @TIPO='X' and @METODO='Y'].
                    Dim sFiltroTrx As String = ""
                    If xDiario1.SelectSingleNode("/DIARIO/TIPOTRX/@TIPO") IsNot Nothing AndAlso xDiario1.SelectSingleNode("/DIARIO/TIPOTRX/@TIPO").Value <> "" Then
                        sFiltroTrx += " and @TIPO='" & xDiario1.SelectSingleNode("/DIARIO/TIPOTRX/@TIPO").Value & "' "
                    End If
                    If xDiario1.SelectSingleNode("/DIARIO/TIPOTRX/@METODO") IsNot Nothing AndAlso xDiario1.SelectSingleNode("/DIARIO/TIPOTRX/@METODO").Value <> "" Then
                        sFiltroTrx += " and @METODO='" & xDiario1.SelectSingleNode("/DIARIO/TIPOTRX/@METODO").Value & "' "
                    End If
                    If bAplicaSF Then
                        sFiltroTrx += " and @TIPOAPLICACION='APLSALDOS' "
                    End If
                    Try
                        ' When no configured TRX matches the filter, the selection is Nothing and
                        ' OuterXml throws. The method then returns error 10003 at once, without
                        ' running postPagoTrx or the receivables stage.
                        XDCuentas1.LoadXml(XDCuentas1.SelectSingleNode("/TRXS/TRX[@TRX='" & sNodoRealizo.Trim.ToUpper() & "' " & sFiltroTrx & "]").OuterXml)
                    Catch ex As Exception
                        xResp = gl.ArmarRtaError("10003", "No existe contabilidad configurada")
                        Return xResp
                    End Try
                    If Not XDCuentas1.SelectSingleNode("TRX") Is Nothing Then
                        ' When accounting is not requested, every entry under TRX is removed.
                        ' AplicarContabilidadTotal is still called, but with an empty account
                        ' definition.
                        If Not bAplicaContabilidad Then
                            While XDCuentas1.SelectSingleNode("TRX").ChildNodes.Count > 0
                                XDCuentas1.SelectSingleNode("TRX").RemoveChild(XDCuentas1.SelectSingleNode("TRX").FirstChild)
                            End While
                        End If
                        ' The steps document starts from the loan plan XML. The DIARIO result, the
                        ' payment lines, any bridge accounts and a CPGO wrapper are then appended
                        ' to it, and together they feed AplicarContabilidadTotal.
                        sPasos1.LoadXml(oPrestamo.TraerPlanXML(False).OuterXml)
                        Try
                            sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(xDiario1.SelectSingleNode("DIARIO"), True))
                        Catch ex As Exception
                            'rollback
                        End Try
                        If Not xParam.DocumentElement.SelectSingleNode("Pagos") Is Nothing Then
                            sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(xParam.DocumentElement.SelectSingleNode("Pagos"), True))
                        Else
                            Dim sPagos1 As New XmlDocument
                            ' When the request has no Pagos node, one payment line is built from
                            ' the source account and dValor (the amount after any PCXC deduction).
                            ' Escape keeps the account and description valid inside the
                            ' single-quoted attributes.
                            sPagos1.LoadXml("<Pagos><Pago Cuenta='" & System.Security.SecurityElement.Escape(isCuentaOrigen) & "' Valor='" & dValor & "' Memo='Pago " & System.Security.SecurityElement.Escape(oPrestamo.Descripcion.TrimEnd()) & "' /></Pagos>")
                            sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(sPagos1.DocumentElement, True))
                        End If
                        If Not xParam.DocumentElement.SelectSingleNode("CuentasPuente") Is Nothing Then
                            sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(xParam.DocumentElement.SelectSingleNode("CuentasPuente"), True))
                        End If
                        If lError <> 0 Then
                            'rollback
                            sError_diario = ""
                        End If
                        Dim xTodos As New XmlDocument
                        Dim sTodos As String = String.Empty
                        ' The CPGO attribute, when present, is wrapped in an ATRIBUTOS element, so
                        ' the steps document always gets that element, even if it is empty.
                        sTodos &= "<ATRIBUTOS>"
                        If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']") Is Nothing Then
                            sTodos &= xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']").OuterXml
                        End If
                        sTodos &= "</ATRIBUTOS>"
                        xTodos.LoadXml(sTodos)
                        sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(xTodos.DocumentElement, True))

                        If lError <> 0 Then
                            'rollback
                            sErrorTodos = ""
                        End If
                        'creando oDiario PAGO
                        rtaUnionContabilidad1 = AplicarContabilidadTotal(XDCuentas1, "PAGO " & oPrestamo.Descripcion.TrimEnd(), sPasos1, oCmdEjecutar, lError, CDbl(CDec(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)), oPrestamo.Descripcion.Trim(), 0, sRefer, dFecha.ToString("yyyy/MM/dd"), sIdDiario, oPrestamo.IdPrestamo, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim)

                        If lError <> 0 Then
                            'rollback
                            sTrx = ""
                        End If

                        'Actualizar Cuentas puente 
                        If Not xParam.DocumentElement.SelectSingleNode("CuentasPuente") Is Nothing Then
                            ' Each bridge account detail is tied to the journal id from the
                            ' accounting result. The first failing update returns error 10003
                            ' immediately and skips the remaining details and stages.
                            Dim idDiarioPG As String = rtaUnionContabilidad1.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                            For Each ct As XmlNode In xParam.DocumentElement.SelectSingleNode("CuentasPuente").ChildNodes
                                Call updateCuentaPuente(ct.Attributes.GetNamedItem("IDDetalle").Value, idDiarioPG, oCmdEjecutar, lError)
                                If lError <> 0 Then
                                    xResp = gl.ArmarRtaError("10003", lError & sError)
                                    Return xResp
                                End If
                            Next
                        End If

                        If lError <> 0 Then
                            'rollback
                            sCppto = ""
                        End If
                    End If
                End If
                'Agrega llamado a postPago
                rtaUnionContabilidad1 = postPagoTrx("APAGOFUT", oPrestamo, xParam, oCmdEjecutar, sIdTrx, lError, sRefer, dFecha, Producto1, sTRXppal, isAbonoCapital, isPostPago, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, isPostPago, bAplPagoAnt, bPagoCAnteriores, bAplicaContabilidad, soIdDiario, sError, False)

                ' A RESPUESTA/ERROR other than "0" is copied into lError, and TECNICA into sError
                ' when present. The step's own document is then returned unchanged. A response
                ' without an ERROR node counts as success.
                If Not rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing AndAlso rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Trim() <> "0" Then
                    'error en contabilizacion
                    lError = CLng(rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
                    If Not rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/TECNICA") Is Nothing Then
                        sError = rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/TECNICA").InnerText
                    End If
                    xResp = rtaUnionContabilidad1
                    Return xResp
                End If
                rtaUnionContabilidad1 = postPagoTrx("APAGOVEN", oPrestamo, xParam, oCmdEjecutar, sIdTrx, lError, sRefer, dFecha, Producto1, sTRXppal, isAbonoCapital, isPostPago, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, isPostPago, bAplPagoAnt, bPagoCAnteriores, bAplicaContabilidad, soIdDiario, sError, True)
                If Not rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing AndAlso rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/ERROR").InnerText.Trim() <> "0" Then
                    'error en contabilidad
                    lError = CLng(rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
                    If Not rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/TECNICA") Is Nothing Then
                        sError = rtaUnionContabilidad1.SelectSingleNode("/RESPUESTA/TECNICA").InnerText
                    End If
                    xResp = rtaUnionContabilidad1
                    Return xResp
                End If

                ' VLR in xParam is rewritten to the PCXC portion so pagoCXC and the accounting
                ' call work on that amount. Without PCXC, dVlrCapitalOpago keeps its default 0 and
                ' VLR becomes "0".
                dValor = dVlrCapitalOpago
                xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = CStr(dValor)
                If oPrestamo.validarPolitica("POSTPAGO", "PAGOCXC", xParam, oCmdEjecutar, True) Then
                    sTRXppal = "PAGOCXC"
                    ' Unlike PAGOCLIENTE, the PAGOCXC entry is not checked for existence. If it is
                    ' absent, this lookup throws and the outer handler sets lError to 1000.
                    sIdTrx = XTrxsPPal1.SelectSingleNode("//TRX[@TRX='" & sTRXppal.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()
                    If sIdTrx.Trim.Equals(String.Empty) Then
                        Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                    End If
                    ' The receivables journal row is always a parent ("P") with no document number
                    ' or user data, whatever isIdDiarioPapa holds.
                    xIdTransC = crearTransaccionDiario(sIdTrx, CDbl(dValor), oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, oPrestamo.Descripcion, oPrestamo.IdPrestamo, sRefer, CStr(dFecha), oCmdEjecutar, "P", "0", "0", "", "", "", "", "", "")
                    If Not xIdTransC.SelectSingleNode("//ERROR").InnerText = "0" Then
                        Throw New Exception("Error creando transaccion en el diario")
                    End If
                    If xIdTransC.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    If xIdTransC.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    If xIdTransC.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    End If
                    sIdDiario = xIdTransC.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                    sCod_Actvo = xIdTransC.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                    sCtivo = xIdTransC.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

                    XDCuentas1.LoadXml(Producto1.Attributes("Trxs").InnerText)

                    ' Here the PAGOCXC definition is picked without TIPO/METODO filters. If it is
                    ' missing, OuterXml throws and lError becomes 1000.
                    XDCuentas1.LoadXml(XDCuentas1.SelectSingleNode("/TRXS/TRX[@TRX='" & sTRXppal.Trim.ToUpper & "']").OuterXml)


                    ' pagoCXC is always called with True in the position where pago receives
                    ' bAplicaSF.
                    sRtaFinal = oPrestamo.pagoCXC(xParam, True, isAbonoCapital, isPostPagoSaldo, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, isPostPago, oCmdEjecutar, lError, sIdDiario, bPagoCAnteriores, False, "")
                    If lError <> 0 Then
                        'rollback
                        sErrorPagoCXC = ""
                    End If

                    xDiario1.LoadXml(sRtaFinal)
                    ' When pagoCXC returns its own TRX under DIARIO/TIPOTRX, that TRX replaces the
                    ' configured PAGOCXC definition for the accounting below.
                    If Not xDiario1.SelectSingleNode("DIARIO/TIPOTRX/TRX") Is Nothing Then
                        sPagoCliente = xDiario1.SelectSingleNode("DIARIO/TIPOTRX/TRX").OuterXml
                        XDCuentas1.LoadXml(sPagoCliente)
                    End If
                    If Not XDCuentas1.SelectSingleNode("TRX") Is Nothing Then
                        If Not bAplicaContabilidad Then
                            While XDCuentas1.SelectSingleNode("TRX").ChildNodes.Count > 0
                                XDCuentas1.SelectSingleNode("TRX").RemoveChild(XDCuentas1.SelectSingleNode("TRX").FirstChild)
                            End While
                        End If
                        sPasos1.LoadXml(oPrestamo.TraerPlanXML(False).OuterXml)
                        Try
                            sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(xDiario1.SelectSingleNode("DIARIO"), True))
                        Catch ex As Exception
                            'rollback
                        End Try

                        If Not xParam.DocumentElement.SelectSingleNode("Pagos") Is Nothing Then
                            sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(xParam.DocumentElement.SelectSingleNode("Pagos"), True))
                        Else
                            Dim sPagos1 As New XmlDocument
                            sPagos1.LoadXml("<Pagos><Pago Cuenta='" & System.Security.SecurityElement.Escape(isCuentaOrigen) & "' Valor='" & dValor & "' Memo='Pago " & System.Security.SecurityElement.Escape(oPrestamo.Descripcion.TrimEnd()) & "' /></Pagos>")
                            sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(sPagos1.DocumentElement, True))
                        End If

                        If lError <> 0 Then
                            'rollback
                            sError_diarioCXC = ""
                        End If
                        Dim xTodos As New XmlDocument
                        Dim sTodos As String = String.Empty
                        sTodos &= "<ATRIBUTOS>"
                        If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']") Is Nothing Then
                            sTodos &= xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CPGO']").OuterXml
                        End If
                        sTodos &= "</ATRIBUTOS>"
                        xTodos.LoadXml(sTodos)
                        sPasos1.DocumentElement.AppendChild(sPasos1.ImportNode(xTodos.DocumentElement, True))

                        If lError <> 0 Then
                            'rollback
                            sErrorTodosCXC = ""
                        End If
                        'creando oDiario PAGO CXC
                        rtaUnionContabilidad1 = AplicarContabilidadTotal(XDCuentas1, "PAGO " & oPrestamo.Descripcion.TrimEnd(), sPasos1, oCmdEjecutar, lError, CDbl(CDec(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)), oPrestamo.Descripcion.Trim(), 0, sRefer, dFecha.ToString("yyyy/MM/dd"), sIdDiario, oPrestamo.IdPrestamo, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim)

                        If lError <> 0 Then
                            'rollback
                            sTrxCXC = ""
                        End If

                        'Actualizar Cuentas puente 
                        If Not xParam.DocumentElement.SelectSingleNode("CuentasPuente") Is Nothing Then
                            Dim idDiarioPG As String = rtaUnionContabilidad1.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                            For Each ct As XmlNode In xParam.DocumentElement.SelectSingleNode("CuentasPuente").ChildNodes
                                Call updateCuentaPuente(ct.Attributes.GetNamedItem("IDDetalle").Value, idDiarioPG, oCmdEjecutar, lError)
                                If lError <> 0 Then
                                    xResp = gl.ArmarRtaError("10003", lError & sError)
                                    Return xResp
                                End If
                            Next
                        End If

                        If lError <> 0 Then
                            'rollback
                            sCodCtivoPagoCliente = ""
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception inside the block, including those thrown above, ends the remaining
                ' stages and leaves lError at 1000. The final response then carries "1000"
                ' followed by sError.
                lError = 1000
            End Try
        End If


        ' The response code is 10003 with lError followed by sError when any stage left an error.
        ' Otherwise it is 00000 with sIdDiario, which holds the id from the last journal
        ' transaction created, the PAGOCXC one when that stage ran.
        If lError <> 0 Then
            Trace.we7Trace.GetInstance.escribir(1, "Credito ", "Pago Aplicar contabilidad Error:" & sError)
            xResp = gl.ArmarRtaError("10003", lError & sError)
        Else
            Trace.we7Trace.GetInstance.escribir(1, "Credito ", "Pago Aplicar contabilidad Ok")
            xResp = gl.ArmarRtaError("00000", sIdDiario)
        End If

        Return xResp

    End Function
End Class
