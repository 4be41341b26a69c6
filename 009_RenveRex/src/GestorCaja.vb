' Records cash movements for project operations, sales solicitations, fund-payment solicitations
' and category transfers, and answers each with a RESPUESTA XML document whose ERROR node is "0"
' on success. Every public routine builds a Movimiento from shared globals (connection, account
' list, current user, origin IP) plus its arguments, then either hands it to a project routine
' chosen by process and subtype codes or executes it and runs a follow-up solicitation step. The
' sales and fund-payment paths read SMS credentials and service URLs from Configuracion.xml
' through aoStorage, which the constructor must set first. A lazily created singleton type is also
' declared.
Imports PrisaDex
Imports System.Xml

Partial Public Class Caja

    ''' <summary>
    ''' Builds one movement and, by uppercased process code and then subtype code in isDato2, calls
    ''' the matching Movimiento project routine with ioProyecto cast to its concrete type. It never
    ''' calls Ejecutar, so the chosen project routine alone decides what is stored. The result is
    ''' that routine's response, or a default success document when no pair matches.
    ''' </summary>
    Public Function AdministrativoProyectos(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String,
                                     ByVal isDescripcion As String, ByVal ixCategorias As Xml.XmlDocument,
                                     ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal,
                                     ByVal isTransaccion As String, ByVal isRef2 As String, ByVal isDato1 As String,
                                     ByVal isDato2 As String, ByVal ioProyecto As Proyecto, ByVal isIdProceso As String,
                                     Optional ByVal idPrestamo As String = "", Optional ByVal estado As String = "",
                                     Optional ByVal subestado As String = "") As XmlDocument

        Dim ioCuenta As Cuenta
        Dim idSaldoInicial As Double
        Dim ioMovimiento As Movimiento
        Dim sError As String
        Dim sTransaccion As String
        Dim idEntrada As Double
        Dim idSalida As Double
        Dim ixCatParam As XmlDocument
        Dim lsMensaje As String
        Dim lxNode As Xml.XmlNode
        Dim lsCuenta As String
        Dim ioCuentaBanco As Cuenta
        Dim oServicioSMS As New elibom.SendMessageWSService
        Dim oRta As XmlDocument
        Dim loDoc As XmlDocument
        Dim wsprovider As CsSmppWebService
        Dim objWSToken As csSmppWebServiceToken
        Dim lstoken As String
        Dim lsRtasws As String
        Dim lsOficina As String
        Dim lsPasswordEncrypt As String
        Dim lsValToken As String
        Dim mensaje_param As String
        Dim bandera As Boolean
        Dim xmlXpath As XmlNodeList
        Dim l1 As Decimal
        Dim iderror As Integer

        loDoc = New XmlDocument
        Dim tmpPath As String = ""
        Dim lbDebug As Boolean = False

        ' Configuracion.xml must contain a /CONFIGURACION/SMS node, because SelectSingleNode
        ' returns Nothing when it is missing and reading Attributes on Nothing throws. DEBUG is
        ' optional, and any casing of "true" turns debug mode on.
        loDoc = aoStorage.getXML("Configuracion.xml", tmpPath)
        Dim smsConfig As XmlNode
        smsConfig = loDoc.SelectSingleNode("/CONFIGURACION/SMS")
        If Not smsConfig.Attributes("DEBUG") Is Nothing Then
            If UCase(smsConfig.Attributes("DEBUG").InnerText) = "TRUE" Then lbDebug = True
        End If
        ' goGlobales is shared state refreshed from the Globales singleton, and its Operaciones
        ' document is read once per call.
        goGlobales = Globales.GetInstance
        ixCatParam = goGlobales.Operaciones

        'debito de cuenta banco
        ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual,
                                      gsUsuarioActual, isTransaccion, isCuentaOrigen, idSaldoInicial,
                                      isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
        ' The constructor only receives the movement's core data, so origin IP, references and
        ' value are set afterwards. idSaldoInicial is never assigned and reaches the constructor
        ' as its Double default of 0.
        ioMovimiento.IPOrigen = gsIPOrigen
        ioMovimiento.Ref2 = isRef2
        ioMovimiento.Dato2 = isDato2
        ioMovimiento.Dato1 = isDato1
        ioMovimiento.Valor = idTotal
        ioMovimiento.Observacion = String.Empty

        Dim ilComision As Double = 0

        Dim xrtaSec As XmlDocument
        xrtaSec = New XmlDocument
        ' Seeding the response with ERROR 0 means an unmatched code pair still returns a readable
        ' document. For example, process "PAGO" with subtype "XYZ" calls nothing and returns this
        ' success document.
        xrtaSec.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        ' Only the process code is uppercased, so "endoso" selects the ENDOSO branch, while
        ' isDato2 must match exactly as given.
        Select Case isIdProceso.ToUpper
            Case "ENDOSO"
                ioProyecto = CType(ioProyecto, ProyEndoso)
                Select Case isDato2
                    Case "CREN"
                        xrtaSec = ioMovimiento.addProyEndoso(CType(ioProyecto, ProyEndoso))
                End Select

            ' CRCUS and ACCUS both add or update the custody project, while SALCUS goes through
            ' the separate exit routine.
            Case "CUSTODIO"
                ioProyecto = CType(ioProyecto, ProyCustodio)
                Select Case isDato2
                    Case "CRCUS", "ACCUS"
                        xrtaSec = ioMovimiento.addProyCustodio(CType(ioProyecto, ProyCustodio))
                    Case "SALCUS"
                        xrtaSec = ioMovimiento.ProyCustodioSalida(CType(ioProyecto, ProyCustodio))
                End Select

            Case "PAGO"
                ioProyecto = CType(ioProyecto, ProyPagos)
                Select Case isDato2
                    Case "CRPAG", "ACPAG"
                        xrtaSec = ioMovimiento.addProYPagos(CType(ioProyecto, ProyPagos))
                End Select

            Case "AJUSTE"
                ioProyecto = CType(ioProyecto, ProyAjustes)
                Select Case isDato2
                    Case "CRPAJ", "ACPAJ"
                        xrtaSec = ioMovimiento.addProYAjustes(CType(ioProyecto, ProyAjustes))
                End Select

            Case "COMPRA"
                ioProyecto = CType(ioProyecto, ProyCompra)
                Select Case isDato2
                    Case "CRCMP", "ACCMP"
                        xrtaSec = ioMovimiento.addProyCompra(CType(ioProyecto, ProyCompra))
                End Select

            ' CAUSAR and PAGOF accept the same subtype codes as COMPRA, so the process code alone
            ' decides which of the three routines runs.
            Case "CAUSAR"
                ioProyecto = CType(ioProyecto, ProyCausar)
                Select Case isDato2
                    Case "CRCMP", "ACCMP"
                        xrtaSec = ioMovimiento.addProyCausar(CType(ioProyecto, ProyCausar))
                End Select

            Case "PAGOF"
                ioProyecto = CType(ioProyecto, ProyPagosF)
                Select Case isDato2
                    Case "CRCMP", "ACCMP"
                        xrtaSec = ioMovimiento.addProYPagosF(CType(ioProyecto, ProyPagosF))
                End Select

            Case "NOVEDAD"
                ioProyecto = CType(ioProyecto, ProyNovedadV2)
                Select Case isDato2
                    Case "CRNVD"
                        xrtaSec = ioMovimiento.addProyNovedad(CType(ioProyecto, ProyNovedadV2))
                End Select

            ' The cast is made inline here, and CType throws InvalidCastException if the object
            ' passed is not a ProyVentas. The other branches behave the same way for their own
            ' subtypes.
            Case "VENTA"
                Select Case isDato2
                    Case "CRVT"
                        xrtaSec = ioMovimiento.addProyVenta(CType(ioProyecto, ProyVentas))
                End Select

        End Select

        ' The caller gets the chosen routine's document either way and must inspect
        ' /RESPUESTA/ERROR itself to tell success from failure.
        If xrtaSec.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
            Return xrtaSec
        Else
            Return xrtaSec
        End If
    End Function

    ''' <summary>
    ''' Loads SMS settings, builds the movement with transaction-specific handling, and executes it.
    ''' On success it runs a solicitation step chosen by the trimmed transaction code and, for
    ''' subtype CRVT, the sale-project step. A failed follow-up step's document is returned;
    ''' otherwise the Ejecutar response is returned.
    ''' </summary>
    Public Function AdministrativoProyVentas(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String,
                                     ByVal isDescripcion As String, ByVal ixCategorias As Xml.XmlDocument,
                                     ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal,
                                     ByVal isTransaccion As String, ByVal isRef2 As String, ByVal isDato1 As String,
                                     ByVal isDato2 As String, Optional ByVal ioSolicitud As ProyVentas = Nothing,
                                     Optional ByVal idPrestamo As String = "", Optional ByVal estado As String = "",
                                     Optional ByVal subestado As String = "") As XmlDocument

        Dim ioCuenta As Cuenta
        Dim idSaldoInicial As Double
        Dim ioMovimiento As Movimiento
        Dim ioRtaSegundoNivel As XmlDocument
        Dim sError As String
        Dim sTransaccion As String
        Dim idEntrada As Double
        Dim idSalida As Double
        Dim ixCatParam As XmlDocument
        Dim lsMensaje As String
        Dim lxNode As Xml.XmlNode
        Dim lsCuenta As String
        Dim ioCuentaBanco As Cuenta
        Dim oServicioSMS As New elibom.SendMessageWSService
        Dim loDoc As XmlDocument
        Dim wsprovider As CsSmppWebService
        Dim objWSToken As csSmppWebServiceToken
        Dim lstoken As String
        Dim lsRtasws As String
        Dim lsOficina As String
        Dim lsUsuario As String = "USUARIO_SMS"
        Dim lsPassword As String = "PASSWORD_PLACEHOLDER"
        Dim lsPasswordEncrypt As String
        Dim lsUrlToken As String = ""
        Dim lsUrlMail As String = ""
        Dim lsValToken As String
        Dim mensaje_param As String
        Dim bandera As Boolean
        Dim xmlXpath As XmlNodeList
        Dim l1 As Decimal
        Dim iderror As Integer

        loDoc = New XmlDocument
        Dim tmpPath As String = ""
        Dim lbDebug As Boolean = False

        loDoc = aoStorage.getXML("Configuracion.xml", tmpPath)
        Dim smsConfig As XmlNode
        ' Each setting is optional. A missing USER or PASS keeps the default above, and a missing
        ' URL leaves an empty string, which is still passed to the service clients.
        If Not loDoc.SelectSingleNode("/CONFIGURACION/USER") Is Nothing Then lsUsuario = loDoc.SelectSingleNode("/CONFIGURACION/USER").InnerText
        If Not loDoc.SelectSingleNode("/CONFIGURACION/PASS") Is Nothing Then lsPassword = loDoc.SelectSingleNode("/CONFIGURACION/PASS").InnerText
        If Not loDoc.SelectSingleNode("/CONFIGURACION/URLTOKEN") Is Nothing Then lsUrlToken = loDoc.SelectSingleNode("/CONFIGURACION/URLTOKEN").InnerText
        If Not loDoc.SelectSingleNode("/CONFIGURACION/URLMAIL") Is Nothing Then lsUrlMail = loDoc.SelectSingleNode("/CONFIGURACION/URLMAIL").InnerText
        ' Both service clients are created on every call, whatever the transaction code, even
        ' though only transaction 0031 uses them.
        objWSToken = New csSmppWebServiceToken(lsUrlToken)
        wsprovider = New CsSmppWebService(lsUrlMail)

        smsConfig = loDoc.SelectSingleNode("/CONFIGURACION/SMS")
        If Not smsConfig.Attributes("DEBUG") Is Nothing Then
            If UCase(smsConfig.Attributes("DEBUG").InnerText) = "TRUE" Then lbDebug = True
        End If
        goGlobales = Globales.GetInstance
        ixCatParam = goGlobales.Operaciones

        'debito de cuenta banco
        Select Case isTransaccion
            ' For 0022 the beneficiary reference joins document type and number with no separator,
            ' so "CC" and "123" give "CC123", while the other branches give "CC-123".
            Case "0022"
                ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha,
                                              gsTDocUsuarioActual,
                                              gsUsuarioActual, isTransaccion, isCuentaOrigen, idSaldoInicial,
                                              isDescripcion, isTDocBen & "" & isNDocBen, ixCategorias, idTasa, "")
            Case "0031" 'cuando se debe imprimir un mensaje
                ' isDato2 carries the destination phone number here and is stripped of spaces and
                ' dashes, so " 300-123 45 " becomes "30012345". The cleaned value is also what
                ' gets stored in the movement's Dato2.
                isDato2 = Trim(isDato2)
                isDato2 = isDato2.Replace("-", "")
                isDato2 = isDato2.Replace(" ", "")
                ' In debug mode nothing is sent and the description is only prefixed with "DBG ",
                ' so the stored movement shows it was a test.
                If lbDebug = False Then
                    Select Case gsIdLorrinix
                        ' For these gsIdLorrinix values the message goes through the token
                        ' service: the configured password is hashed with passwordEncryptSHA, a
                        ' token is requested with it, and the message is then sent. Any exception
                        ' in that sequence is caught and discarded, so the movement is still built
                        ' and executed.
                        Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                            Try
                                lsOficina = lsUsuario
                                lsValToken = lsPassword
                                lsPasswordEncrypt = passwordEncryptSHA(lsValToken)
                                lstoken = objWSToken.generateToken(lsOficina, lsPasswordEncrypt)
                                lsRtasws = wsprovider.sendMessageOnline(lsOficina, lstoken, isDato2, "Notificacion", isDescripcion)
                            Catch ex As Exception
                            End Try
                        ' All other instances use the older SMS service, whose integer result is
                        ' kept in iderror.
                        Case Else

                            iderror = oServicioSMS.sendMessage("usuario.sms@proveedor.example", "SMS_PASSWORD_PLACEHOLDER", isDato2, isDescripcion)
                    End Select
                Else
                    isDescripcion = "DBG " & isDescripcion
                End If
                ' The movement value becomes the SMS result code, not the amount passed in. In
                ' debug mode and on the token path iderror is still 0, so Valor is 0, while the
                ' older service's return code becomes Valor unchanged.
                idTotal = iderror
                ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual,
                                              gsUsuarioActual, isTransaccion, isCuentaOrigen, idSaldoInicial,
                                              isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
            Case Else
                ' Any other transaction code builds a plain movement with the "-" separated
                ' beneficiary reference.
                ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, idSaldoInicial, isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
        End Select

        ioMovimiento.IPOrigen = gsIPOrigen
        ioMovimiento.Ref2 = isRef2
        ioMovimiento.Dato2 = isDato2
        ioMovimiento.Dato1 = isDato1
        ioMovimiento.Valor = idTotal
        ioMovimiento.Observacion = String.Empty
        ' When a sale solicitation is supplied, its Observacion replaces the empty default.
        If Not ioSolicitud Is Nothing Then
            ioMovimiento.Observacion = ioSolicitud.Observacion
        End If

        Dim ilComision As Double = 0

        Dim xrtaSec As XmlDocument
        ' The movement is executed before any follow-up step, and those steps run only when
        ' Ejecutar reports ERROR "0".
        xrtaSec = ioMovimiento.Ejecutar

        If xrtaSec.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then

            ' The code is trimmed, so a transaction code with surrounding spaces still selects its
            ' follow-up step. 0023, 0024 and 0025 set the fund solicitation to Propuesta, Aceptada
            ' and Rechazada.
            Select Case isTransaccion.Trim
                Case "0021"
                    ioRtaSegundoNivel = ioMovimiento.AddSolicitud
                Case "0022"
                    ioRtaSegundoNivel = ioMovimiento.AddSolicitudxFondo
                Case "0023"
                    ioRtaSegundoNivel = ioMovimiento.UpdSolicitudxFondo("Propuesta")
                Case "0024"
                    ioRtaSegundoNivel = ioMovimiento.UpdSolicitudxFondo("Aceptada")
                    ' UpdSolicitud runs only when the fund-request update succeeded, so its error
                    ' is kept otherwise.
                    If ioRtaSegundoNivel.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then ioRtaSegundoNivel = ioMovimiento.UpdSolicitud("Aceptada")
                Case "0025"
                    ioRtaSegundoNivel = ioMovimiento.UpdSolicitudxFondo("Rechazada")
                Case Else
                    ' Codes without a follow-up step reuse the execution response, which already
                    ' holds ERROR "0", so the check below passes.
                    ioRtaSegundoNivel = xrtaSec
            End Select
            ' "CRVT" runs only after the transaction step succeeds, so a failure in the
            ' transaction step is still seen. ioSolicitud may be Nothing here.
            Select Case isDato2
                Case "CRVT"
                    If ioRtaSegundoNivel.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then ioRtaSegundoNivel = ioMovimiento.addProyVenta(ioSolicitud)
            End Select

            ' A failed follow-up step is reported in place of the execution result. For example,
            ' 0022 where AddSolicitudxFondo answers ERROR "5" returns that document, even though
            ' the movement was already executed.
            If ioRtaSegundoNivel.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
                Return ioRtaSegundoNivel
            End If
        End If

        ' On success the caller receives the Ejecutar response, not the follow-up document.
        Return xrtaSec
    End Function

    ''' <summary>
    ''' Encodes the password as ASCII, where .NET maps non-ASCII characters to "?", hashes it with
    ''' SHA-1, and writes each of the 20 bytes as two lowercase hex digits, giving a 40-character
    ''' string. This string is what the token service receives.
    ''' </summary>
    Public Function passwordEncryptSHA(ByVal password As String) As String
        Dim mySHA1 As New Security.Cryptography.SHA1CryptoServiceProvider
        Dim hashValue As String = ""
        Dim hashValueInBytes As Byte()

        hashValueInBytes = System.Text.Encoding.ASCII.GetBytes(password)
        hashValueInBytes = mySHA1.ComputeHash(hashValueInBytes)

        For Each b As Byte In hashValueInBytes
            hashValue += b.ToString("x2")
        Next

        Return hashValue
    End Function

    ''' <summary>
    ''' Follows the same configuration, SMS, execution and follow-up sequence as
    ''' AdministrativoProyVentas, keyed by the same transaction codes. Two things differ:
    ''' Observacion stays empty even when ioSolicitud is given, and subtype CRVT triggers no project
    ''' step.
    ''' </summary>
    Public Function AdministrativoProyPagosF(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String,
                                     ByVal isDescripcion As String, ByVal ixCategorias As Xml.XmlDocument,
                                     ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal,
                                     ByVal isTransaccion As String, ByVal isRef2 As String, ByVal isDato1 As String,
                                     ByVal isDato2 As String, Optional ByVal ioSolicitud As ProyPagosF = Nothing,
                                     Optional ByVal idPrestamo As String = "", Optional ByVal estado As String = "",
                                     Optional ByVal subestado As String = "") As XmlDocument

        Dim ioCuenta As Cuenta
        Dim idSaldoInicial As Double
        Dim ioMovimiento As Movimiento
        Dim ioRtaSegundoNivel As XmlDocument
        Dim sError As String
        Dim sTransaccion As String
        Dim idEntrada As Double
        Dim idSalida As Double
        Dim ixCatParam As XmlDocument
        Dim lsMensaje As String
        Dim lxNode As Xml.XmlNode
        Dim lsCuenta As String
        Dim ioCuentaBanco As Cuenta
        Dim oServicioSMS As New elibom.SendMessageWSService
        Dim loDoc As XmlDocument
        Dim wsprovider As CsSmppWebService
        Dim objWSToken As csSmppWebServiceToken
        Dim lstoken As String
        Dim lsRtasws As String
        Dim lsOficina As String
        Dim lsUsuario As String = "USUARIO_SMS"
        Dim lsPassword As String = "PASSWORD_PLACEHOLDER"
        Dim lsPasswordEncrypt As String
        Dim lsUrlToken As String = ""
        Dim lsUrlMail As String = ""
        Dim lsValToken As String
        Dim mensaje_param As String
        Dim bandera As Boolean
        Dim xmlXpath As XmlNodeList
        Dim l1 As Decimal
        Dim iderror As Integer

        loDoc = New XmlDocument
        Dim tmpPath As String = ""
        Dim lbDebug As Boolean = False

        loDoc = aoStorage.getXML("Configuracion.xml", tmpPath)
        Dim smsConfig As XmlNode
        If Not loDoc.SelectSingleNode("/CONFIGURACION/USER") Is Nothing Then lsUsuario = loDoc.SelectSingleNode("/CONFIGURACION/USER").InnerText
        If Not loDoc.SelectSingleNode("/CONFIGURACION/PASS") Is Nothing Then lsPassword = loDoc.SelectSingleNode("/CONFIGURACION/PASS").InnerText
        If Not loDoc.SelectSingleNode("/CONFIGURACION/URLTOKEN") Is Nothing Then lsUrlToken = loDoc.SelectSingleNode("/CONFIGURACION/URLTOKEN").InnerText
        If Not loDoc.SelectSingleNode("/CONFIGURACION/URLMAIL") Is Nothing Then lsUrlMail = loDoc.SelectSingleNode("/CONFIGURACION/URLMAIL").InnerText
        objWSToken = New csSmppWebServiceToken(lsUrlToken)
        wsprovider = New CsSmppWebService(lsUrlMail)

        smsConfig = loDoc.SelectSingleNode("/CONFIGURACION/SMS")
        If Not smsConfig.Attributes("DEBUG") Is Nothing Then
            If UCase(smsConfig.Attributes("DEBUG").InnerText) = "TRUE" Then lbDebug = True
        End If
        goGlobales = Globales.GetInstance
        ixCatParam = goGlobales.Operaciones

        'debito de cuenta banco
        Select Case isTransaccion
            Case "0022"
                ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha,
                                              gsTDocUsuarioActual,
                                              gsUsuarioActual, isTransaccion, isCuentaOrigen, idSaldoInicial,
                                              isDescripcion, isTDocBen & "" & isNDocBen, ixCategorias, idTasa, "")
            ' Transaction 0031 sends a notification exactly as in the sales routine, and the SMS
            ' result code again becomes the movement value.
            Case "0031" 'cuando se debe imprimir un mensaje
                isDato2 = Trim(isDato2)
                isDato2 = isDato2.Replace("-", "")
                isDato2 = isDato2.Replace(" ", "")
                If lbDebug = False Then
                    Select Case gsIdLorrinix
                        Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                            Try
                                lsOficina = lsUsuario
                                lsValToken = lsPassword
                                lsPasswordEncrypt = passwordEncryptSHA(lsValToken)
                                lstoken = objWSToken.generateToken(lsOficina, lsPasswordEncrypt)
                                lsRtasws = wsprovider.sendMessageOnline(lsOficina, lstoken, isDato2, "Notificacion", isDescripcion)
                            Catch ex As Exception
                            End Try
                        Case Else

                            iderror = oServicioSMS.sendMessage("usuario.sms@proveedor.example", "SMS_PASSWORD_PLACEHOLDER", isDato2, isDescripcion)
                    End Select
                Else
                    isDescripcion = "DBG " & isDescripcion
                End If
                idTotal = iderror
                ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual,
                                              gsUsuarioActual, isTransaccion, isCuentaOrigen, idSaldoInicial,
                                              isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
            Case Else
                ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, isTransaccion, isCuentaOrigen, idSaldoInicial, isDescripcion, isTDocBen & "-" & isNDocBen, ixCategorias, idTasa, "")
        End Select

        ioMovimiento.IPOrigen = gsIPOrigen
        ioMovimiento.Ref2 = isRef2
        ioMovimiento.Dato2 = isDato2
        ioMovimiento.Dato1 = isDato1
        ioMovimiento.Valor = idTotal
        ioMovimiento.Observacion = String.Empty
        If Not ioSolicitud Is Nothing Then
            ioMovimiento.Observacion = String.Empty
        End If

        Dim ilComision As Double = 0

        Dim xrtaSec As XmlDocument
        ' Follow-up solicitation steps run only after execution reports ERROR "0".
        xrtaSec = ioMovimiento.Ejecutar

        If xrtaSec.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then

            Select Case isTransaccion.Trim
                Case "0021"
                    ioRtaSegundoNivel = ioMovimiento.AddSolicitud
                Case "0022"
                    ioRtaSegundoNivel = ioMovimiento.AddSolicitudxFondo
                Case "0023"
                    ioRtaSegundoNivel = ioMovimiento.UpdSolicitudxFondo("Propuesta")
                Case "0024"
                    ioRtaSegundoNivel = ioMovimiento.UpdSolicitudxFondo("Aceptada")
                    If ioRtaSegundoNivel.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then ioRtaSegundoNivel = ioMovimiento.UpdSolicitud("Aceptada")
                Case "0025"
                    ioRtaSegundoNivel = ioMovimiento.UpdSolicitudxFondo("Rechazada")
                Case Else
                    ioRtaSegundoNivel = xrtaSec
            End Select
            Select Case isDato2
                Case "CRVT"
            End Select

            ' A failed follow-up step's document is returned; otherwise the execution response is.
            If ioRtaSegundoNivel.SelectSingleNode("/RESPUESTA/ERROR").InnerText <> "0" Then
                Return ioRtaSegundoNivel
            End If
        End If

        Return xrtaSec
    End Function

    ''' <summary>
    ''' Builds a transaction 0006 movement from the origin account and adds one accounting line per
    ''' category in ixCategorias. It then adds the origin debit, converted between currencies when
    ''' needed, and executes only if the category values add up to the total. Errors come back as
    ''' the Globales error documents 10000 or 10020.
    ''' </summary>
    Public Function Transferenciax(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String,
                                  ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String,
                                  ByVal idTasa As Decimal) As XmlDocument

        Dim ioMovimiento As Movimiento
        Dim Respuesta As XmlDocument
        Dim lsCuenta As String

        goGlobales = Globales.GetInstance

        'debito de cuenta banco
        ioMovimiento = New Movimiento(gsConexion, goListaCuentas, gsIdLorrinix, idfecha, gsTDocUsuarioActual, gsUsuarioActual, "0006", isCuentaOrigen, idTotal, isDescripcion, isBeneficiario, ixCategorias, idTasa, "")
        ioMovimiento.IPOrigen = gsIPOrigen


        Dim lxNodosCat As XmlNodeList
        Dim lxNodoCat1 As XmlNode
        Dim ioCuentaCat As Cuenta
        Dim lsMoneda As String
        Dim idValor As Double
        Dim liTotDeb As Double
        Dim lsTipo As String

        liTotDeb = 0

        ' The XPath starts at the document root, so each /RESPUESTA/CATEGORIAS element is expected
        ' to carry Categoria and Valor attributes.
        lxNodosCat = ixCategorias.DocumentElement.SelectNodes("/RESPUESTA/CATEGORIAS")

        For Each lxNodoCat1 In lxNodosCat

            ' A category with a missing attribute, a non-numeric value or an unknown account
            ' makes the transfer return error 10000.
            Try
                lsCuenta = Trim(lxNodoCat1.Attributes("Categoria").InnerText)
                idValor = CDbl(Trim(lxNodoCat1.Attributes("Valor").InnerText))

                ioCuentaCat = goListaCuentas(lsCuenta, "")

                lsTipo = ioCuentaCat.Moneda

                ' For non-COPESO accounts the rate passed in is stored on the account before any
                ' line uses it.
                If lsTipo <> "COPESO" Then ioCuentaCat.UltTasa = idTasa

                ' Category codes beginning with "2" are debited and all others credited, so "2105"
                ' gives DB and "5110" gives CR. An empty Categoria makes Substring throw, which
                ' the Catch turns into error 10000.
                If ioCuentaCat.Categoria.Substring(0, 1) = "2" Then
                    ioMovimiento.AdicionarContabilidad(ioCuentaCat, "DB", idValor)
                Else
                    ioMovimiento.AdicionarContabilidad(ioCuentaCat, "CR", idValor)
                End If

                ' Every category value is added to the running sum, whether its line is a debit or
                ' a credit.
                liTotDeb += idValor
            Catch ex As Exception
                Return goGlobales.ArmarRtaError("10000", "")
            End Try

        Next

        ' lsTipo still holds the currency of the last category processed, and the origin debit is
        ' compared against it.
        ioCuentaCat = goListaCuentas(isCuentaOrigen, "")

        lsMoneda = ioCuentaCat.Moneda

        If lsMoneda <> "COPESO" Then ioCuentaCat.UltTasa = idTasa

        ' With equal currencies the total is debited as given. With a COPESO origin account, total
        ' 100 and rate 4000, the debit is 400000.
        If lsMoneda = lsTipo Then
            ioMovimiento.AdicionarContabilidad(ioCuentaCat, "DB", idTotal)
        ElseIf lsMoneda = "COPESO" Then
            ioMovimiento.AdicionarContabilidad(ioCuentaCat, "DB", Math.Round((idTotal * idTasa), 2))
        ElseIf lsTipo = "COPESO" Then
            ioMovimiento.AdicionarContabilidad(ioCuentaCat, "DB", Math.Round((idTotal / idTasa), 2))
            Dim loCat As Cuenta = goListaCuentas.ObtenerCuentaxNombre("Diferencia en Cambio", "")
            Dim ildc As Decimal = CType(Math.Round((idTotal - (Math.Round(idTotal / idTasa, 2) * ioCuentaCat.UltCosto)), 2), Decimal)
            ' When the "Diferencia en Cambio" account cannot be found, error 10020 is returned
            ' before the movement executes.
            If loCat Is Nothing Then Return goGlobales.ArmarRtaError("10020", "")
            ioMovimiento.AdicionarContabilidad(loCat, "CR", ildc)
        End If

        ' Categories must add up to within 5 units of the total. With a total of 1000, a sum of
        ' 997 executes, but 994 returns error 10000.
        If Math.Abs(liTotDeb - idTotal) < 5 Then
            Return ioMovimiento.Ejecutar
        Else
            Return goGlobales.ArmarRtaError("10000", "")
        End If

    End Function

    ''' <summary>
    ''' Sets aoStorage, which every routine that reads Configuracion.xml depends on, so instances
    ''' must be created through this constructor.
    ''' </summary>
    Public Sub New()

        Me.aoStorage = (New RenveRex.Storage).getStorage

    End Sub

    ''' <summary>
    ''' Returns a new response document with ERROR 0 and leaves the ByRef error arguments as the
    ''' caller passed them.
    ''' </summary>
    Public Function updEstadoTRX(ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByVal IdLorrinix As String, ByVal isIdPrestamo As String,
                                 Optional ByRef lError As Long = 0, Optional ByRef sError As String = "") As XmlDocument
        Dim xRespuesta As XmlDocument = New XmlDocument
        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Return xRespuesta
    End Function

End Class

''' <summary>
''' Its constructor is private, so GetInstance is the only way to obtain an instance: it creates one
''' on first read and returns that same object on every later read.
''' </summary>
Public Class FormFicherosSingleton

    Private Sub New() 'Declaramos este método como privado.
    End Sub

    Private Shared _ObjSingleton As FormFicherosSingleton = Nothing 'Creamos una variable privada estática llamada _ObjSingleton, del mismo tipo de nuestra clase.

    'Creamos la propiedad que nos "entregará" la instancia de la clase.
    Public Shared ReadOnly Property GetInstance() As FormFicherosSingleton
        Get
            If (_ObjSingleton Is Nothing) Then
                _ObjSingleton = New FormFicherosSingleton
            End If
            Return _ObjSingleton
        End Get
    End Property

    Public Sub iniciarTrace()
    End Sub

End Class
