' Records ledger movements for one session, using the connection string, ledger id, current user
' and origin IP that the constructors store and every Movimiento built later reuses. SaldoInicial
' passes an opening balance to Transferencia with code "0011". AdministrativoProyVentasMGR reads
' SMS settings from Configuracion.xml, may send a text for code "0031", posts a Movimiento, then
' runs a follow-up step chosen by the transaction code and, for Dato2 "CRVT", one more step.
' CRIngresoVentaV2MGR works inside the caller's SqlCommand transaction: it may create an account,
' posts balanced categories, then saves the loan and registers the sale. Failures come back as XML
' error documents built by Globales.ArmarRtaError.
Imports System.Xml
Imports PrisaDex
Imports ElraZo
Imports Trace
Imports System.Data.SqlClient
Imports RenveRex.elibom

Partial Public Class Caja
    Inherits Object
    ''' <summary>
    ''' Account list from the caller, handed to every Movimiento and looked up by category id in
    ''' CRIngresoVentaV2MGR.
    ''' </summary>
    Dim goListaCuentas As ListaCuentas
    Dim gsConexion As String
    Dim gsIPOrigen As String
    ''' <summary>
    ''' Ledger id; it picks the SMS provider branch and is passed to Movimiento and FRNKatios.
    ''' </summary>
    Dim gsIdKatios As String
    Dim gsUsuarioActual As String
    ''' <summary>
    ''' Set only by the six-argument constructor; after the five-argument one it stays Nothing but
    ''' is still passed to each Movimiento.
    ''' </summary>
    Dim gsTDocUsuarioActual As String
    ''' <summary>
    ''' Reassigned from the Globales singleton at the start of each posting method, so its value
    ''' before those calls is never read.
    ''' </summary>
    Dim goGlobales As Globales
    ''' <summary>
    ''' Built once per instance and used to load Configuracion.xml for the SMS settings.
    ''' </summary>
    Dim aoStorage As ABSStorage = New Storage().getStorage()
    ''' <summary>
    ''' Leaves gsTDocUsuarioActual unset, so movements record no document type for the user.
    ''' </summary>
    Public Sub New(ByRef ioListaCuentas As ListaCuentas, ByVal isConexion As String, ByVal isIdKatios As String, ByVal isUsuarioActual As String, ByVal isIPOrigen As String)
        goListaCuentas = ioListaCuentas
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        gsUsuarioActual = isUsuarioActual
        gsIPOrigen = isIPOrigen
    End Sub

    ''' <summary>
    ''' The user's document type comes before the user id in this signature, so positional callers
    ''' must keep that order.
    ''' </summary>
    Public Sub New(ByRef ioListaCuentas As ListaCuentas, ByVal isConexion As String, ByVal isIdKatios As String, ByVal isTDocUsuarioActual As String, ByVal isUsuarioActual As String, ByVal isIPOrigen As String)
        goListaCuentas = ioListaCuentas
        gsConexion = isConexion
        gsIdKatios = isIdKatios
        gsUsuarioActual = isUsuarioActual
        gsTDocUsuarioActual = isTDocUsuarioActual
        gsIPOrigen = isIPOrigen
    End Sub

    ''' <summary>
    ''' Posts an opening balance as a transfer with code "0011" and empty strings for the four
    ''' trailing values Transferencia accepts.
    ''' </summary>
    Public Function SaldoInicial(ByVal idfecha As Date, ByVal isPagador As String,
                        ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument,
                        ByVal idTotal As Double, ByVal isCuentaDestino As String, ByVal idTasa As Decimal) As XmlDocument
        Return Transferencia(idfecha, isPagador, isDescripcion, ixCategorias, idTotal, isCuentaDestino, idTasa, "0011", "", "", "")
    End Function


    ''' <summary>
    ''' Beneficiary is built as type and number joined by "-", so "CC" and "123" become "CC-123".
    ''' The optional loan and state arguments are not read here; ioSolicitud and oCmdEjecutar are
    ''' used only for the observation and the CRVT step.
    ''' </summary>
    Public Function AdministrativoProyVentasMGR(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String,
                        ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument,
                        ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal, ByVal isTransaccion As String,
                        ByVal isRef2 As String, ByVal isDato1 As String, ByVal isDato2 As String, Optional ByVal ioSolicitud As ProyVentas = Nothing,
                        Optional idPrestamo As String = "", Optional estado As String = "", Optional subestado As String = "",
                        Optional oCmdEjecutar As SqlCommand = Nothing) As XmlDocument

        Dim oMovimiento As Movimiento
        Dim oDoc As xml.XmlDocument
        ' Never assigned before use, so each Movimiento below receives 0 for this balance
        ' argument.
        Dim saldofinal As Double
        Dim cuentaDestino As Cuenta
        Dim cuentaOrigen As Cuenta
        Dim msgTransaccion, sSelect As String
        Dim odocRta As xml.XmlDocument
        Dim odocRtaXML As xml.XmlDocument

        Dim oNodes As xml.XmlNodeList
        Dim oNode, oItem As xml.XmlNode
        Dim sMsgBody, sMsgTo, sMsgFrom, sIdUsuario, sPasswordEnc, sPass As String
        Dim oSMSEleon As elibom.SendMessageWSService = New elibom.SendMessageWSService()
        Dim oDocConfig As New XmlDocument
        Dim objTokenSMS As csSmppWebServiceToken
        Dim objSMSWS As CsSmppWebService
        Dim respuestaTokenSMS As String
        Dim rtaSMS As String
        Dim sToken As String
        Dim ssiError As String = ""
        Dim sSMSDebug As Boolean = False
        ' Fallback credentials for the token-based SMS service, used when Configuracion.xml has no
        ' USER or PASS node.
        Dim UserSMSWS As String = "USUARIO_SMS"
        Dim PassSMSWS As String = "<SMS_WS_PASSWORD>"
        ' Both URLs stay empty unless the configuration supplies them, and the SMS clients receive
        ' them as given.
        Dim URLMAIL As String = "", URLTOKEN As String = ""
        ' Any load error text goes to ssiError; each lookup below keeps its default when its node
        ' is absent.
        oDocConfig = aoStorage.getXML("Configuracion.xml", ssiError)
        If Not oDocConfig.SelectSingleNode("/CONFIGURACION/USER") Is Nothing Then
            UserSMSWS = oDocConfig.SelectSingleNode("/CONFIGURACION/USER").InnerText
        End If
        If Not oDocConfig.SelectSingleNode("/CONFIGURACION/PASS") Is Nothing Then
            PassSMSWS = oDocConfig.SelectSingleNode("/CONFIGURACION/PASS").InnerText
        End If
        If Not oDocConfig.SelectSingleNode("/CONFIGURACION/URLTOKEN") Is Nothing Then
            URLTOKEN = oDocConfig.SelectSingleNode("/CONFIGURACION/URLTOKEN").InnerText
        End If
        If Not oDocConfig.SelectSingleNode("/CONFIGURACION/URLMAIL") Is Nothing Then
            URLMAIL = oDocConfig.SelectSingleNode("/CONFIGURACION/URLMAIL").InnerText
        End If
        ' DEBUG is compared after UCase, so "true" or "True" both turn on debug mode, in which no
        ' message is sent and the description gets a "DBG " prefix.
        oNode = oDocConfig.SelectSingleNode("/CONFIGURACION/SMS")
        If Not oNode.Attributes("DEBUG") Is Nothing Then
            If UCase(oNode.Attributes("DEBUG").InnerText) = "TRUE" Then
                sSMSDebug = True
            End If
        End If


        ' The Operaciones document placed in odocRta here is replaced by the Ejecutar response
        ' before it is ever read.
        goGlobales = RenveRex.Globales.GetInstance()
        odocRta = goGlobales.Operaciones
        ' All three branches build the same Movimiento; only "0031" does extra work first, sending
        ' a text to the number held in isDato2.
        Select Case isTransaccion
            Case "0022"
                oMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual,
                                         isTransaccion, isCuentaOrigen, saldofinal, isDescripcion, isTDocBen + "-" + isNDocBen, ixCategorias, idTasa, "")
            Case "0031"
                ' Normalises the phone number, so " 300-123 4567 " becomes "3001234567"; the
                ' cleaned value is also what gets stored in Dato2.
                isDato2 = Trim(isDato2)
                isDato2 = isDato2.Replace("-", "")
                isDato2 = isDato2.Replace(" ", "")
                If sSMSDebug = False Then
                    ' Ledgers in this list use the token-based service; every other ledger goes
                    ' through the elibom client.
                    Select Case gsIdKatios
                        Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                            ' The password is hashed with passwordEncryptSHA, exchanged for a
                            ' token, and the token sends the message; any exception is swallowed,
                            ' so a failed send does not stop the movement from being recorded.
                            Try
                                objTokenSMS = New csSmppWebServiceToken(URLTOKEN)
                                objSMSWS = New CsSmppWebService(URLMAIL)
                                sIdUsuario = UserSMSWS
                                sPass = PassSMSWS
                                sPasswordEnc = passwordEncryptSHA(sPass)
                                respuestaTokenSMS = objTokenSMS.generateToken(sIdUsuario, sPasswordEnc)
                                rtaSMS = objSMSWS.sendMessageOnline(sIdUsuario, respuestaTokenSMS, isDato2, "Notificacion", isDescripcion)
                            Catch ex As Exception
                            End Try

                        Case Else
                            idTotal = oSMSEleon.sendMessage("usuario.sms@proveedor.example", "<SMS_PASSWORD>", isDato2, isDescripcion)
                    End Select
                Else
                    ' In debug mode the prefix marks the recorded movement so test messages can be
                    ' told apart.
                    isDescripcion = "DBG " & isDescripcion
                End If


                oMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual,
                                             isTransaccion, isCuentaOrigen, saldofinal, isDescripcion, isTDocBen + "-" + isNDocBen, ixCategorias, idTasa, "")
            Case Else
                oMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual,
                                             isTransaccion, isCuentaOrigen, saldofinal, isDescripcion, isTDocBen + "-" + isNDocBen, ixCategorias, idTasa, "")
        End Select
        ' Session and caller values are copied onto the movement after construction because
        ' Ejecutar reads them when posting.
        oMovimiento.IPOrigen = gsIPOrigen
        oMovimiento.Ref2 = isRef2
        oMovimiento.Dato2 = isDato2
        oMovimiento.Dato1 = isDato1
        oMovimiento.Valor = idTotal
        oMovimiento.Observacion = String.Empty
        ' Observation comes from the sales request when one is given, otherwise it stays empty.
        If Not ioSolicitud Is Nothing Then oMovimiento.Observacion = ioSolicitud.Observacion
        Dim TasaIntUsuario As Double = 0

        ' Ejecutar posts the movement; an ERROR text of "0" in its response means success.
        odocRta = oMovimiento.Ejecutar

        ' Follow-up steps run only after a successful posting; a failed posting returns its own
        ' response at the end.
        If odocRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
            ' The code is trimmed here but not in the first Select, so "0022 " falls to Case Else
            ' above yet still matches "0022" here.
            Select Case isTransaccion.Trim
                Case "0021"
                    odocRtaXML = oMovimiento.AddSolicitud()
                Case "0022"
                    odocRtaXML = oMovimiento.AddSolicitudxFondo()
                Case "0023"
                    odocRtaXML = oMovimiento.UpdSolicitudxFondo("Propuesta")
                Case "0024"
                    odocRtaXML = oMovimiento.UpdSolicitudxFondo("Aceptada")
                    ' Code "0024" marks both the per-fund request and the request as accepted;
                    ' the request is updated only when the per-fund update succeeds.
                    If odocRtaXML.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then odocRtaXML = oMovimiento.UpdSolicitud("Aceptada")
                Case "0025"
                    odocRtaXML = oMovimiento.UpdSolicitudxFondo("Rechazada")
                ' Other codes have no follow-up; reusing the posting response lets the checks
                ' below see success.
                Case Else
                    odocRtaXML = odocRta
            End Select

            ' A CRVT step runs only when the code-specific step succeeded, so its failure is still
            ' seen; ioSolicitud and oCmdEjecutar are passed as given, and both default to Nothing.
            Select Case isDato2
                Case "CRVT"
                    If odocRtaXML.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then odocRtaXML = oMovimiento.addSolicitudPropia(ioSolicitud, oCmdEjecutar)
            End Select

            ' A failed follow-up returns its own error document; on success the caller gets the
            ' posting response, not the follow-up's.
            If odocRtaXML.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
                Return odocRtaXML
            End If
        End If
        Return odocRta
    End Function


    ''' <summary>
    ''' Needs an open transaction on oCmdEjecutar; isIdTrxPCuota is overwritten with isDato2, so the
    ''' caller's value is ignored and isDato2 becomes the movement's transaction code.
    ''' </summary>
    Public Function CRIngresoVentaV2MGR(ByVal idfecha As Date, ByVal isBeneficiario As String,
                        ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument,
                        ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                        ByVal isDato1 As String, ByVal isDato2 As String, ByVal isIdTrxPCuota As String,
                        ByVal oNCuenta As PrisaDex.Cuenta, ByVal oPrestamo As PrisaDex.Prestamos,
                        ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim oRta As New XmlDocument
        Dim osql As GSQL = New GSQL(gsConexion)
        Dim osqlkatios As FRNKatios = New FRNKatios(gsIdKatios)
        Dim idtasaInteresAgregada As Double
        Dim SSQL As String = ""
        Dim scampos As String = ""
        Dim xposiciones As Xml.XmlNodeList
        Dim xposicion As Xml.XmlNode
        Dim sctaDestino As String
        Dim dValor As Decimal
        Dim dVlrComprobante As Decimal
        Dim dPrevDate As Date = Nothing
        Dim idIdioma As Integer
        Dim bFound As Boolean = False
        Dim oDocAml As xml.XmlDocument
        Dim ssiError, sIdPrestamo, ssiDato1 As String
        Dim oXMLRespuesta As AdminXml
        Dim RTAPRSTSM, RTAPRSTRQ, RTAINRQTR, RTABSQLCTA, RTAXMLCTA, RTAPRSTSMQ, RTAPRSTXML, RTAINRQTRQ, RTAAGPCDESQLQ As XmlDocument
        Dim oDocConfig As New XmlDocument
        Dim bchkrenovable As Boolean
        Dim dMontoItem As Double
        Dim ierror As Long
        Dim ssiErrorAux As String
        Dim sMsgBody, sMsgTo, sMsgFrom As String
        Dim ipos As Integer
        Dim oDoc As xml.XmlDocument
        Dim oDocPrestxml As xml.XmlDocument = New xml.XmlDocument
        Dim odocRta2 As XmlDocument = New XmlDocument
        Dim OCuenta As Cuenta
        Dim oMovimiento As Movimiento
        Dim oPrestamoTC As PRSTSM
        Dim oFrnkatios As FRNKatios
        Dim oGsql As GSQL
        Dim oDocument As xml.XmlDocument
        Dim sExiste As String
        Dim sCuenta As String
        Dim sMessage As String
        Dim sNit As String
        Dim sTipoMov1, ErrMsg, sValor2, sValor1, NDocT As String
        Dim sIdPrestamoActivo As String = ""
        Dim sFondeaPorCliente As String = ""
        Dim sPrestamo2 As String = ""
        Dim oXMLAdmin As AdminXml
        Dim iCheck As Integer
        Dim sOperacion2 As String
        Dim OCuenta2 As Cuenta
        Dim sCuentasOpers As String
        Dim sGenerarPorcCat, sIDCuenta, sDatosOptimizacion As String
        Dim oDocTRx As XmlDocument
        Dim ssiMotor As String = ""
        Dim sCuentaDocto As String
        Dim dvalor2, dVlrComprobante1, dVlrComprobante2, dvalorAdicKT, dVlrAhorxKT, dvalorAcumKT, dValorFinalxKT, dvalorAmortxKT, dSaldoFinalxKT As Double
        Dim TDocT As String
        Dim msgError As Exception = Nothing
        Dim sMsgError, sModulo3 As String
        Dim bError As Boolean = False
        Dim dFechaDiaria As Date = Nothing
        Dim oDocTransaccion As XmlDocument
        Dim dIdDiario As Long
        Dim idiarioV2 As Long
        Dim dSaldoIniCta As Double
        Dim sTrxActualxKt As String = ""
        Dim dTasaDiaria As Double
        Dim odocTotPrest As XmlDocument
        Dim dFechaFin As Date

        Dim nodoxcategorias As XmlNodeList
        Dim nodocat As XmlNode
        Dim sCategoria As String
        Dim sTUsuario As String


        Dim iSaldoFinal As Double
        Dim dValorTotDb As Decimal
        Dim dValorTotCr As Decimal
        Dim estadosubestado As Object
        Dim sSubEstado As String = ""
        Dim dDiasxTraer As Double = 0
        Dim iDiasAmrtNIyF As Integer
        Dim oCuentaTotCap As Cuenta
        Dim oDocCta As XmlDocument
        Dim ssiErrorCta As String
        Dim dTasaDiaria2 As Double
        Dim oAdminXmlCta As AdminXml
        Dim sIdcuentaCapital As String
        Dim sNombreCuentaCapital As String
        Dim oDocumentocta As XmlDocument
        Dim iDiasDiferencia As Integer
        Dim dSaldoFinal As Double
        Dim rtaErr As String
        Dim odocTMP As XmlDocument
        Dim odoctransXML As xml.XmlDocument
        Dim TRxCreditoGenerico As String = "310001"
        Dim TRxCobroCtaGenerico As String = "195005"
        Dim TRxPagoCtaGenerico As String = "205005"
        Dim oDocuXMLCta As XmlDocument = New XmlDocument
        Dim odocRtaCta As XmlNode
        Dim sCuentaDstno As String
        oDocPrestxml = New XmlDocument
        goGlobales = RenveRex.Globales.GetInstance()
        'Block del proceso de acuerdo a los diferentes parametros
        isIdTrxPCuota = isDato2
        ' Without a command there is no transaction to work in; the error message carries
        ' dIdDiario, which is still 0 here.
        If oCmdEjecutar Is Nothing Then
            osql.closeConnection()
            Return goGlobales.ArmarRtaError("10002", dIdDiario & rtaErr)


        End If

        Try

            ' The root must carry an IdPrestamo attribute; if it is missing the exception reaches
            ' the outer handler and yields error 10008.
            sIdPrestamo = ixCategorias.DocumentElement.Attributes.GetNamedItem("IdPrestamo").Value

            ' A category node with Categoria "0" asks for a new account to be created before
            ' posting.
            If Not ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']") Is Nothing Then


                ' Only the part before the first "-" is kept, so "A-B" gives destination "A".
                sCuentaDstno = osqlkatios.get_CtivoFondo("0804", True).Split("-")(0)

                ' Copies oNCuenta with 0 in the balance position; IdUsuario is split on "-" into
                ' two values, so it must contain a hyphen, as in "CC-123".
                OCuenta = New Cuenta(gsConexion, gsIdKatios, oNCuenta.IdCuenta,
                                         oNCuenta.Nombre, oNCuenta.Categoria,
                                         0, oNCuenta.FechaInicial,
                                         oNCuenta.Saldoinicial, oNCuenta.Ref2,
                                         oNCuenta.Ref1, oNCuenta.Numero,
                                         oNCuenta.Moneda, oNCuenta.Conversion, oNCuenta.Tipo,
                                         oNCuenta.Tasa, oNCuenta.Ref3, oNCuenta.Ref4,
                                         oNCuenta.Ref5, oNCuenta.IdUsuario.Split("-").GetValue(0), oNCuenta.IdUsuario.Split("-").GetValue(1),
                                         False, "", "", sCuentaDstno)

                ' Inserts inside the caller's transaction; the reply's DESCRIPTION then replaces
                ' the "0" so the loop below posts against the new account.
                oDocTRx = OCuenta.Insertar(oCmdEjecutar)
                ixCategorias.DocumentElement.SelectSingleNode("CATEGORIAS[@Categoria='0']").Attributes.GetNamedItem("Categoria").Value = oDocTRx.DocumentElement.SelectSingleNode("DESCRIPCION").InnerText

            End If
            ' oDocTRx is set only when an account was inserted; account replies use "00000" for
            ' success, unlike the "0" of movement replies.
            If Not oDocTRx Is Nothing AndAlso oDocTRx.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") = False Then
                Throw New Exception("Error al insertar la cuenta")
            End If

            oMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual,
                                               isIdTrxPCuota, isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias)
            oMovimiento.IPOrigen = gsIPOrigen

            ' Ref2 takes the text after "Cuota ": for "Pago Cuota 3/12" InStr gives 6, and Mid
            ' from 12 returns "3/12".
            Dim iPosCuota As Integer = InStr(isDescripcion, "Cuota")
            If iPosCuota > 0 Then oMovimiento.Ref2 = Mid(isDescripcion, iPosCuota + 6)

            Dim valordebito As Decimal = 0
            Dim valorcredito As Decimal = 0

            ' The XPath is absolute, so the categories document must have RESPUESTA as its root.
            nodoxcategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")
            dValorTotCr = 0
            dValorTotDb = 0
            'Por cada nodo de categoria de cada cliente
            Dim NDocT1, TDocT1, IDProducto, Memo As String
            NDocT1 = String.Empty : TDocT1 = String.Empty : IDProducto = String.Empty : Memo = String.Empty
            ' Each node needs Categoria, Valor, NDocT, TDocT, IDProducto and Memo attributes; a
            ' missing one throws to the outer handler. Nodes with an empty Categoria are skipped
            ' and not counted in the totals.
            For Each nodocat In nodoxcategorias
                Try
                    'Agarrar las categorias para cargarlas a la trx de pago.
                    sCategoria = Trim(nodocat.Attributes("Categoria").InnerText)
                    dValor = Trim(nodocat.Attributes("Valor").InnerText)
                    NDocT1 = Trim(nodocat.Attributes("NDocT").InnerText)
                    TDocT1 = Trim(nodocat.Attributes("TDocT").InnerText)
                    IDProducto = Trim(nodocat.Attributes("IDProducto").InnerText)
                    Memo = Trim(nodocat.Attributes("Memo").InnerText)
                    If sCategoria <> "" Then
                        ' A category still "0" means the new account, so its id is used instead.
                        If sCategoria = 0 Then
                            sCategoria = OCuenta.IdCuenta
                        End If
                        OCuenta2 = goListaCuentas(sCategoria, "", oCmdEjecutar)
                        If Not OCuenta2 Is Nothing Then
                            If Not nodocat.Attributes.GetNamedItem("Operacion") Is Nothing Then
                                dValor = Trim(nodocat.Attributes("Valor").InnerText)
                                ' Only "DB" counts as a debit; any other operation value is added
                                ' to the credit total.
                                Select Case nodocat.Attributes.GetNamedItem("Operacion").Value
                                    Case "DB"
                                        dValorTotDb = dValorTotDb + dValor
                                    Case Else
                                        dValorTotCr = dValorTotCr + dValor
                                End Select
                                'Al XML del movimiento le adiciono las categorias
                                oMovimiento.AdicionarContabilidad(OCuenta2, nodocat.Attributes.GetNamedItem("Operacion").Value,
                                                                         dValor, NDocT1, TDocT1, IDProducto, Memo)
                            Else
                                Throw New Exception("No existe atributo Operacion")
                            End If
                        Else
                            Throw New Exception("Error al obtener cuenta")
                        End If
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            Next
            ' Posts only when debits equal credits: DB 100 against CR 60 and 40 passes, while an
            ' unequal split returns 10000 without posting.
            If dValorTotDb = dValorTotCr Then
                oDoc = oMovimiento.Ejecutar(oCmdEjecutar)
                oXMLAdmin = New AdminXml(oDoc)
                If (oXMLAdmin.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                    ' The two branches do the same loan work, but only this one commits the
                    ' command's transaction; the other checks that the loan loaded before changing
                    ' it.
                    If sSubEstado = "CSIN" Or sSubEstado = "PSIN" Or sSubEstado = "CTE" Or sSubEstado = "AHO" Then
                        ' idiarioV2 acts as a status after each of these calls: 0 means success
                        ' and anything else leads to an error.
                        oPrestamoTC = osqlkatios.get_OPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar, idiarioV2, "1")
                        oPrestamoTC.IdEstado = "ACTIVO"
                        oPrestamoTC.TDocFondeador = oPrestamo.TDocFondeador
                        oPrestamoTC.NDocFondeador = oPrestamo.NDocFondeador
                        oPrestamoTC.IdTipoPrestamo = oPrestamo.TipoPrestamo
                        oPrestamoTC.IdPrestamo = oPrestamo.IdPrestamo
                        oPrestamoTC.FechaInicial = Now
                        oPrestamoTC.IdProyectoVenta = oPrestamo.IdProyectoVenta
                        ' The journal id from the posting reply is copied onto the caller's loan
                        ' object before add_Venta uses it.
                        oPrestamo.IdDiario = oXMLAdmin.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario")
                        oDocPrestxml = oPrestamoTC.SalvarV2(oCmdEjecutar)
                        If oDocPrestxml.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                            ' Sale registration and the transaction-state update each run only
                            ' after the previous step left idiarioV2 at 0; any other value throws
                            ' and ends as error 10008.
                            add_Venta(odocRta2, oPrestamo, oCmdEjecutar, idiarioV2, rtaErr)
                            If idiarioV2 = 0 Then
                                updEstadoTRX(oCmdEjecutar, gsIdKatios, oPrestamo.IdPrestamo, idiarioV2, rtaErr)
                                If idiarioV2 = 0 Then
                                    oCmdEjecutar.Transaction.Commit()
                                    osql.closeConnection()
                                Else
                                    Throw New Exception("Error Registrando Proceso")
                                End If
                            Else
                                Throw New Exception("Error Registrando Proceso")
                            End If
                        Else
                            Throw New Exception("Error Registrando Proceso")
                        End If
                    Else
                        iSaldoFinal = 0
                        'Activar el prestamo que fue desemparejado = ACTIVOP
                        oPrestamoTC = osqlkatios.get_OPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar, idiarioV2, "1")
                        ' A failed load rolls back the caller's transaction and returns 10008
                        ' before the loan is changed.
                        If idiarioV2 <> 0 Then
                            oCmdEjecutar.Transaction.Rollback()
                            osql.closeConnection()
                            Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                        End If
                        oPrestamoTC.IdEstado = "ACTIVO"
                        oPrestamoTC.TDocFondeador = oPrestamo.TDocFondeador
                        oPrestamoTC.NDocFondeador = oPrestamo.NDocFondeador
                        oPrestamoTC.IdTipoPrestamo = oPrestamo.TipoPrestamo
                        oPrestamoTC.IdPrestamo = oPrestamo.IdPrestamo
                        oPrestamoTC.FechaInicial = Now
                        oPrestamoTC.IdProyectoVenta = oPrestamo.IdProyectoVenta
                        oPrestamo.IdDiario = oXMLAdmin.XmlTraerValor("/RESPUESTA/TRANSACCION/@IdDiario")
                        oDocPrestxml = oPrestamoTC.SalvarV2(oCmdEjecutar)
                        If oDocPrestxml.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                            add_Venta(odocRta2, oPrestamo, oCmdEjecutar, idiarioV2, rtaErr)
                            If idiarioV2 = 0 Then
                                updEstadoTRX(oCmdEjecutar, gsIdKatios, oPrestamo.IdPrestamo, idiarioV2, rtaErr)
                                If idiarioV2 = 0 Then
                                    osql.closeConnection()
                                Else
                                    Throw New Exception("Error Registrando Proceso")
                                End If
                            Else
                                Throw New Exception("Error Registrando Proceso")
                            End If
                        Else
                            Throw New Exception("Error Registrando Proceso")
                        End If

                    End If
                    ' Returns the posting reply wrapped by AdminXml, not the loan or sale
                    ' responses.
                    Return oXMLAdmin.xGetDocuemt
                Else
                    osql.closeConnection()
                    Return goGlobales.ArmarRtaError("10000", "")
                End If
            Else
                osql.closeConnection()
                Return goGlobales.ArmarRtaError("10000", "")
            End If
        Catch ex As Exception
            ' Any exception, including the ones thrown above, closes the connection and returns
            ' 10008 with the exception message; this handler does not roll back the transaction.
            osql.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try

    End Function

End Class
