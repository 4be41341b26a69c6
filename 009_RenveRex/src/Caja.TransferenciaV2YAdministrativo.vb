' Posts two kinds of cash operations for the Caja class and answers each with an XML response
' document. TransferenciaV2 works inside one SQL transaction. It converts the amount by a rate,
' turns each category into an accounting entry using rules from goGlobales.Operaciones, books any
' exchange difference and checks the total. It then executes the movement and recalculates
' accounts or updates a loan before it commits. Administrativo may send a text message, builds a
' Movimiento and creates its journal transaction. It then registers a novedad and updates requests
' by transaction code and by isDato2. Both read shared globals: gsConexion, goListaCuentas,
' gsIdKatios and the current user and IP.
#If Not DEBUG Then
Imports wnvhtmltopdf
Imports wnvpdfmerge
#End If
Imports System.Security.Cryptography
Imports System.Xml
Imports IDAutomation.NET
Imports RenveRex.elibom

Partial Public Class Caja

    ''' <summary>
    ''' Moves idTotal from isCuentaOrigen to the accounts named in ixCategorias. Every exit after
    ''' the transaction opens either commits or rolls back and then closes the GSQL connection.
    ''' Errors come back as documents built by ArmarRtaError and are not thrown to the caller. The
    ''' codes are 10002 when the transaction cannot be opened, 10020 when the difference account is
    ''' missing, 10000 for total or recalculation failures, 10008 for any exception, and 10008 with
    ''' a message when a loan cannot be loaded.
    ''' </summary>
    Public Function TransferenciaV2(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal, ByVal isTransaccion As String, ByVal isDato1 As String, ByVal isDato2 As String) As XmlDocument
        Dim ldCategorias As XmlNodeList
        Dim lnCategoriaNodo As XmlNode
        Dim lsCategoria As String
        Dim lnDupla As XmlNode
        Dim lnDupla2 As XmlNode
        Dim lnDatoscabecera As XmlNode
        Dim lnTransaccion As XmlNode
        Dim lsMonedaOrigen As String
        Dim lsMonedaDestino As String
        Dim lsOpOrigen As String
        Dim lsOpDestino As String
        Dim ldValor As Double
        Dim lsLlaveOrigen As String
        Dim lsLlaveDestino As String
        Dim ldTotalDebito As Double
        Dim ldValorNeto As Double
        ' Initialized but not read again below.
        Dim ldTotalAcumuladoOriginal As Double = idTotal
        Dim ldAcumuladoEnMoneda As Double = idTotal
        Dim lbRequiereDif As Boolean
        Dim lbRequiereRecalculacion As Boolean
        Dim lbError As Boolean = False
        Dim ldValorDiferencia As Double
        Dim loObtenerCuenta As Cuenta
        Dim loOrigen As Cuenta
        Dim loingreso As Movimiento
        Dim loPrestamo As RenveRex.Prestamo
        Dim lsSql As String
        Dim lsMsg As String
        Dim loGSQL As New GSQL(gsConexion)
        Dim liError As Integer
        Dim llIdDiario As Long
        Dim lsError As String
        Dim loTransaccion As SqlClient.SqlCommand
        Dim loXMLResultadoTransaccion As XmlDocument
        Dim loXMLResultado As XmlDocument
        Dim loSaldosCambios As New XmlDocument
        Dim loContabilidad As New XmlDocument

        goGlobales = Globales.GetInstance()

        ' A Nothing command returns error 10002 before the Try block, so there is nothing to roll
        ' back at that point.
        loTransaccion = loGSQL.crearTransaccion(llIdDiario, lsError)
        If loTransaccion Is Nothing Then
            loGSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10002", llIdDiario & lsError)
        End If
        Try
            Dim loRetornar As XmlDocument
            loRetornar = goGlobales.Operaciones

            loOrigen = goListaCuentas.Item(isCuentaOrigen, "")
            If loOrigen Is Nothing Then Throw New Exception("Error al obtener cuenta")
            ' Sets up the two amounts used below. ldValorNeto is the amount in the origin's units
            ' and ldValorDiferencia is the amount converted to COPESO. With no rate (idTasa <= 0)
            ' both stay equal to idTotal.
            ldValorNeto = idTotal
            ldValorDiferencia = idTotal
            lbRequiereDif = False
            ' Code 0011 with a rate always converts by multiplication, whatever the origin
            ' currency. For example, idTotal 100 at idTasa 4000 gives ldValorDiferencia 400000.
            If isTransaccion = "0011" And idTasa > 0 Then
                ldValorDiferencia = Math.Round(idTotal * idTasa, 2)
                ldValorNeto = idTotal
            Else
                If idTasa > 0 Then
                    If loOrigen.Moneda = "COPESO" Then
                        ldValorNeto = idTotal
                        ldValorDiferencia = Math.Round(idTotal * idTasa, 2)
                    Else
                        ldValorNeto = Math.Round(idTotal / idTasa, 2)
                        ldValorDiferencia = idTotal
                    End If
                End If
            End If


            ' The movement is created with the converted amount, not idTotal or ldValorNeto.
            loingreso = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, ldValorDiferencia, isDescripcion, isBeneficiario, ixCategorias, idTasa, "")
            loingreso.IPOrigen = gsIPOrigen
            loingreso.Dato1 = isDato1
            loingreso.Dato2 = isDato2


            ldTotalDebito = 0
            ' The absolute XPath expects a RESPUESTA root whose CATEGORIAS children each carry
            ' Categoria and Valor attributes. A missing attribute or a non-numeric Valor throws,
            ' and the outer Catch turns that into error 10008.
            ldCategorias = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")

            Dim ldDiferencia As Decimal
            ldDiferencia = 0
            Dim lbRecalculacion As Boolean = False
            For Each lnCategoriaNodo In ldCategorias
                Try
                    lsCategoria = Trim(lnCategoriaNodo.Attributes("Categoria").InnerText)
                    ldValor = Trim(lnCategoriaNodo.Attributes("Valor").InnerText)

                    ' Rows with a blank Categoria are skipped entirely. They add no entry and do
                    ' not count toward ldTotalDebito.
                    If lsCategoria <> "" Then
                        loObtenerCuenta = goListaCuentas.Item(lsCategoria, "", loTransaccion)
                        If loObtenerCuenta Is Nothing Then Throw New Exception("Error al obtener cuenta")

                        lsMonedaDestino = loObtenerCuenta.Moneda

                        ' Looks up the Operacion rule keyed by the first character of the origin
                        ' and destination category codes. Op1 tells how the origin is posted and
                        ' Op2 tells how the destination is posted. When no rule matches, both stay
                        ' empty, so this row posts nothing and is left out of ldTotalDebito.
                        lnDupla = loRetornar.DocumentElement.SelectSingleNode("/Operaciones/Operacion[@O='" & loOrigen.Categoria.Substring(0, 1) & "' and @D='" & loObtenerCuenta.Categoria.Substring(0, 1) & "']")
                        lsOpOrigen = ""
                        lsOpDestino = ""
                        If Not lnDupla Is Nothing Then
                            lsOpOrigen = Trim(lnDupla.Attributes("Op1").InnerText)
                            lsOpDestino = Trim(lnDupla.Attributes("Op2").InnerText)
                        Else
                        End If
                        ' Any row whose currency differs from the origin's marks the transfer as
                        ' needing the recalculation path after execution.
                        If loOrigen.Moneda <> loObtenerCuenta.Moneda Then
                            lbRequiereDif = True
                            If loOrigen.Moneda <> "COPESO" Then
                                loOrigen.UltTasa = idTasa
                                ' For a foreign origin posted with rule "R", the difference is the
                                ' row value minus its foreign amount at the account's last cost.
                                ' For example, ldValor 400000, idTasa 4000 and UltCosto 3900 give
                                ' 400000 - 100 * 3900 = 10000. That is added for categories
                                ' starting with 1 or 4 and subtracted otherwise.
                                If lsOpOrigen = "R" Then
                                    If loOrigen.Categoria.Substring(0, 1) = "1" Or loOrigen.Categoria.Substring(0, 1) = "4" Then
                                        ldDiferencia += Math.Round(ldValor - Math.Round(ldValor / idTasa, 2) * loOrigen.UltCosto, 2)
                                    Else
                                        ldDiferencia += Math.Round(ldValor - Math.Round(ldValor / idTasa, 2) * loOrigen.UltCosto, 2) * -1
                                    End If
                                    lbRecalculacion = True
                                End If
                            End If
                            If loObtenerCuenta.Moneda <> "COPESO" Then
                                loObtenerCuenta.UltTasa = idTasa
                                ' The same calculation applies to a foreign destination, but here
                                ' ldValor is already in foreign units. For example, 100 * 4000 -
                                ' 100 * 3900 = 10000, with the same sign rule by first category
                                ' digit.
                                If lsOpDestino = "R" Then
                                    If loObtenerCuenta.Categoria.Substring(0, 1) = "1" Or loObtenerCuenta.Categoria.Substring(0, 1) = "4" Then
                                        ldDiferencia += Math.Round(ldValor * idTasa - Math.Round(ldValor, 2) * loObtenerCuenta.UltCosto, 2)
                                    Else
                                        ldDiferencia += Math.Round(ldValor * idTasa - Math.Round(ldValor, 2) * loObtenerCuenta.UltCosto, 2) * -1
                                    End If
                                    lbRecalculacion = True
                                End If
                            End If
                        End If

                        ' Only "S" (credit) and "R" (debit) post an entry. Any other Op2 value
                        ' adds nothing to ldTotalDebito, so the total check below fails unless the
                        ' code is 0011.
                        If lsOpDestino = "S" Then
                            loingreso.AdicionarContabilidad(loObtenerCuenta, "CR", ldValor)
                            ldTotalDebito += ldValor
                        End If
                        If lsOpDestino = "R" Then
                            loingreso.AdicionarContabilidad(loObtenerCuenta, "DB", ldValor)
                            ldTotalDebito += ldValor
                        End If

                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            Next


            ' The origin's own entry uses lsOpOrigen as left by the last category looked up in the
            ' loop. A COPESO origin posts the converted amount and a foreign origin posts the net
            ' amount. Under 0011 a credit is always posted, and a debit is added too if the rule
            ' is "R".
            If loOrigen.Moneda = "COPESO" Then
                If lsOpOrigen = "S" Or isTransaccion = "0011" Then
                    loingreso.AdicionarContabilidad(loOrigen, "CR", ldValorDiferencia)
                End If
                If lsOpOrigen = "R" Then
                    loingreso.AdicionarContabilidad(loOrigen, "DB", ldValorDiferencia)
                End If
            Else
                If lsOpOrigen = "S" Or isTransaccion = "0011" Then
                    loingreso.AdicionarContabilidad(loOrigen, "CR", ldValorNeto)
                End If
                If lsOpOrigen = "R" Then
                    loingreso.AdicionarContabilidad(loOrigen, "DB", ldValorNeto)
                End If

            End If

            ' The accumulated difference is posted as a credit with its sign, so a negative total
            ' reduces the account. A missing "Diferencia en Cambio" account rolls back and returns
            ' 10020.
            If lbRecalculacion = True Then
                Dim loCuentaDif As Cuenta
                loCuentaDif = goListaCuentas.ObtenerCuentaxNombre("Diferencia en Cambio", loTransaccion, "")
                If loCuentaDif Is Nothing Then
                    loTransaccion.Transaction.Rollback()
                    loGSQL.closeConnection()
                    Return goGlobales.ArmarRtaError("10020", "")
                End If
                loingreso.AdicionarContabilidad(loCuentaDif, "CR", ldDiferencia)
            End If
            ' The category values must add up to within 5 of idTotal, except for code 0011. For
            ' example, idTotal 100000 passes with 99998 but is rolled back with error 10000 at
            ' 99990.
            If isTransaccion = "0011" Or Math.Abs(ldTotalDebito - idTotal) < 5 Then
                ' The mixed-currency path executes the movement and reads the new IdDiario, so
                ' that foreign accounts can be compared against it.
                If lbRequiereDif = True Then
                    Dim loRespuesta As New XmlDocument
                    Dim llIdDiarioActual As Long
                    loRespuesta = loingreso.Ejecutar(loTransaccion)
                    ' A non-zero ERROR, or a success without a TRANSACCION node, rolls back and
                    ' returns the Ejecutar response unchanged.
                    If CLng(loRespuesta.DocumentElement.SelectSingleNode("ERROR").InnerText) = 0 Then
                        Dim lnIddiario As XmlNode
                        lnIddiario = loRespuesta.DocumentElement.SelectSingleNode("/RESPUESTA/TRANSACCION")
                        If Not lnIddiario Is Nothing Then
                            llIdDiarioActual = Trim(lnIddiario.Attributes("IdDiario").InnerText)
                        Else
                            loTransaccion.Transaction.Rollback()
                            loGSQL.closeConnection()
                            Return loRespuesta
                        End If

                    Else
                        loTransaccion.Transaction.Rollback()
                        loGSQL.closeConnection()
                        Return loRespuesta
                    End If
                    ' The origin account is checked first. When its last journal id differs from
                    ' the one just created, Recalcula decides the outcome at once and the
                    ' destination is never checked.
                    If loOrigen.Moneda <> "COPESO" Then
                        Dim llIDiarioUltima As Long
                        llIDiarioUltima = loOrigen.IdDiarioUltimaTransaccion
                        If llIDiarioUltima <> llIdDiarioActual Then
                            loSaldosCambios = loOrigen.Recalcula(goListaCuentas.CuentaDifCambio, loTransaccion)
                            If loSaldosCambios Is Nothing Then
                                loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><TRANSACCION/></RESPUESTA>")
                                loTransaccion.Transaction.Commit()
                                loGSQL.closeConnection()
                                Return loRespuesta
                            Else
                                loTransaccion.Transaction.Rollback()
                                loGSQL.closeConnection()
                                Return goGlobales.ArmarRtaError("10000", "")
                            End If
                        End If
                    End If
                    ' loObtenerCuenta still holds the account of the last non-blank category from
                    ' the loop. Only that destination is considered for recalculation.
                    If loObtenerCuenta.Moneda <> "COPESO" Then
                        Dim llIDiarioUltima As Long
                        llIDiarioUltima = loObtenerCuenta.IdDiarioUltimaTransaccion
                        If llIDiarioUltima <> llIdDiarioActual Then
                            loSaldosCambios = loObtenerCuenta.Recalcula(goListaCuentas.CuentaDifCambio, loTransaccion)
                            If loSaldosCambios Is Nothing Then
                                loRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><TRANSACCION/></RESPUESTA>")
                                loTransaccion.Transaction.Commit()
                                loGSQL.closeConnection()
                                Return loRespuesta
                            Else
                                loTransaccion.Transaction.Rollback()
                                loGSQL.closeConnection()
                                Return goGlobales.ArmarRtaError("10000", "")
                            End If
                        End If
                    End If
                    ' Reached when no foreign account needed recalculation. It commits and returns
                    ' the Ejecutar response.
                    loTransaccion.Transaction.Commit()
                    loGSQL.closeConnection()
                    Return loRespuesta
                Else
                    ' The same-currency path executes the movement and wraps the result in
                    ' AdminXml so it can read ERROR and return the document later.
                    Dim loXMLRespuesta As XmlDocument
                    loXMLRespuesta = loingreso.Ejecutar(loTransaccion)
                    Dim loAdmin As New AdminXml(loXMLRespuesta)
                    If CLng(loAdmin.XmlTraerValor("/RESPUESTA/ERROR")) = 0 Then
                        Select Case isTransaccion
                            ' The loan is identified by isDato2. Code 0032 adds one overdue
                            ' installment and 0033 removes one, both saved in the same
                            ' transaction. An IdPrestamo of 0 means the loan did not load.
                            ' SalvarVencida reports success as "00000", unlike the "0" used
                            ' elsewhere. A failed save throws, so the outer Catch rolls back.
                            Case "0032"
                                Dim rtaPres As New XmlDocument
                                Dim lloPrestamo As RenveRex.Prestamo
                                lloPrestamo = New Prestamo(gsConexion, gsIdKatios, isDato2, loTransaccion)
                                If lloPrestamo.IdPrestamo = 0 Then
                                    loTransaccion.Transaction.Rollback()
                                    loGSQL.closeConnection()
                                    Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                                End If
                                lloPrestamo.CuotasVencidas += 1
                                rtaPres = lloPrestamo.SalvarVencida(loTransaccion)
                                If rtaPres.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    loTransaccion.Transaction.Commit()
                                    loGSQL.closeConnection()
                                    Return loAdmin.xGetDocuemt
                                Else
                                    Throw New Exception("Error Salvando Prestamo (32)")
                                End If
                            Case "0033"
                                Dim rtaPres As New XmlDocument
                                Dim lloPrestamo As RenveRex.Prestamo
                                lloPrestamo = New Prestamo(gsConexion, gsIdKatios, isDato2, loTransaccion)
                                If lloPrestamo.IdPrestamo = 0 Then
                                    loTransaccion.Transaction.Rollback()
                                    loGSQL.closeConnection()
                                    Return goGlobales.ArmarRtaError("10008", "NO PUDO CARCAR PRESTAMO")
                                End If
                                lloPrestamo.CuotasVencidas -= 1
                                rtaPres = lloPrestamo.SalvarVencida(loTransaccion)
                                If rtaPres.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then
                                    loTransaccion.Transaction.Commit()
                                    loGSQL.closeConnection()
                                    Return loAdmin.xGetDocuemt
                                Else
                                    Throw New Exception("Error Salvando Prestamo (33)")
                                End If
                            Case Else
                        End Select
                        ' All other transaction codes commit as soon as Ejecutar succeeds.
                        loTransaccion.Transaction.Commit()
                        loGSQL.closeConnection()
                        Return loAdmin.xGetDocuemt
                    Else
                        Throw New Exception("Error al ejecutar el proceso")
                    End If
                End If
            Else
                loTransaccion.Transaction.Rollback()
                loGSQL.closeConnection()
                Return goGlobales.ArmarRtaError("10000", "")
            End If
        Catch ex As Exception
            ' Any exception in the Try block, including those rethrown from the category loop,
            ' rolls back and returns 10008 with the exception message.
            loTransaccion.Transaction.Rollback()
            loGSQL.closeConnection()
            Return goGlobales.ArmarRtaError("10008", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Records an administrative movement and returns either the first failing XML response or, on
    ''' success, the journal diagnostic from crearTransaccionDiario. An iIdDiario other than -1
    ''' skips creating the journal transaction and uses a bare success response instead.
    ''' oCmdEjecutar is handed to crearTransaccionDiario. ioSolicitud, idPrestamo and xParametros
    ''' feed the request, novedad and commercial fields. estado, subestado, idTRX and codIdTRX are
    ''' not read.
    ''' </summary>
    Function Administrativo(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal, ByVal isTransaccion As String, ByVal isRef2 As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal xParametros As XmlDocument, Optional ByVal ioSolicitud As PrisaDex.Solicitud = Nothing, Optional ByVal idPrestamo As String = "", Optional ByVal estado As String = "", Optional ByVal subestado As String = "", Optional ByVal idTRX As String = "", Optional ByVal codIdTRX As String = "", Optional ByVal iIdDiario As Integer = -1, Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing) As XmlDocument
        Dim ldCategorias As XmlNodeList

        Dim lnCategoriaNodo As XmlNode
        Dim lnTransaccion As XmlNode
        Dim lsCategoria As String
        Dim lnDupla As XmlNode
        Dim lnDupla2 As XmlNode
        Dim lnDatoscabecera As XmlNode
        Dim lsMonedaOrigen As String
        Dim lsMonedaDestino As String
        Dim lsOpOrigen As String
        Dim lsOpDestino As String
        Dim ldValor As Double
        Dim lsLlaveOrigen As String
        Dim lsLlaveDestino As String
        Dim ldTotalDebito As Double = 0
        Dim ldValorNeto As Double
        Dim ldTotalAcumuladoOriginal As Double = idTotal
        Dim ldAcumuladoEnMoneda As Double = idTotal
        Dim lbRequiereDif As Boolean
        Dim lbRequiereRecalculacion As Boolean
        Dim lbError As Boolean = False
        ' Declared Decimal here, unlike the Double of the same name in TransferenciaV2.
        Dim ldValorDiferencia As Decimal
        Dim loObtenerCuenta As Cuenta
        Dim loOrigen As Cuenta
        Dim loingreso As Movimiento
        Dim lsSql As String
        Dim lsMsg As String

        Dim liError As Integer
        Dim llIdDiario As Long
        Dim loTransaccion As SqlClient.SqlCommand
        Dim loXMLResultadoTransaccion As XmlDocument
        Dim loXMLResultado As XmlDocument
        Dim loSaldosCambios As New XmlDocument
        Dim loContabilidad As New XmlDocument
        Dim sms As New RenveRex.elibom.SendMessageWSService
        Dim NumeroDosEnLetras As New XmlDocument()
        Dim smsToken As csSmppWebServiceToken
        Dim ix_UrlServiceMail As String = ""
        Dim ixXmlConfig As New XmlDocument()
        Dim xmlEnvioCorreos As EnvioCorreos
        Dim smsService As CsSmppWebService

        Dim loRtaSms As String = ""
        Dim bError As Boolean = False
        ' These defaults apply only when Configuracion.xml has no USER or PASS node.
        Dim luserName As String = "USUARIO_SMS"
        Dim luserPassword As String = "<PASSWORD>"
        Dim ldEnvio As Boolean = False
        Dim lsVlrEnvioSMS As Boolean = True
        Dim lsSolicitud As String
        Dim lsToken As String
        Dim tokenPassword As String
        Dim lsError As String = ""
        Dim ix_UrlServiceToken As String = ""


        ' The SMS credentials and service URLs are read on every call, before the transaction code
        ' is known.
        ixXmlConfig = aoStorage.getXML("Configuracion.xml", lsError)
        If Not ixXmlConfig.SelectSingleNode("/CONFIGURACION/USER") Is Nothing Then
            luserName = ixXmlConfig.SelectSingleNode("/CONFIGURACION/USER").InnerText
        End If
        If Not ixXmlConfig.SelectSingleNode("/CONFIGURACION/PASS") Is Nothing Then
            luserPassword = ixXmlConfig.SelectSingleNode("/CONFIGURACION/PASS").InnerText
        End If
        If Not ixXmlConfig.SelectSingleNode("/CONFIGURACION/URLTOKEN") Is Nothing Then
            ix_UrlServiceToken = ixXmlConfig.SelectSingleNode("/CONFIGURACION/URLTOKEN").InnerText
        End If
        If Not ixXmlConfig.SelectSingleNode("/CONFIGURACION/URLMAIL") Is Nothing Then
            ix_UrlServiceMail = ixXmlConfig.SelectSingleNode("/CONFIGURACION/URLMAIL").InnerText
        End If

        ' Requires a /CONFIGURACION/SMS node. A DEBUG attribute equal to "TRUE" in any letter case
        ' turns off real sending.
        Dim regSms As XmlNode = ixXmlConfig.SelectSingleNode("/CONFIGURACION/SMS")
        If Not regSms.Attributes("DEBUG") Is Nothing AndAlso UCase(regSms.Attributes("DEBUG").InnerText) = "TRUE" Then
            bError = True
        End If


        goGlobales = Globales.GetInstance()

        Dim loRetornar As XmlDocument
        loRetornar = goGlobales.Operaciones

        ' All three branches build the same Movimiento. Only 0031 does extra work first. The
        ' constructor receives ldValor, which is still 0 here, and the real amount is set through
        ' Valor below.
        Select Case isTransaccion
            Case "0022"
                loingreso = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, ldValor, isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
            Case "0031"
                ' For 0031, isDato2 carries the destination phone number. Spaces and dashes are
                ' stripped, so "12-34 56" becomes "123456".
                isDato2 = Trim(isDato2)
                isDato2 = isDato2.Replace("-", "")
                isDato2 = isDato2.Replace(" ", "")
                lsVlrEnvioSMS = True
                Try
                    If (Not xParametros Is Nothing) Then
                        ' An ENVIAMSG node anywhere in xParametros whose trimmed text is exactly
                        ' "FALSE" suppresses sending. Any error while reading it is ignored, and
                        ' sending stays on.
                        If Not xParametros.SelectSingleNode("//ENVIAMSG") Is Nothing AndAlso xParametros.SelectSingleNode("//ENVIAMSG").InnerText.Trim().Equals("FALSE") Then
                            lsVlrEnvioSMS = False
                        End If
                    End If
                Catch ex As Exception
                End Try

                If bError = False Then
                    If lsVlrEnvioSMS = True Then
                        ' The listed gsIdKatios values use the token service: the password goes
                        ' through passwordEncryptSHA, then generateToken, then sendMessageOnline.
                        ' Failures there are swallowed and leave ldEnvio False. All other values
                        ' use the elibom SendMessageWSService, whose result lands in liError.
                        Select Case gsIdKatios
                            Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                                Try
                                    smsToken = New csSmppWebServiceToken(ix_UrlServiceToken)
                                    smsService = New CsSmppWebService(ix_UrlServiceMail)
                                    lsToken = luserName
                                    tokenPassword = luserPassword
                                    lsSolicitud = passwordEncryptSHA(tokenPassword)
                                    lsToken = smsToken.generateToken(lsToken, lsSolicitud)
                                    loRtaSms = smsService.sendMessageOnline(luserName, lsToken, isDato2, "CODIGO CORTO", isDescripcion)
                                    ldEnvio = True
                                Catch generalEx As Exception
                                End Try
                            Case Else
                                liError = sms.sendMessage("usuario.sms@empresa.example", "<SMS_PASSWORD>", isDato2, isDescripcion)
                        End Select
                    End If
                Else
                    ' In SMS debug mode nothing is sent. The description is marked with a "DBG "
                    ' prefix instead.
                    isDescripcion = "DBG " & isDescripcion
                End If
                ' The movement's value for 0031 becomes the elibom return code, or 0 when that
                ' call did not run.
                idTotal = liError
                loingreso = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, ldValor, isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
            Case Else
                loingreso = New Movimiento(gsConexion, goListaCuentas, gsIdKatios, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, ldValor, isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
        End Select

        loingreso.IPOrigen = gsIPOrigen
        loingreso.Ref2 = isRef2
        loingreso.Dato2 = isDato2
        loingreso.Dato1 = isDato1
        ' This overrides the zero amount passed to the constructor.
        loingreso.Valor = idTotal
        loingreso.Observacion = String.Empty
        Try
            ' Optional commercial and active-user fields. Any failure, such as a non-numeric
            ' OFCODIGO, is ignored, and the fields after the failing one stay unset.
            If (Not xParametros Is Nothing) Then
                If Not xParametros.SelectSingleNode("/PARAMETROS/TDOCCOMERCIAL") Is Nothing Then
                    loingreso.TdocComercial = xParametros.SelectSingleNode("/PARAMETROS/TDOCCOMERCIAL").InnerText
                End If

                If Not xParametros.SelectSingleNode("/PARAMETROS/NDOCCOMERCIAL") Is Nothing Then
                    loingreso.NdocComercial = xParametros.SelectSingleNode("/PARAMETROS/NDOCCOMERCIAL").InnerText
                End If

                If Not xParametros.SelectSingleNode("/PARAMETROS/TDOCUSUARIOACTIVO") Is Nothing Then
                    loingreso.TdocUsuarioActivo = xParametros.SelectSingleNode("/PARAMETROS/TDOCUSUARIOACTIVO").InnerText
                End If

                If Not xParametros.SelectSingleNode("/PARAMETROS/NDOCUSUARIOACTIVO") Is Nothing Then
                    loingreso.NdocUsuarioActivo = xParametros.SelectSingleNode("/PARAMETROS/NDOCUSUARIOACTIVO").InnerText
                End If

                If Not xParametros.SelectSingleNode("/PARAMETROS/OFCODIGO") Is Nothing Then
                    loingreso.OfCodigo = CInt(xParametros.SelectSingleNode("/PARAMETROS/OFCODIGO").InnerText)
                End If
            End If
        Catch generalEx As Exception
        End Try

        If Not ioSolicitud Is Nothing Then
            loingreso.Observacion = ioSolicitud.Observacion
            ' Normalizes the request id through a Long, so "000123" becomes "123". A non-numeric
            ' id throws here, outside any Try.
            ioSolicitud.IdSolicitud = CStr(CLng(ioSolicitud.IdSolicitud))
            loingreso.Ref2 = ioSolicitud.IdSolicitud
        End If

        ldTotalDebito = 0

        Dim respDignostico As XmlDocument
        Dim respNovedad As XmlDocument
        Dim respMovimiento As XmlDocument
        Dim ldDiferencia As Decimal = 0


        ' With the default -1, the journal transaction is created now. Otherwise the stub response
        ' has no TRANSACCION node, so no novedad is registered.
        If iIdDiario = -1 Then
            respDignostico = loingreso.crearTransaccionDiario(oCmdEjecutar)
        Else
            respDignostico = New XmlDocument
            respDignostico.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        End If

        If respDignostico.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
            ' A novedad is registered against idPrestamo only when the diagnostic carries a
            ' TRANSACCION node with a non-empty XMLNovedad attribute.
            If Not respDignostico.DocumentElement.SelectSingleNode("/RESPUESTA/TRANSACCION") Is Nothing AndAlso Not respDignostico.DocumentElement.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes.GetNamedItem("XMLNovedad").Value = String.Empty Then
                respNovedad = loingreso.registrarNovedad(idPrestamo, respDignostico.DocumentElement.SelectSingleNode("/RESPUESTA/TRANSACCION").Attributes.GetNamedItem("XMLNovedad").Value, "Novedad " + isDescripcion)
            Else
                respNovedad = Nothing
            End If

            ' Continues when there was no novedad or it succeeded. A failed novedad response is
            ' returned as is.
            If respNovedad Is Nothing OrElse respNovedad.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                ' Codes 0021 to 0025 drive the request workflow. Any other code reuses the
                ' diagnostic, with the SMS service response appended when a token-based send
                ' completed.
                Select Case isTransaccion.Trim()
                    Case "0021"
                        respMovimiento = loingreso.AddSolicitud()
                    Case "0022"
                        respMovimiento = loingreso.AddSolicitudxFondo()
                    Case "0023"
                        respMovimiento = loingreso.UpdSolicitudxFondo("Propuesta")
                    Case "0024"
                        ' UpdSolicitud runs only when the fund-request update succeeded, so its error
                        ' is kept otherwise.
                        respMovimiento = loingreso.UpdSolicitudxFondo("Aceptada")
                        If respMovimiento.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then respMovimiento = loingreso.UpdSolicitud("Aceptada")
                    Case "0025"
                        respMovimiento = loingreso.UpdSolicitudxFondo("Rechazada")
                    Case Else
                        If ldEnvio Then
                            Dim xmlRespuestaSMS As New XmlDocument()
                            xmlRespuestaSMS.LoadXml("<RESPUESTA><SMSResp>" + loRtaSms + "</SMSResp></RESPUESTA>")
                            respDignostico.DocumentElement.AppendChild(respDignostico.ImportNode(xmlRespuestaSMS.DocumentElement, True))
                        End If
                        respMovimiento = respDignostico
                End Select

                ' isDato2 also works as an action code for the caller's own request. A match
                ' replaces whatever the first Select produced, and "AEPR" leaves it unchanged.
                Select Case isDato2
                    Case "CRSL"
                        respMovimiento = loingreso.addSolicitudPropia(ioSolicitud)
                    Case "AESL"
                        respMovimiento = loingreso.actualizarDatosXEstadoSP(ioSolicitud, respDignostico.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value)
                    Case "ADSL"
                        respMovimiento = loingreso.actualizarDatosSolicitudPropia(ioSolicitud, gsTDocUsuarioActual, gsUsuarioActual)
                    Case "AEPR"
                    Case "ACPR"
                        respMovimiento = loingreso.priorizarSolicitudPropia(ioSolicitud)
                End Select

                ' Only the error status of respMovimiento is checked. When it is "0", the method
                ' still returns respDignostico below.
                If Not respMovimiento.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                    Return respMovimiento
                End If
            Else
                Return respNovedad
            End If

            Try
                If (Not ioSolicitud Is Nothing And isDato2 = "AESL") Then
                End If
            Catch exError As Exception
            End Try
        End If


        ' Also reached directly when the diagnostic itself reported an error, so the caller
        ' receives that error document.
        Return respDignostico

    End Function

End Class
