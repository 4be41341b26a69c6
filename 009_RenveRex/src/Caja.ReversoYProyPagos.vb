' Posts accounting movements through Movimiento and answers with a RESPUESTA XML document.
' TRXReversoV2 reads the accounting headers and lines of an existing journal entry and loads every
' line into one shared Movimiento. A line posted as CR takes its Debito amount and a DB line takes
' its Credito amount. It then calls EjecutarReverso once per balanced header, passing each
' header's consecutive numbers on to the next, and turns any failure into a 10008 error response
' instead of throwing. AdministrativoProyPagos loads the SMS settings, may send an SMS for code
' 0031, executes the movement and, on success, runs a follow-up picked by the transaction code.
Imports System.Xml
Imports ElraZo
Imports PrisaDex


Partial Public Class Caja

#Region "Declaraciones"
#End Region

#Region "TRANSACCIONES REVERSO Y AJUSTES"

    ''' <summary>
    ''' Reverses journal entry isIdDiario using the caller's oCmdEjecutar for every data call and
    ''' returns the last EjecutarReverso response. The RVVENTA and RVCOMPRA actions also run a
    ''' stored procedure before returning. sCtivo, sCodCtivo and bConsultaConsecutivoPapa are the
    ''' starting values for the first header and are overwritten as headers are posted. Every
    ''' exception, including one raised inside the loops, ends in the catch below as a 10008 error
    ''' document.
    ''' </summary>
    Public Function TRXReversoV2(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, _
                            ByVal isDato1 As String, ByVal isDato2 As String, ByVal isReferencia As String, isIdTrx As String, ByVal isAccion As String, ByVal isIdDiario As Long, ByVal isCuentaOrigen As String, _
                             ByVal oCmdEjecutar As Data.SqlClient.SqlCommand, ByVal isIdSeguimiento As String, Optional ByVal tHerencia As String = "P", Optional ByVal sCtivo As String = "0", Optional sCodCtivo As String = "0", Optional ByVal iObservacion As String = "", Optional bConsultaConsecutivoPapa As Boolean = False) As XmlDocument

        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lxResp As New XmlDocument
        Dim lbEntro As Boolean = False
        Dim lcParamAdd As String = String.Empty
        Dim lcTerceroAdd As String = String.Empty
        Dim lcIdProductoAdd As String = String.Empty
        Dim lcMemoAdd As String = String.Empty
        goGlobales = Globales.GetInstance()

        Try
            ' One Movimiento serves every header in the loop below, so it receives the accounting
            ' lines of all headers through AdicionarContabilidad.
            Dim loMovimiento As New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isIdTrx, isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias)

            loMovimiento.IPOrigen = gsIPOrigen
            loMovimiento.NdocUsuarioActivo = gsUsuarioActual
            loMovimiento.TdocUsuarioActivo = "1"

            loMovimiento.Dato1 = isDato1
            loMovimiento.Dato2 = isDato2
            loMovimiento.NDoc = gsUsuarioActual
            loMovimiento.TDoc = "1"
            loMovimiento.Ref2 = isReferencia
            loMovimiento.THerencia = tHerencia
            loMovimiento.Observacion = iObservacion
            ' A non-numeric or empty tracking id leaves IdSeguimiento at whatever Movimiento sets
            ' by default.
            If IsNumeric(isIdSeguimiento) Then
                loMovimiento.IdSeguimiento = CDec(isIdSeguimiento)
            End If

            Dim lnConsecutivo As Long

            Dim lcCtivo As String
            Dim lcCodCtivo As String
            Dim lcIdDiario As String
            Dim lcIdEnc As String
            Dim lcRef As String
            Dim lnValor As Decimal
            Dim lnSaldo As Decimal

            lnConsecutivo = 0

            Dim loXmlDetalle As XmlDocument
            Dim lxXmlEnc As XmlNodeList
            Dim lxXmlContaDetalle As XmlDocument
            Dim lcValor As String
            Dim lnSum As Decimal
            Dim lnSumDb As Decimal
            Dim lnSumCr As Decimal

            Dim lnValor2 As Decimal
            Dim lcIdCuenta As String
            Dim bEsTransaccionAux As Boolean
            Dim sIdTransaccionOriginal As String

            Dim lnError As Long
            Dim loCuenta As Cuenta
            Dim lcTercero As String
            Dim lcTDocTercero As String
            Dim lcIDProducto As String
            Dim lcMemo As String
            Dim lxResp1 As XmlDocument = New XmlDocument()

            loXmlDetalle = New XmlDocument
            Dim loFRN As FRNKatios = New FRNKatios(gsIdKatios)
            ' Each ContaENC node is one accounting header of the entry being reversed. Its
            ' attributes Ctivo, CodCtivo, IdTrx, IdEncabezado, Referencia, Valor and Saldo are all
            ' read below, so a missing attribute raises an exception and ends in the 10008
            ' response.
            loXmlDetalle = loFRN.get_DetalleEncabezadoContabilidad(isIdDiario, oCmdEjecutar)

            For Each lxXmlEncaItem As Xml.XmlNode In loXmlDetalle.DocumentElement.SelectNodes("ContaENC")

                lbEntro = True

                lcValor = String.Empty
                ' Sums restart for each header, so the balance check compares only that header's
                ' lines.
                lnSum = 0
                lnSumCr = 0
                lnSumDb = 0

                ' A blank or non-numeric Ctivo becomes 0 instead of failing the conversion. For
                ' example, "" gives 0 and " 15 " gives 15. CodCtivo below follows the same rule.
                If lxXmlEncaItem.Attributes.GetNamedItem("Ctivo").Value.Trim() <> String.Empty AndAlso IsNumeric(lxXmlEncaItem.Attributes.GetNamedItem("Ctivo").Value.Trim()) Then

                    lcCtivo = CType(lxXmlEncaItem.Attributes.GetNamedItem("Ctivo").Value.Trim(), Long)

                Else
                    lcCtivo = 0
                End If
                If lxXmlEncaItem.Attributes.GetNamedItem("CodCtivo").Value.Trim() <> String.Empty AndAlso IsNumeric(lxXmlEncaItem.Attributes.GetNamedItem("CodCtivo").Value.Trim()) Then

                    lcCodCtivo = CType(lxXmlEncaItem.Attributes.GetNamedItem("CodCtivo").Value.Trim(), Long)

                Else
                    lcCodCtivo = 0
                End If

                ' lcIdDiario starts as the header's IdTrx. If that transaction's detail carries a
                ' non-empty TrxAux, the auxiliary id is used for the reversal instead and the
                ' reversal is marked as auxiliary.
                lcIdDiario = lxXmlEncaItem.Attributes.GetNamedItem("IdTrx").Value.Trim()
                Dim lXmlDoc As XmlDocument = New XmlDocument
                lXmlDoc = loFRN.getDetalleTRX(lcIdDiario)
                Dim bEsTransaccionAux2 As Boolean = False
                If Not lXmlDoc.SelectSingleNode("/RESPUESTA/row/@TrxAux") Is Nothing AndAlso Not lXmlDoc.SelectSingleNode("/RESPUESTA/row/@TrxAux").InnerText.Trim().Equals(String.Empty) Then
                    lcIdDiario = lXmlDoc.SelectSingleNode("/RESPUESTA/row/@TrxAux").InnerText.Trim()
                    bEsTransaccionAux2 = True
                End If

                lcIdEnc = lxXmlEncaItem.Attributes.GetNamedItem("IdEncabezado").Value.Trim()
                lcRef = lxXmlEncaItem.Attributes.GetNamedItem("Referencia").Value.Trim()
                ' Valor and Saldo must convert to Decimal. Blank or non-numeric text throws here.
                lnValor = CType(lxXmlEncaItem.Attributes.GetNamedItem("Valor").Value.Trim(), Decimal)
                lnSaldo = CType(lxXmlEncaItem.Attributes.GetNamedItem("Saldo").Value.Trim(), Decimal)

                ' Lines are fetched for the original diary id isIdDiario and this header, not for
                ' the possibly substituted lcIdDiario.
                lxXmlContaDetalle = loFRN.get_DetalleContabilidad(isIdDiario, lcIdEnc, oCmdEjecutar)

                Dim lxXmlDetails As Xml.XmlNodeList = lxXmlContaDetalle.DocumentElement.SelectNodes("ContaDetalle")

                ' Lines with an empty IdCuenta are skipped and count toward neither sum. An
                ' unknown account or a line without DBCR throws and aborts the whole reversal.
                For Each lxItem As Object In lxXmlDetails
                    Try
                        lcIdCuenta = Trim(lxItem.Attributes("IdCuenta").value)
                        lnValor2 = CType(Trim(lxItem.Attributes("Valor").value), Decimal)
                        lcTercero = Trim(lxItem.Attributes("Tercero").value)
                        lcTDocTercero = Trim(lxItem.Attributes("TDocTercero").value)
                        lcIDProducto = Trim(lxItem.Attributes("IDProducto").value)
                        lcMemo = Trim(lxItem.Attributes("Memo").value)
                        If (lcIdCuenta <> "") Then

                            loCuenta = goListaCuentas.Item(lcIdCuenta, "", oCmdEjecutar)
                            If (Not loCuenta Is Nothing) Then
                                If lxItem.Attributes.GetNamedItem("DBCR") IsNot Nothing Then
                                    ' A DBCR of "2" posts the line as CR. Any other value posts it
                                    ' as DB.
                                    lcValor = If(lxItem.Attributes.GetNamedItem("DBCR").Value.Equals("2"), "CR", "DB")

                                    ' The amount comes from the opposite column of the side being
                                    ' posted. For example, a DBCR=2 line with Debito 100 adds 100
                                    ' to lnSumDb, and a DBCR=1 line with Credito 100 adds 100 to
                                    ' lnSumCr, so the header balances at 100 = 100.
                                    If (lcValor.ToUpper.Equals("CR")) Then
                                        lnValor2 = CType(Trim(lxItem.Attributes("Debito").value), Decimal)
                                        lnSumDb += lnValor2
                                    Else
                                        lnValor2 = CType(Trim(lxItem.Attributes("Credito").value), Decimal)
                                        lnSumCr += lnValor2
                                    End If

                                    loMovimiento.AdicionarContabilidad(loCuenta, lcValor, lnValor2, lcTercero, lcTDocTercero, lcIDProducto, lcMemo)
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


                ' An unbalanced header posts no reversal and throws, ending in the 10008
                ' response.
                If lnSumDb = lnSumCr Then

                    ' The first pair of consecutive arguments is the parent pair: the caller's
                    ' values for the first header, then the values kept from the previous header.
                    ' The second pair is this header's own Ctivo and CodCtivo.
                    lxResp = loMovimiento.EjecutarReverso(lcIdDiario, lcIdEnc, CType(sCodCtivo, Integer), CType(sCtivo, Long), CType(lcCodCtivo, Integer), _
                                                           CType(lcCtivo, Long), lnConsecutivo, lcRef, lnValor, lnSaldo, oCmdEjecutar, bConsultaConsecutivoPapa, bEsTransaccionAux2)

                    ' The values just used are carried forward, so the next header's
                    ' EjecutarReverso receives lnConsecutivo and this header's CodCtivo as its
                    ' parent pair.
                    sCtivo = lnConsecutivo
                    sCodCtivo = CType(lcCodCtivo, Integer)

                    Dim xGetDocumento As XmlDocument = lxResp
                    Dim lxAdmin As AdminXml = New AdminXml(xGetDocumento)

                    ' Any non-zero ERROR in the response stops the loop, so later headers are not
                    ' posted.
                    lnError = lxAdmin.XmlTraerValor("/RESPUESTA/ERROR")

                    If lnError = 0 Then

                    Else
                        Throw New Exception("Error al procesar la transacción")
                    End If

                    ' Only the first posted header receives the caller's bConsultaConsecutivoPapa.
                    ' Every later header gets False.
                    bConsultaConsecutivoPapa = False

                Else
                    Throw New Exception("El encabezado " & lcIdEnc & " no está balanceado")
                End If

            Next

            ' When the entry has no ContaENC header, one reversal is still posted. Both sums are
            ' then Decimal zero, so the check always passes, and the header locals are still
            ' Nothing, which the conversions turn into 0.
            If Not lbEntro Then

                If lnSumDb = lnSumCr Then
                    lxResp = loMovimiento.EjecutarReverso(lcIdDiario, lcIdEnc, CType(sCodCtivo, Integer), CType(sCtivo, Long), CType(lcCodCtivo, Integer), _
                                                      CType(lcCtivo, Long), lnConsecutivo, lcRef, lnValor, lnSaldo, oCmdEjecutar, bConsultaConsecutivoPapa, bEsTransaccionAux)

                    sCtivo = lnConsecutivo
                    sCodCtivo = CType(lcCodCtivo, Integer)

                    Dim xGetDocumento As XmlDocument = lxResp
                    Dim lxAdmin As AdminXml = New AdminXml(xGetDocumento)

                    lnError = lxAdmin.XmlTraerValor("/RESPUESTA/ERROR")

                    If lnError = 0 Then

                    Else
                        Throw New Exception("Error al procesar la transacción")
                    End If

                    bConsultaConsecutivoPapa = False
                End If


            End If

            ' lnError is 0 here when every posted reversal reported no error.
            If lnError = 0 Then

                ' The final response must contain a TRANSACCION element with an IdDiario
                ' attribute. Otherwise this line throws and the result becomes the 10008 error.
                Dim loDiario As Long = lxResp.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value

                ' The three PADRE actions and any unlisted action fall through to the generic
                ' return below. Only RVVENTA and RVCOMPRA run extra database work.
                Select Case isAccion

                    Case "RVVENTAPADRE"

                    Case "RVCOMPRAPADRE"

                    Case "RVPAGOPADRE"

                    Case "RVVENTA"


                        Dim lXm_Prestamos As New DataSet
                        Dim lsParPrestamos As New SqlClient.SqlParameter
                        ' The command is reused from the reversal calls above, so its type,
                        ' parameters and text are reset before the stored procedure runs on it.
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure
                        oCmdEjecutar.Parameters.Clear()
                        oCmdEjecutar.CommandText = "SP_RVVENTA"


                        lsParPrestamos = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                        lsParPrestamos.Value = gsIdKatios

                        lsParPrestamos = oCmdEjecutar.Parameters.Add("@IDDiario", SqlDbType.BigInt)
                        ' The procedure receives the original diary id isIdDiario, not the id of
                        ' the new reversal.
                        lsParPrestamos.Value = isIdDiario


                        Dim lcMensaje
                        Dim lnError2


                        'Ejecutar SP
                        loGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lnError2, lcMensaje)
                        ' A non-zero procedure error throws and yields the 10008 response. This
                        ' method does not undo the reversal postings already made above.
                        If lnError2 = 0 Then

                            Dim xGetDocumento As XmlDocument = lxResp
                            Dim lxAdmin As AdminXml = New AdminXml(xGetDocumento)

                            lnError = lxAdmin.XmlTraerValor("/RESPUESTA/ERROR")

                            TRXReversoV2 = lxAdmin.xGetDocuemt
                            Exit Function

                        Else
                            Throw New Exception("Error actualizando estado CREADO en el prestamo")
                        End If


                    ' Runs the same steps as RVVENTA but calls SP_RVCOMPRA.
                    Case "RVCOMPRA"


                        Dim lXm_Prestamos As New DataSet
                        Dim lsParPrestamos As New SqlClient.SqlParameter
                        oCmdEjecutar.CommandType = CommandType.StoredProcedure
                        oCmdEjecutar.Parameters.Clear()
                        oCmdEjecutar.CommandText = "SP_RVCOMPRA"


                        lsParPrestamos = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                        lsParPrestamos.Value = gsIdKatios

                        lsParPrestamos = oCmdEjecutar.Parameters.Add("@IDDiario", SqlDbType.BigInt)
                        lsParPrestamos.Value = isIdDiario


                        Dim lcMensaje
                        Dim lnError2


                        'Ejecutar SP
                        loGSQL.sql_EjecutaSPQuery(oCmdEjecutar, lnError2, lcMensaje)

                        If lnError2 = 0 Then
                            Dim xGetDocumento As XmlDocument = lxResp
                            Dim lxAdmin As AdminXml = New AdminXml(xGetDocumento)


                            lnError = lxAdmin.XmlTraerValor("/RESPUESTA/ERROR")

                            TRXReversoV2 = lxAdmin.xGetDocuemt
                            Exit Function

                        Else
                            Throw New Exception("Error actualizando estado CREADO en el prestamo")
                        End If

                End Select

            End If

            ' Reached for every action other than RVVENTA and RVCOMPRA. It returns the last
            ' EjecutarReverso response.
            Dim xGetDocumento1 As XmlDocument = lxResp
            Dim lxAdmin1 As AdminXml = New AdminXml(xGetDocumento1)

            TRXReversoV2 = lxAdmin1.xGetDocuemt


        Catch ex As Exception
            ' Every failure, whether from data access, conversion, an unbalanced header or a
            ' non-zero ERROR, is reported with code 10008 and the exception message.
            TRXReversoV2 = goGlobales.ArmarRtaError("10008", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Executes an administrative movement for beneficiary isTDocBen concatenated with isNDocBen
    ''' and returns the movement response, or the follow-up response when that follow-up fails.
    ''' Exceptions here are not caught, so a missing configuration node or an ERROR node missing
    ''' from a response reaches the caller.
    ''' </summary>
    Public Function AdministrativoProyPagos(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, _
                            ByVal isCuentaOrigen As String, ByVal idTasa As Decimal, ByVal isTransaccion As String, ByVal isRef2 As String, ByVal isDato1 As String, ByVal isDato2 As String, Optional ByVal ioSolicitud As ProyPagos = Nothing, Optional ByVal idPrestamo As String = "", Optional ByVal estado As String = "", Optional ByVal subestado As String = "") As XmlDocument

        Dim lxResp As XmlDocument

        Dim lnMonto As Double
        Dim lnConsecutivo As Long
        Dim loMovimiento As Movimiento
        Dim loCuenta As Cuenta
        Dim llEsObli As Boolean
        Dim llIniObli As Boolean
        Dim loCuentaIva As Cuenta
        Dim loCuentaBase As Cuenta
        Dim llCausado As Boolean
        Dim llReversoVenta As Boolean
        Dim llPago As Boolean
        Dim loRefCuenta As String
        Dim loRefProducto As String
        Dim loRefOpcion As String
        Dim loRechazo As Movimiento

        Dim lnTasaIva As Decimal
        Dim lnTasaRiva As Decimal
        Dim lnTasaReteica As Decimal

        Dim oSmpp As New elibom.SendMessageWSService
        Dim fResult As String
        Dim lxConfig As New XmlDocument
        Dim lcPath As String = ""
        Dim lxResp1 As XmlDocument
        Dim lxOperaciones As XmlDocument
        Dim lcUsrSms As String
        Dim lcPswSms As String
        Dim lcUrlToken As String
        Dim lcUrlMail As String


        Dim xService As CsSmppWebService
        Dim xToken As csSmppWebServiceToken

        Dim lcToken As String
        Dim lcRes As String
        Dim lcPassMD5 As String
        Dim lbDebug As Boolean = False
        goGlobales = Globales.GetInstance()

        Dim lcUser As String = "usuario_sms"
        Dim lcPwd As String = "<SMPP_PASSWORD>"
        Dim lifResult As String
        Dim lcType As String
        Dim lrrDetails As String
        Dim lifSMPP As String
        Dim lifCode As String

        lcUrlToken = ""
        lcUrlMail = ""


        ' Configuracion.xml supplies USER, PASS, URLTOKEN and URLMAIL. Each one is read only if
        ' its node is present, otherwise the initial value above is kept.
        lxResp1 = aoStorage.getXML("Configuracion.xml", lcPath)

        Dim ltDoc As XmlNode


        If Not lxResp1.SelectSingleNode("/CONFIGURACION/USER") Is Nothing Then
            lcUser = lxResp1.SelectSingleNode("/CONFIGURACION/USER").InnerText
        End If

        If Not lxResp1.SelectSingleNode("/CONFIGURACION/PASS") Is Nothing Then
            lcPwd = lxResp1.SelectSingleNode("/CONFIGURACION/PASS").InnerText
        End If

        If Not lxResp1.SelectSingleNode("/CONFIGURACION/URLTOKEN") Is Nothing Then
            lcUrlToken = lxResp1.SelectSingleNode("/CONFIGURACION/URLTOKEN").InnerText
        End If

        If Not lxResp1.SelectSingleNode("/CONFIGURACION/URLMAIL") Is Nothing Then
            lcUrlMail = lxResp1.SelectSingleNode("/CONFIGURACION/URLMAIL").InnerText
        End If

        xToken = New csSmppWebServiceToken(lcUrlToken)
        xService = New CsSmppWebService(lcUrlMail)


        ' The /CONFIGURACION/SMS node must exist, because its attributes are read without a null
        ' check. DEBUG is honoured only when its text is "TRUE" in any letter case.
        ltDoc = lxResp1.SelectSingleNode("/CONFIGURACION/SMS")

        If Not ltDoc.Attributes.GetNamedItem("DEBUG") Is Nothing Then
            If UCase(ltDoc.Attributes.GetNamedItem("DEBUG").InnerText) = "TRUE" Then
                lbDebug = True
            End If
        End If

        goGlobales = Globales.GetInstance()
        lxOperaciones = goGlobales.Operaciones
        ' The 0022 and Case Else branches build the same movement. Only 0031 adds SMS handling
        ' before building it. This comparison uses isTransaccion untrimmed, while the follow-up
        ' selection below trims it.
        Select Case isTransaccion
            Case "0022"
                ' lnMonto is never assigned, so the constructor receives 0. The real amount is set
                ' through Valor after the Select.
                loMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, lnMonto, isDescripcion, isTDocBen & "" & isNDocBen, ixCategorias, idTasa, "")
            Case "0031"
                'Envia sms para avisar de pago de Cupón.
                isDato2 = Trim(isDato2)
                isDato2 = isDato2.Replace("-", "")
                isDato2 = isDato2.Replace(" ", "")

                If Not lbDebug Then
                    Select Case gsIdKatios
                        ' These organizations send no SMS, so fResult stays Nothing and idTotal
                        ' becomes 0.
                        Case "ORG", "CERT", "VENTAS", "FABRICAM2"

                        ' Token-based sending. The configured password goes through
                        ' passwordEncryptSHA before generateToken is called. Any failure is
                        ' swallowed, and fResult keeps whatever value it had.
                        Case "ORIGINAR", "USC", "CEXP"
                            Try
                                lcUser = lcUser
                                lcPwd = lcPwd
                                lcPassMD5 = passwordEncryptSHA(lcPwd)
                                lcToken = xToken.generateToken(lcUser, lcPassMD5)
                                fResult = xService.sendMessageOnline(lcUser, lcToken, isDato2, "Notificacion", isDescripcion)
                            Catch ex As Exception

                            End Try
                        Case Else
                            fResult = oSmpp.sendMessage("usuario.sms@empresa.example", "<ELIBOM_PASSWORD>", isDato2, isDescripcion)
                    End Select
                    ' The send result replaces the requested total. A numeric string such as
                    ' "12345" becomes Valor 12345, while non-numeric text throws an
                    ' InvalidCastException to the caller.
                    idTotal = fResult
                Else
                    ' In debug mode nothing is sent and idTotal is left unchanged. Only the
                    ' description is marked.
                    isDescripcion = "DBG " + isDescripcion
                End If
                loMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, lnMonto, isDescripcion, isTDocBen & "" & isNDocBen, ixCategorias, idTasa, "")
            Case Else
                loMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, lnMonto, isDescripcion, isTDocBen & "" & isNDocBen, ixCategorias, idTasa, "")
        End Select

        loMovimiento.IPOrigen = gsIPOrigen
        loMovimiento.Ref2 = isRef2
        loMovimiento.Dato2 = isDato2
        loMovimiento.Dato1 = isDato1
        loMovimiento.Valor = idTotal
        loMovimiento.Observacion = String.Empty

        Dim imp As Double = 0
        ' Ejecutar posts the movement. The follow-ups below run only when its ERROR text is
        ' exactly "0".
        lxResp = loMovimiento.Ejecutar()

        If lxResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then 'Valida si la transacción es exitosa.
            Select Case isTransaccion.Trim()
                Case "0021"
                    lxResp1 = loMovimiento.AddSolicitud()
                Case "0022"
                    lxResp1 = loMovimiento.AddSolicitudxFondo()
                Case "0023"
                    lxResp1 = loMovimiento.UpdSolicitudxFondo("Propuesta")
                Case "0024"
                    ' Both the fund proposal and the request become Aceptada. The request is
                    ' updated only after the fund proposal succeeds; the last response is checked below.
                    lxResp1 = loMovimiento.UpdSolicitudxFondo("Aceptada")
                    If lxResp1.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                        lxResp1 = loMovimiento.UpdSolicitud("Aceptada")
                    End If
                Case "0025"
                    lxResp1 = loMovimiento.UpdSolicitudxFondo("Rechazada")
                ' Codes without a follow-up reuse the movement response, so the check below passes
                ' for them.
                Case Else
                    lxResp1 = lxResp
            End Select

            Select Case isDato2
                Case "CRVT"
                Case Else
            End Select

            ' A failed follow-up response is returned in place of the successful movement
            ' response. The movement itself is not undone here.
            If Not lxResp1.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                Return lxResp1
            End If
        End If

        ' Reached on success, on a failed Ejecutar, or when the follow-up succeeded. In each of
        ' these cases the Ejecutar response is returned.
        Return lxResp

    End Function

#End Region


#Region "Procesos"
#End Region

End Class
