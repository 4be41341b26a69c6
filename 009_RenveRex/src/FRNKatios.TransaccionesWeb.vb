' Adds the web entry points of FRNKatios, which wrap loan payment, account statement, accrual and
' expense or income routines in a SQL transaction. Each "...Web" wrapper opens a transaction
' through GSQL on gsConexion and passes the resulting SqlCommand to a business routine. It then
' reads lnError: on zero it commits and returns a response, and otherwise it rolls back and
' returns an ArmarRtaError document with code "10003". An exception from the business call goes to
' deshacerTransaccion and is rethrown. get_OPrestamoEstadoCuentas reads a parameter XML, builds
' the amortization through PRSTSM and always undoes its transaction in Finally. cargarXMLVentas
' adds fund data to each installment node of a payment document.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports RenveRex.paramTecnicosIO
Imports RenveRex.Globales
Imports RenveRex.paramFrm
Partial Public Class FRNKatios

    ''' <summary>
    ''' Marks each installment under CUOTAAPAGAR in lxdoc as belonging either to a fund or to the
    ''' lender. It changes lxdoc in place, and xCuotasVenta is only read.
    ''' </summary>
    Public Sub cargarXMLVentas(ByVal isIdPrestamo As String, ByRef lxdoc As System.Xml.XmlDocument, ByVal xCuotasVenta As System.Xml.XmlDocument)
        Dim lxnDatosVenta As System.Xml.XmlNode
        ' lxdoc's root needs a CUOTAAPAGAR child, and each child of it needs a NoCuota attribute;
        ' if either is missing, a NullReferenceException is thrown.
        For Each lxnPagoCuotas As System.Xml.XmlNode In lxdoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
            Dim lxAtributo As System.Xml.XmlAttribute
            lxAtributo = lxdoc.CreateAttribute("TIPO")
            ' If xCuotasVenta has no root element, lxnDatosVenta is never assigned, so every
            ' installment takes the PROPIO branch.
            If Not xCuotasVenta.DocumentElement Is Nothing Then
                ' The path is relative to the root. For NoCuota="3" it becomes FD/VD[@Cuota='3'],
                ' and only the first matching VD is used.
                lxnDatosVenta = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" + lxnPagoCuotas.Attributes.GetNamedItem("NoCuota").Value + "']")
            End If
            ' In the fund case, CuentaFondo and CapitalAlVencimiento come from the VD node, while
            ' the name, payment method, collection account and fund document come from its parent
            ' FD node. Every one of these attributes must exist.
            If Not lxnDatosVenta Is Nothing Then
                lxAtributo = lxdoc.CreateAttribute("CUENTAF")
                lxAtributo.Value = lxnDatosVenta.Attributes.GetNamedItem("CuentaFondo").Value
                ' XmlAttributeCollection.Append replaces an attribute that has the same name, so
                ' running this again on the same document overwrites these attributes rather than
                ' adding duplicates.
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("TIPO")
                lxAtributo.Value = "FONDO"
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("NOMBREFON")
                lxAtributo.Value = lxnDatosVenta.ParentNode.Attributes.GetNamedItem("Nombre").Value
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("METODO")
                lxAtributo.Value = lxnDatosVenta.ParentNode.Attributes.GetNamedItem("FDMetodologiaPago").Value
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("CTAREC")
                lxAtributo.Value = lxnDatosVenta.ParentNode.Attributes.GetNamedItem("FDCuentaRecaudo").Value
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("TDOCFON")
                lxAtributo.Value = lxnDatosVenta.ParentNode.Attributes.GetNamedItem("TDoc").Value
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("NDOCFON")
                lxAtributo.Value = lxnDatosVenta.ParentNode.Attributes.GetNamedItem("NDoc").Value
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("CAPFONDO")
                lxAtributo.Value = lxnDatosVenta.Attributes.GetNamedItem("CapitalAlVencimiento").Value
                lxnPagoCuotas.Attributes.Append(lxAtributo)


            Else
                ' The lender's own installments get fixed defaults: TIPO and NOMBREFON are
                ' "PROPIO", METODO is "0", CAPFONDO is the integer 0 converted to "0", and the
                ' remaining attributes are empty strings.
                lxAtributo = lxdoc.CreateAttribute("CUENTAF")
                lxAtributo.Value = String.Empty
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("TIPO")
                lxAtributo.Value = "PROPIO"
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("NOMBREFON")
                lxAtributo.Value = "PROPIO"
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("METODO")
                lxAtributo.Value = "0"
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("CTAREC")
                lxAtributo.Value = String.Empty
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("TDOCFON")
                lxAtributo.Value = String.Empty
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("NDOCFON")
                lxAtributo.Value = String.Empty
                lxnPagoCuotas.Attributes.Append(lxAtributo)
                lxAtributo = lxdoc.CreateAttribute("CAPFONDO")
                lxAtributo.Value = 0
                lxnPagoCuotas.Attributes.Append(lxAtributo)
            End If


        Next
    End Sub


    ''' <summary>
    ''' Runs get_OPrestamoPagoTrx inside its own transaction. It commits and returns that routine's
    ''' document, or rolls back and returns an error document.
    ''' </summary>
    Public Function get_OPrestamoPagoTrxWeb(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String) As System.Xml.XmlDocument
        Dim loDocRta As New Xml.XmlDocument
        Dim lnError As Long
        Dim lsError As String
        Dim lxdoc As New Xml.XmlDocument
        Dim lotrxRetorno As SqlClient.SqlCommand
        Dim lsUrlStorage As String
        Dim LogError As String
        Dim loGSQL As GSQL
        Dim loGlobales As Globales

        loGSQL = New GSQL(gsConexion)
        loGlobales = Globales.GetInstance
        lotrxRetorno = loGSQL.crearTransaccion(lnError, lsError)

        ' When the transaction cannot be created, the method returns Nothing instead of an error
        ' document, so callers must check for Nothing.
        If lotrxRetorno Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing

        End If

        Try
            ' The business routine receives LogError, so the lsError used in the error response
            ' below still holds whatever crearTransaccion left in it.
            loDocRta = get_OPrestamoPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, lotrxRetorno, lnError, LogError, Nothing, False)
        Catch
            deshacerTransaccion(lotrxRetorno)
            Throw
        End Try
        ' The error text is the code followed directly by lsError; for example, lnError 5 and
        ' lsError "x" give "5x".
        If Not lnError = 0 Then
            If lotrxRetorno.Transaction Is Nothing Then
                loGSQL.closeConnection()
                Return loGlobales.ArmarRtaError("10003", CStr(lnError) + lsError)
            Else
                lotrxRetorno.Transaction.Rollback()
                loGSQL.closeConnection()
                Return loGlobales.ArmarRtaError("10003", CStr(lnError) + lsError)
            End If
        Else
            ' A zero error code with no transaction attached to the command still counts as a
            ' failure and returns "10003" with text such as "0".
            If lotrxRetorno.Transaction Is Nothing Then
                loGSQL.closeConnection()
                Return loGlobales.ArmarRtaError("10003", CStr(lnError) + lsError)
            Else
                lotrxRetorno.Transaction.Commit()
                loGSQL.closeConnection()
                Return loDocRta
            End If
        End If

    End Function

    ''' <summary>
    ''' Este método se encarga de invocar al negocio vía transacción y manejo de errores
    ''' </summary>
    ''' <param name="bAplicaSF">True si se debe aplicar Sobrante Faltante</param>
    ''' <param name="sModeloVenta">Modelo de venta definido en el FRM de INTERESES</param>
    ''' <returns>XmlDocument de la respuesta NO ESTABLECIDA</returns>
    Public Function procesarPagoTRXWeb(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, Optional ByVal sIdDiarioPapa As String = "") As System.Xml.XmlDocument
        Dim loDocRta As New Xml.XmlDocument
        Dim lnError As Long
        Dim lsError As String
        Dim lxdoc As New Xml.XmlDocument
        Dim lotrxRetorno As SqlClient.SqlCommand
        Dim lsUrlStorage As String
        Dim bRegAnt As Boolean = False
        Dim sIdDiario As String = ""
        Dim loGlobales As Globales
        Dim loGSQL As GSQL


        loGSQL = New GSQL(gsConexion)
        loGlobales = Globales.GetInstance
        lotrxRetorno = loGSQL.crearTransaccion(lnError, lsError)

        If lotrxRetorno Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        ' bRegAnt and sIdDiario are reset right before the call, so the step after the commit only
        ' acts on values that procesarPagoTrx itself produced.
        bRegAnt = False
        sIdDiario = ""
        loDocRta = New Xml.XmlDocument
        Try
            loDocRta = procesarPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, lotrxRetorno, lnError, bAplicaSF, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, bRegAnt, False, False, False, False, sIdDiario, sIdDiarioPapa)
        Catch
            deshacerTransaccion(lotrxRetorno)
            Throw
        End Try
        ' If the response has a TECNICA node, its text replaces lsError, so the error response
        ' carries the business detail. loDocRta must not be Nothing at this point.
        If Not loDocRta.SelectSingleNode("/RESPUESTA/TECNICA") Is Nothing Then
            lsError = loDocRta.SelectSingleNode("/RESPUESTA/TECNICA").InnerText
        End If
        If Not lnError = 0 Then
            lotrxRetorno.Transaction.Rollback()
            loGSQL.closeConnection()
            Return loGlobales.ArmarRtaError("10003", CStr(lnError) + lsError)
        Else
            lotrxRetorno.Transaction.Commit()
            loGSQL.closeConnection()
            ' prestamo_updMaracarPagoAnt runs after the commit and after the connection is closed,
            ' so it is outside the transaction. Its lnError and lsError results are not checked,
            ' and loDocRta is returned either way.
            If bRegAnt Then
                prestamo_updMaracarPagoAnt(bRegAnt, sIdDiario, lnError, lsError)
            End If
            Return loDocRta
        End If
    End Function

    ''' <summary>
    ''' Este método se encarga de invocar al negocio vía transacción y manejo de errores
    ''' </summary>
    ''' <param name="bAplicaSF">True si se debe aplicar Sobrante Faltante</param>
    ''' <param name="sModeloVenta">Modelo de venta definido en el FRM de INTERESES</param>
    ''' <returns>XmlDocument de la respuesta NO ESTABLECIDA</returns>
    Public Function procesarEstadoCuentaTRXWeb(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal bAplicaSF As Boolean, ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.XmlDocument
        Dim loDocRta As New Xml.XmlDocument
        Dim lnError As Long
        Dim lsError As String
        Dim lxdoc As New Xml.XmlDocument
        Dim lotrxRetorno As SqlClient.SqlCommand
        Dim lsUrlStorage As String
        Dim loGlobales As Globales
        Dim loGSQL As GSQL


        loGSQL = New GSQL(gsConexion)
        loGlobales = Globales.GetInstance

        lotrxRetorno = loGSQL.crearTransaccion(lnError, lsError)

        If lotrxRetorno Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        Try
            ' The document returned by procesarEstadoCuentaTrx is not kept. Only lnError decides
            ' between commit and rollback.
            procesarEstadoCuentaTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, lotrxRetorno, lnError, bAplicaSF, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, False, False, False, False)
        Catch
            deshacerTransaccion(lotrxRetorno)
            Throw
        End Try

        If Not lnError = 0 Then
            lotrxRetorno.Transaction.Rollback()

            loGSQL.closeConnection()
            Return loGlobales.ArmarRtaError("10003", CStr(lnError) + lsError)
        Else
            lotrxRetorno.Transaction.Commit()

            loGSQL.closeConnection()

            ' Success is also reported through ArmarRtaError, using code "00000" with text "0"
            ' followed by lsError.
            Return loGlobales.ArmarRtaError("00000", CStr(lnError) + lsError)
        End If


    End Function


    ''' <summary>
    ''' Este método se encarga de generar Gasto o Ingreso
    ''' </summary>
    ''' <param name="sParametros">Estructura de parámetros sPrameStr</param>
    ''' <param name="sModeloVenta">Modelo de venta definido en el FRM de INTERESES</param>
    ''' <returns>XmlDocument de la respuesta</returns>
    Public Function procesarGenCXPCXCWeb(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, _
                                  ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal dFecha As String, ByVal sMemo As String, ByVal sTipo As String, ByVal sConceptos As String) As System.Xml.XmlDocument

        Dim loDocRta As New Xml.XmlDocument
        Dim lnError As Long
        Dim lsError As String
        Dim sIdDiario As String
        Dim lxdoc As New Xml.XmlDocument
        Dim loRta As Xml.XmlDocument
        Dim lotrxRetorno As SqlClient.SqlCommand
        Dim lsUrlStorage As String
        Dim loGSQL As GSQL
        Dim loGlobales As Globales

        loGSQL = New GSQL(gsConexion)

        loRta = New Xml.XmlDocument
        loGlobales = Globales.GetInstance

        lotrxRetorno = loGSQL.crearTransaccion(lnError, lsError)

        If lotrxRetorno Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        Try
            ' CDate turns dFecha into a Date using the current culture. Because it is evaluated
            ' inside the Try, a bad date also goes through deshacerTransaccion and is rethrown.
            ' The same value is passed again as the original string.
            sIdDiario = procesarGenCXPCXC(CDate(dFecha), sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, lotrxRetorno, lnError, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, dFecha, sMemo, sTipo, sConceptos, False)
        Catch
            deshacerTransaccion(lotrxRetorno)
            Throw
        End Try
        If Not lnError = 0 Then
            lotrxRetorno.Transaction.Rollback()

            loGSQL.closeConnection()
            Return loGlobales.ArmarRtaError("10003", CStr(lnError) + lsError)
        Else
            lotrxRetorno.Transaction.Commit()

            loGSQL.closeConnection()
            ' The response is built after the commit, so the journal entry is already stored when
            ' its ID is inserted. For example, sIdDiario "123" gives
            ' <RESPUESTA><ERROR>0</ERROR><IDDIARIO>123</IDDIARIO></RESPUESTA>.
            loRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><IDDIARIO>" + sIdDiario + "</IDDIARIO></RESPUESTA>")
            Return loRta
        End If


    End Function


    ''' <summary>
    ''' Este método se encarga de invocar al negocio vía transacción y manejo de errores
    ''' </summary>
    ''' <param name="sParametros">Estructura de parámetros sPrameStr</param>
    ''' <param name="sModeloVenta">Modelo de venta definido en el FRM de INTERESES</param>
    ''' <returns>XmlDocument de la respuesta</returns>
    Public Function procesarCausarTRXWeb(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, _
                                  ByVal sModeloVenta As String, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String) As System.Xml.XmlDocument

        Dim loDocRta As New Xml.XmlDocument
        Dim lnError As Long
        Dim lsError As String
        Dim lxdoc As New Xml.XmlDocument
        Dim lotrxRetorno As SqlClient.SqlCommand
        Dim lsUrlStorage As String
        Dim loGSQL As GSQL
        Dim loGlobales As Globales


        loGSQL = New GSQL(gsConexion)

        loGlobales = Globales.GetInstance

        lotrxRetorno = loGSQL.crearTransaccion(lnError, lsError)

        If lotrxRetorno Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        Try
            ' procesarCausarTrx is called for its effects and lnError only; no document from it is
            ' returned to the caller.
            procesarCausarTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, sParametros, lotrxRetorno, lnError, sModeloVenta, IUEmpresa, TDocIUEmpresa, isCuentaOrigen)
        Catch
            deshacerTransaccion(lotrxRetorno)
            Throw
        End Try

        If Not lnError = 0 Then
            lotrxRetorno.Transaction.Rollback()

            loGSQL.closeConnection()
            Return loGlobales.ArmarRtaError("10003", CStr(lnError) + lsError)
        Else
            lotrxRetorno.Transaction.Commit()

            loGSQL.closeConnection()
            Return loGlobales.ArmarRtaError("00000", CStr(lnError) + lsError)
        End If


    End Function

    ''' <summary>
    ''' Builds the account statement of a loan. It reads ATRIBUTO elements keyed by ID from
    ''' sParametros, has PRSTSM compute the amortization inside a transaction, and rewrites the TRX
    ''' references for display. Any exception becomes a "10003" document.
    ''' </summary>
    Public Function get_OPrestamoEstadoCuentas(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sConfigPagos As String) As System.Xml.XmlDocument
        Dim lnError As Long
        Dim lsError As String
        Dim loGSQL As GSQL
        Dim loGlobales As Globales
        Dim lxdoc As New Xml.XmlDocument
        Dim lotrxRetorno As SqlClient.SqlCommand
        Dim lxdocParam As New Xml.XmlDocument
        Dim loAmortizacion As New Xml.XmlDocument
        Dim lxdocFlags As Xml.XmlDocument
        Dim lxnFlagS As Xml.XmlNode
        Dim lsSFVencidas As String
        Dim loParam As System.Data.SqlClient.SqlParameter
        Dim lbEstadoCuentaApp As Boolean
        Dim lbValoresVenta As Boolean
        Dim lsIdProyVenta As String
        Dim lbAmortizada As Boolean
        Dim loPRSTSM As PRSTSM
        Dim dFechaIni As Date
        Dim bAMR As Boolean
        Dim bAMRS As Boolean

        Dim lxdocPagos As Xml.XmlDocument
        Dim lsTipoPres As String
        Dim lbSanciones As Boolean
        Dim lbFlag As Boolean
        Dim sFlags As String

        loGSQL = New GSQL(gsConexion)
        loGlobales = Globales.GetInstance
        loParam = New SqlClient.SqlParameter


        Try
            ' The transaction is created inside the Try, so a failure in parsing or in the
            ' computation below still reaches the Finally that undoes it.
            lotrxRetorno = loGSQL.crearTransaccion(lnError, lsError)
            If lotrxRetorno Is Nothing Then
                loGSQL.closeConnection()
                Return Nothing
            End If

            lxdocParam.LoadXml(sParametros)

            lbFlag = False
            lbAmortizada = False
            ' The loan counts as amortized only when AMORTI, after trimming, is exactly "1".
            If Not lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']") Is Nothing Then
                If lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']").InnerText.Trim.Equals("1") Then
                    lbAmortizada = True
                End If
            End If

            lbValoresVenta = False
            If Not lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VALORESVENTA']") Is Nothing Then
                ' VALORESVENTA is compared without regard to case, so "true" also matches.
                ' IDPROYVENTA is read only in that case; otherwise lsIdProyVenta reaches PRSTSM
                ' unassigned.
                If lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VALORESVENTA']").InnerText.Trim.ToUpper.Equals("TRUE") Then
                    lbValoresVenta = True
                    lsIdProyVenta = String.Empty
                    If Not lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDPROYVENTA']") Is Nothing Then
                        If Not lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDPROYVENTA']").InnerText.Trim.Equals(String.Empty) Then
                            lsIdProyVenta = lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDPROYVENTA']").InnerText.Trim
                        End If
                    End If
                End If
            End If

            loPRSTSM = New PRSTSM(gsIdLorrinix, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, True, String.Empty, String.Empty, String.Empty, loParametros, lbValoresVenta, lsIdProyVenta)

            ' FPG is required. Its text is converted to a Date implicitly, and if the node is
            ' missing the exception ends in the Catch below.
            dFechaIni = lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

            ' CBool accepts "True" or "False" as well as numeric strings, so "1" gives True and
            ' "0" gives False. AMR and AMRS are both required.
            bAMR = CBool(lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText)
            bAMRS = CBool(lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText)

            ' Sanctions apply by default and are turned off only by a SANCIONES flag whose APLICA
            ' value converts to False.
            lbEstadoCuentaApp = True

            lxdocFlags = New Xml.XmlDocument
            If Not lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                Dim lbCargaSFV As Boolean = False
                ' The FLAGS attribute is loaded as its own document with ATRIBUTO as the root,
                ' which is why the paths below start at ATRIBUTO.
                lxdocFlags.LoadXml(lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                lxnFlagS = lxdocFlags.SelectSingleNode("ATRIBUTO/FLAG[@NOMBRE='SANCIONES']")
                If Not lxnFlagS Is Nothing Then
                    lbCargaSFV = True
                    lbEstadoCuentaApp = CBool(lxnFlagS.Attributes("APLICA").Value)
                End If
                ' A SANCIONES flag nested under FLAGS is checked second, so when both forms are
                ' present the nested one decides.
                lxnFlagS = lxdocFlags.SelectSingleNode("ATRIBUTO/FLAGS/FLAG[@NOMBRE='SANCIONES']")
                If Not lxnFlagS Is Nothing Then
                    lbCargaSFV = True
                    lbEstadoCuentaApp = CBool(lxnFlagS.Attributes("APLICA").Value)
                End If
            End If


            lxdocPagos = New Xml.XmlDocument
            Try


                ' A malformed sConfigPagos is ignored without notice, because the empty Catch
                ' swallows the parse error.
                If sConfigPagos <> String.Empty Then
                    lxdocPagos.LoadXml(sConfigPagos)
                End If
            Catch ex As Exception

            End Try

            Dim xmlFlagsCambio As XmlDocument = New XmlDocument
            If Not sFlags Is Nothing Then
                If sFlags <> "" Then
                    xmlFlagsCambio.LoadXml(sFlags)
                Else

                    If Not lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                        Dim xmlDocFlags As New XmlDocument

                        xmlDocFlags.LoadXml(lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)

                        Dim xmlListOrig As String = ""
                        For Each flag As XmlNode In xmlDocFlags.SelectNodes("ATRIBUTO/FLAG")
                            xmlListOrig = xmlListOrig + flag.OuterXml
                        Next
                        xmlFlagsCambio.LoadXml("<FLAGS>" & xmlListOrig & "</FLAGS>")
                        sFlags = xmlFlagsCambio.OuterXml
                    End If
                End If
            Else
                ' Wraps copies of the FLAG elements found directly under the FLAGS attribute in a
                ' new FLAGS root. For example, FLAG NOMBRE='SANCIONES' APLICA='0' becomes
                ' <FLAGS><FLAG NOMBRE="SANCIONES" APLICA="0"/></FLAGS>. Without a FLAGS attribute,
                ' xmlFlagsCambio stays an empty document.
                If Not lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                    Dim xmlDocFlags As New XmlDocument

                    xmlDocFlags.LoadXml(lxdocParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)

                    Dim xmlListOrig As String = ""
                    For Each flag As XmlNode In xmlDocFlags.SelectNodes("ATRIBUTO/FLAG")
                        xmlListOrig = xmlListOrig + flag.OuterXml
                    Next
                    xmlFlagsCambio.LoadXml("<FLAGS>" & xmlListOrig & "</FLAGS>")
                    sFlags = xmlFlagsCambio.OuterXml
                End If
            End If

            loAmortizacion = New Xml.XmlDocument
            lsTipoPres = loPRSTSM.IdTipoPrestamo


            ' Loans of type "PVAR" use the V2 amortization routine, which has a different argument
            ' list. Every other type uses getAmortizacionRealTrx.
            If lsTipoPres = "PVAR" Then
                loAmortizacion = loPRSTSM.getAmortizacionRealTrxV2(bAMR, bAMRS, dFechaIni, lotrxRetorno, xmlFlagsCambio, lbEstadoCuentaApp, Nothing, lbFlag, False, lbAmortizada, Nothing, True)
            Else
                loAmortizacion = loPRSTSM.getAmortizacionRealTrx(bAMR, bAMRS, dFechaIni, lotrxRetorno, xmlFlagsCambio, lbEstadoCuentaApp, Nothing, lbFlag, False, lbAmortizada, Nothing, True, Nothing, False)
            End If
            ' XML attribute names are case sensitive, so both spellings are handled; when both
            ' exist, REFERENCIA is used and Referencia is left as it is.
            For Each RTX As System.Xml.XmlNode In loAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota/TRX")
                If Not RTX.Attributes("REFERENCIA") Is Nothing Then
                    If RTX.Attributes("REFERENCIA").InnerText.Contains("-") Then
                        ' Only the part after the first hyphen is kept: "PAG-123" becomes "123",
                        ' and "A-B-C" becomes "B".
                        RTX.Attributes("REFERENCIA").Value = RTX.Attributes("REFERENCIA").InnerText.Split("-"c)(1)
                    End If

                    ' This check runs after the split, so "X-APLSALDOS" first becomes "APLSALDOS"
                    ' and then "APL SALDOS".
                    If RTX.Attributes("REFERENCIA").InnerText = "APLSALDOS" Then
                        RTX.Attributes("REFERENCIA").Value = "APL SALDOS"
                    End If
                ElseIf Not RTX.Attributes("Referencia") Is Nothing Then
                    If RTX.Attributes("Referencia").InnerText.Contains("-") Then
                        RTX.Attributes("Referencia").Value = RTX.Attributes("Referencia").InnerText.Split("-"c)(1)
                    End If

                    If RTX.Attributes("Referencia").InnerText = "APLSALDOS" Then
                        RTX.Attributes("Referencia").Value = "APL SALDOS"
                    End If
                End If
            Next
            Return loAmortizacion
        Catch ex As Exception
            ' Any failure, including a missing FPG, AMR or AMRS attribute or an invalid
            ' conversion, returns a "10003" document carrying the exception message.
            Return loGlobales.ArmarRtaError("10003", CStr(ex.Message))
        Finally
            ' The Finally runs even after the successful Return, so the transaction is never
            ' committed and nothing done through it during the computation is kept.
            deshacerTransaccion(lotrxRetorno)
        End Try

    End Function

End Class
