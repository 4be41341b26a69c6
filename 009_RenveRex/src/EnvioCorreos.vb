' Sends notification e-mail for a credit request and renders the request as a PDF attachment.
' envioMensajes passes "SOLICITUD" to envioMensajesSolicitud. That method reads the transition
' rules in ConfMensajes.xml, loads the full request XML into xSolicitud, and collects recipients
' into the shared comma-separated sMails and sCelulares through getMailCel and
' generarCorreosYCelular. It then builds the subject with generarAsunto and calls enviarMail,
' which turns xSolicitud into HTML and then PDF through an XSL template and sends it with SM1968.
' A second path, enviarMailValidacion, sends validation or approval mail using body, attachment,
' sender and subject stored beforehand by setMensaje, setAdjunto, setRemitente and setAsunto.
Imports PrisaDex
Imports System.IO
Imports System.Xml.Xsl
Imports System.Xml
Imports System.Configuration

''' <summary>
''' An instance holds state across calls: recipient lists, PDF path, subject and body. Nothing here
''' resets sMails or sCelulares between sends, so reusing one instance adds new recipients to the
''' ones already collected.
''' </summary>
Public Class EnvioCorreos

#Region "Propiedades"
    ''' <summary>
    ''' The destination and previous sub-states go into every XPath filter on the rules file. With
    ''' the one-argument constructor they stay Nothing, which VB joins as empty text, so only rules
    ''' with empty attributes would match.
    ''' </summary>
    Private gsSubEstadoDestino, gsSubEstadoAnterior, gsEstadoAnterior, gsEstadoDestino As String
    ''' <summary>
    ''' Set by envioMensajesSolicitud just before each matching getMailCel call, which reads the
    ''' flag to decide whether that role's e-mail is added.
    ''' </summary>
    Private gsBComercial, gsBGestor As Boolean
    ''' <summary>
    ''' Phone numbers, each followed by a comma, appended by getMailCel and generarCorreosYCelular.
    ''' </summary>
    Private sCelulares As String = ""
    ''' <summary>
    ''' Comma-terminated e-mail list built by the collectors; enviarMail validates it and trims the
    ''' last comma before sending.
    ''' </summary>
    Private sMails As String = ""
    Private gsIdKatios As String
    ''' <summary>
    ''' outputPDF is set by generarPDF or setAdjunto. When enviarMail finds it non-empty it reuses
    ''' that file and skips generation, so after the first PDF is built later sends attach the same
    ''' path.
    ''' </summary>
    Private outputPDF, output As String
    Private sAsuntoMail As String
    ''' <summary>
    ''' Activation key placed in the link built by getMensajesText and written to the diary entry in
    ''' enviarMailValidacion; it must be assigned before those calls.
    ''' </summary>
    Public sIDKEY As String = ""
    Private xSolicitud As New XmlDocument
    ''' <summary>
    ''' Read once at construction and used only to locate ConfMensajes.xml; the other methods read
    ''' pathBase again from AppSettings.
    ''' </summary>
    Private isPath As String = ConfigurationManager.AppSettings("pathBase")
    Private sTexto, sRemitente, sClave, sAdjuntosAdicionales As String
    Private gsPathxsls As String

    ''' <summary>
    ''' Folder holding the XSL templates; generarPDF appends the file name directly, so a non-empty
    ''' value must end with a path separator.
    ''' </summary>
    Public Property Pathxsls() As String
        Get
            Return gsPathxsls
        End Get
        Set(ByVal value As String)
            gsPathxsls = value
        End Set
    End Property


    Public Property Mails() As String
        Get
            Return sMails
        End Get
        Set(ByVal value As String)
            sMails = value
        End Set
    End Property

    ''' <summary>
    ''' The request XML that generarPDF transforms; envioMensajesSolicitud replaces it with the full
    ''' request loaded from the back end.
    ''' </summary>
    Public Property xmlImprimir() As XmlDocument
        Get
            Return xSolicitud
        End Get
        Set(ByVal value As XmlDocument)
            xSolicitud = value
        End Set
    End Property

    ''' <summary>
    ''' Extra attachment paths joined after the PDF with ";" for the "CAP" action in
    ''' enviarMailValidacion.
    ''' </summary>
    Public Property AdjuntosAdicionales() As String
        Get
            Return sAdjuntosAdicionales
        End Get
        Set(ByVal value As String)
            sAdjuntosAdicionales = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Needed for envioMensajesSolicitud, because the rule lookups filter on the previous and
    ''' destination sub-states stored here.
    ''' </summary>
    Sub New(ByVal isSubestadoDest As String, ByVal isSubestadoAnts As String, ByVal isEstadoDest As String,
            ByVal isEstadoAnt As String, ByVal isIdkatios As String)


        gsSubEstadoDestino = isSubestadoDest
        gsSubEstadoAnterior = isSubestadoAnts
        gsEstadoAnterior = isEstadoAnt
        gsEstadoDestino = isEstadoDest
        gsIdKatios = isIdkatios
        sAdjuntosAdicionales = String.Empty

    End Sub

    ''' <summary>
    ''' Leaves the sub-states unset; suited to enviarMailValidacion and enviarMailConPDF, which do
    ''' not consult the transition rules.
    ''' </summary>
    Sub New(ByVal isIdkatios As String)

        gsIdKatios = isIdkatios
        sAdjuntosAdicionales = String.Empty
    End Sub

    ''' <summary>
    ''' Only the id "SOLICITUD" is dispatched; any other id returns without sending anything.
    ''' </summary>
    Public Sub envioMensajes(ByVal sIdSolicitud As String, Optional ByVal ioSolicitud As Solicitud = Nothing)

        Select Case sIdSolicitud
            Case "SOLICITUD"
                envioMensajesSolicitud(ioSolicitud)
        End Select
    End Sub

    Public Sub envioMensajesSolicitud(ByVal ioSolicitud As Solicitud)
        ' Any exception inside the body is swallowed by the empty Catch, so a failure at any step
        ' ends the run silently with no mail.
        Try
            '================================
            ' para envio de correo
            '================================
            Dim soficinaXO As String = ""
            Dim sOficinaXV As String = ""
            Dim xValidar As New XmlDocument
            Dim objKatios As New FRNKatios(gsIdKatios)

            '================================
            'Manejo de Mensajes
            '================================
            Dim xMensajes As New XmlDocument
            Dim xDescripciones As New XmlDocument

            ' Without the rules file no recipients can be resolved, so the method stops here.
            If File.Exists(isPath & "/ConfMensajes.xml") Then
                xMensajes.Load(isPath & "/ConfMensajes.xml")
            Else

                Exit Sub
            End If


            ' Stops unless a rule exists for this exact pair, for example SUBESTADOS with
            ' SUBESTADODEST equal to the destination and SUBESTADOANT equal to the previous
            ' sub-state.
            If xMensajes.SelectSingleNode("/RESPUESTA/PROYECTO[@ID='SOLICITUD']/SUBESTADOS[@SUBESTADODEST='" &
                                          gsSubEstadoDestino & "' and @SUBESTADOANT='" & gsSubEstadoAnterior & "']") Is Nothing Then

                Exit Sub
            End If

            ' Overwrites xSolicitud, which becomes the input that enviarMail hands to generarPDF.
            xSolicitud = objKatios.getXmlSolicitudCompleta(ioSolicitud.IdSolicitud, gsIdKatios, "", "")
            If Not xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Comercial") Is Nothing Then
                ioSolicitud.Comercial = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@Comercial").InnerText
            End If

            If Not xSolicitud.SelectSingleNode("/SolicitudesxFondo/@OFCodigo") Is Nothing Then
                ioSolicitud.OFCodigo = xSolicitud.SelectSingleNode("/SolicitudesxFondo/@OFCodigo").InnerText
            End If

            ' Comercial is expected as two hyphen-separated parts: for "123-45", "45" is passed to
            ' getMailCel as the document number and "123" as the type. Without a hyphen,
            ' GetValue(1) throws first, both stay empty, and the lookup finds no person.
            Try
                soficinaXO = ioSolicitud.Comercial.Split("-").GetValue(1)
                sOficinaXV = ioSolicitud.Comercial.Split("-").GetValue(0)
            Catch ex As Exception

            End Try

            ' The flag must be set before getMailCel runs, because getMailCel reads gsBComercial
            ' to decide whether to add the e-mail.
            gsBComercial = aplicaEnvioXAccion(xMensajes, "COMERCIAL", "MAIL", "SOLICITUD")
            getMailCel(soficinaXO, sOficinaXV, gsIdKatios, ioSolicitud.IdSolicitud, "COMERCIAL", "TODOS")

            ' If the officer query returns no row, SelectSingleNode gives Nothing, InnerText
            ' throws, and the outer Catch stops the whole send.
            xValidar = objKatios.local_getFuncionario(gsIdKatios, ioSolicitud.IdSolicitud, "")
            gsBGestor = aplicaEnvioXAccion(xMensajes, "GESTOR", "MAIL", "SOLICITUD")
            getMailCel(xValidar.SelectSingleNode("/RESPUESTA/row/@NDoc").InnerText, xValidar.SelectSingleNode("/RESPUESTA/row/@TDoc").InnerText, gsIdKatios, ioSolicitud.IdSolicitud, "GESTOR", "TODOS")

            ' Adds the office staff and fixed recipients that the rule lists, using the office
            ' code taken from the request XML.
            generarCorreosYCelular(xMensajes, ioSolicitud.OFCodigo, gsIdKatios, ioSolicitud.IdSolicitud, "SOLICITUD")

            ' Copies DESCRIPCIONES into its own document so that generarAsunto can query from a
            ' /DESCRIPCIONES root; an empty element keeps that query valid when the section is
            ' absent.
            If Not xMensajes.SelectSingleNode("/RESPUESTA/PROYECTO/DESCRIPCIONES") Is Nothing Then
                xDescripciones.LoadXml(xMensajes.SelectSingleNode("/RESPUESTA/PROYECTO/DESCRIPCIONES").OuterXml)
            Else
                xDescripciones.LoadXml("<DESCRIPCIONES/>")
            End If

            ' The subject has to be built first, because enviarMail reads sAsuntoMail rather than
            ' taking a subject argument.
            generarAsunto(ioSolicitud, gsSubEstadoDestino, "MAIL", xDescripciones)
            enviarMail("ANALISIS.xsl", ioSolicitud.IdSolicitud, "")

        Catch ex As Exception

        End Try


    End Sub

    Public Function aplicaEnvioXAccion(ByVal xEnvioMotor3 As XmlDocument, ByVal sNodo As String, ByVal sIDAccion As String, ByVal sIDProceso As String)

        Dim bEnvio As Boolean = False
        Try

            If Not xEnvioMotor3.SelectSingleNode("/RESPUESTA/PROYECTO[@ID='" & sIDProceso & "']/SUBESTADOS[@SUBESTADODEST='" & gsSubEstadoDestino & "' and @SUBESTADOANT='" & gsSubEstadoAnterior & "']/ACCION[@ID='" & sIDAccion & "']/CARGOS/" & sNodo & "[@ENVIO=1]") Is Nothing Then
                bEnvio = True
            End If

            Return bEnvio
        Catch ex As Exception
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Looks up e-mail and mobile for one person by document number and type, and appends them to
    ''' the shared lists. sCondicion limits which of the two is added.
    ''' </summary>
    Public Sub getMailCel(ByVal sNDoc As String, ByVal sTDoc As String, ByVal sIdkatios As String, ByVal sSolicitud As String, ByVal sCargo As String, Optional ByVal sCondicion As String = "TODOS")


        Dim sCelular, sMail As String
        sCelular = ""
        sMail = ""
        Dim bEnvioMail As Boolean = True
        Dim bEnvioCel As Boolean = False

        ' Only COMERCIAL and GESTOR are gated by their flags; any other role, such as ESTATICO,
        ' keeps bEnvioMail True.
        If sCargo = "COMERCIAL" Then
            bEnvioMail = gsBComercial
        Else
            If sCargo = "GESTOR" Then
                bEnvioMail = gsBGestor
            End If
        End If

        Try
            Dim objNegocio As New FRNKatios(sIdkatios)
            Dim xValidar As New XmlDocument
            xValidar = objNegocio.getAtributosPersonas("Email, Celular", sNDoc, sTDoc)

            ' An ERROR node in the response means no person data, so nothing is added for this
            ' person.
            If Not xValidar.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then

                Exit Sub
            Else

                If (sCondicion = "TODOS" Or sCondicion = "MAIL") And bEnvioMail Then
                    If Not xValidar.SelectSingleNode("/RESPUESTA/Personas/@Email") Is Nothing Then
                        ' The address is added with a trailing comma so that later entries can
                        ' follow; empty or malformed entries are removed later by
                        ' validarCadenaConMails.
                        sMails = sMails & xValidar.SelectSingleNode("/RESPUESTA/Personas/@Email").InnerText & ","
                        sMail = xValidar.SelectSingleNode("/RESPUESTA/Personas/@Email").InnerText
                    Else

                    End If
                End If


                If (sCondicion = "TODOS" Or sCondicion = "CEL") And bEnvioCel Then
                    If Not xValidar.SelectSingleNode("/RESPUESTA/Personas/@Celular") Is Nothing Then
                        sCelular = xValidar.SelectSingleNode("/RESPUESTA/Personas/@Celular").InnerText

                        Select Case sCelular
                            Case ""

                            Case Else
                                ' Keeps the first ten characters after trimming; a value shorter
                                ' than ten raises an exception that the enclosing Catch absorbs,
                                ' so that number is not added.
                                sCelular = sCelular.Trim.Substring(0, 10)
                                sCelulares = sCelulares & sCelular & ","
                        End Select
                    Else

                    End If
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs four passes over the matching rule: SMS by office role, SMS to fixed persons, MAIL by
    ''' office role, MAIL to fixed persons. Role passes query the office's system users; fixed
    ''' passes delegate to getMailCel.
    ''' </summary>
    Public Sub generarCorreosYCelular(ByVal xEnvio As XmlDocument, ByVal sOficina As String, ByVal gsIdkatios As String,
                                      ByVal sSolicitud As String, ByVal sIDProceso As String)


        '================================
        ' para five nines
        '================================
        Dim sNDoc As String
        Try

            Dim objKatios As New FRNKatios(gsIdkatios)
            Dim oFuncionarios As New XmlDocument
            Dim sValue, sMail As String
            sValue = ""
            sMail = ""
            sNDoc = ""

            ' Attribute order in the filter differs from the other lookups, but XPath "and" is
            ' order-independent, so it selects the same rule.
            If Not xEnvio.SelectSingleNode("/RESPUESTA/PROYECTO[@ID='" & sIDProceso & "']/SUBESTADOS[@SUBESTADOANT='" & gsSubEstadoAnterior & "' and @SUBESTADODEST='" & gsSubEstadoDestino & "']") Is Nothing Then

                Dim newNodo As XmlNode
                newNodo = xEnvio.SelectSingleNode("/RESPUESTA/PROYECTO[@ID='" & sIDProceso & "']/SUBESTADOS[@SUBESTADOANT='" & gsSubEstadoAnterior & "' and @SUBESTADODEST='" & gsSubEstadoDestino & "']")

                For Each oCargo As XmlNode In newNodo.SelectNodes("ACCION[@ID='SMS']/CARGOS/CARGO")

                    sNDoc = ""
                    ' Each CARGO ID is resolved to users of the office; only the first returned
                    ' row is read, through SelectSingleNode.
                    oFuncionarios = objKatios.getUsuariosSistemasxOf(sOficina, oCargo.Attributes("ID").Value)

                    If Not oFuncionarios.SelectSingleNode("/RESPUESTA/row/@NDoc") Is Nothing Then
                        sNDoc = oFuncionarios.SelectSingleNode("/RESPUESTA/row/@NDoc").InnerText
                    End If

                    If Not oFuncionarios.SelectSingleNode("/RESPUESTA/row/@Celular") Is Nothing Then
                        ' A comma is appended before trimming, and Substring(0, 10) then cuts it
                        ' away: a ten-digit number plus ",", 11 characters, becomes the ten
                        ' digits. The comma is added back when appending to sCelulares.
                        sValue = oFuncionarios.SelectSingleNode("/RESPUESTA/row/@Celular").InnerText & ","

                        Select Case sValue
                            Case ""

                            Case Else
                                sValue = sValue.Trim.Substring(0, 10)
                                sCelulares = sCelulares & sValue & ","
                        End Select
                    Else

                    End If
                Next


                For Each oCargo As XmlNode In newNodo.SelectNodes("ACCION[@ID='SMS']/CARGOS/ESTATICO")

                    ' Fixed recipients carry NDOC and TDOC attributes; the "CEL" condition makes
                    ' getMailCel consider only the phone part.
                    If Not oCargo.Attributes("TDOC") Is Nothing AndAlso Not oCargo.Attributes("TDOC").Value Is Nothing Then
                        getMailCel(oCargo.Attributes("NDOC").Value, oCargo.Attributes("TDOC").Value, gsIdkatios, sSolicitud, "ESTATICO", "CEL")
                    End If
                Next

                For Each oCargo As XmlNode In newNodo.SelectNodes("ACCION[@ID='MAIL']/CARGOS/CARGO")

                    sNDoc = ""
                    oFuncionarios = objKatios.getUsuariosSistemasxOf(sOficina, oCargo.Attributes("ID").Value)

                    If Not oFuncionarios.SelectSingleNode("/RESPUESTA/row/@NDoc") Is Nothing Then
                        sNDoc = oFuncionarios.SelectSingleNode("/RESPUESTA/row/@NDoc").InnerText
                    End If

                    If Not oFuncionarios.SelectSingleNode("/RESPUESTA/row/@Email") Is Nothing Then
                        ' Role-based e-mail is appended directly, without the ENVIO flag check
                        ' that getMailCel applies to COMERCIAL and GESTOR.
                        sMails = sMails & oFuncionarios.SelectSingleNode("/RESPUESTA/row/@Email").InnerText & ","
                        sMail = oFuncionarios.SelectSingleNode("/RESPUESTA/row/@Email").InnerText & ","
                        Select Case sMail
                            Case ""

                            Case Else
                        End Select
                    Else

                    End If
                Next


                For Each oCargo As XmlNode In newNodo.SelectNodes("ACCION[@ID='MAIL']/CARGOS/ESTATICO")
                    If Not oCargo.Attributes("TDOC") Is Nothing AndAlso Not oCargo.Attributes("TDOC").Value Is Nothing Then
                        ' With role "ESTATICO", getMailCel keeps bEnvioMail True, so a fixed
                        ' address is added whenever the person lookup returns one.
                        getMailCel(oCargo.Attributes("NDOC").Value, oCargo.Attributes("TDOC").Value, gsIdkatios, sSolicitud, "ESTATICO", "MAIL")
                    End If
                Next

            Else

            End If
        Catch ex As Exception

        End Try

    End Sub

#Region "Funcion de envio de correos"
    ''' <summary>
    ''' Procedimiento que gestiona el envio de correos
    ''' </summary>
    Public Sub enviarMail(ByVal isXSL As String, ByVal sIdSolicitud As String, Optional ByVal sAsunto As String = "")

        ' Errors are logged to the trace with their message instead of being thrown.
        Try


            Dim objKatios As New FRNKatios(gsIdKatios)

            Dim xDoc As New XmlDocument
            Dim bDebugCorreos As Boolean = False

            Dim xDocImprimir As New XmlDocument
            xDocImprimir = xSolicitud
            Dim strPathPDF As String

            ' DEBUG under EMAILFROM switches to simulation: the send is skipped but still traced.
            ' CBool accepts "true"/"false" or numeric text; other text throws and ends in the
            ' Catch.
            If Not Directory.Exists(ConfigurationManager.AppSettings("pathBase").ToString + "/Configuracion.xml") Then
                xDoc.Load(ConfigurationManager.AppSettings("pathBase").ToString + "/Configuracion.xml")
                If Not xDoc.SelectSingleNode("/CONFIGURACION/EMAILFROM/@DEBUG") Is Nothing Then
                    bDebugCorreos = CBool(xDoc.SelectSingleNode("/CONFIGURACION/EMAILFROM/@DEBUG").InnerText.Trim)
                End If
            End If
            Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Entro")

            If sMails <> "" Then
                Dim objSM As SM1968
                ' Invalid addresses are filtered out first. The PDF is built from xSolicitud only
                ' when no path was stored earlier, and strPathPDF is empty if generation fails.
                sMails = validarCadenaConMails(sMails)
                If outputPDF = "" Then
                    strPathPDF = generarPDF(isXSL, xDocImprimir, sIdSolicitud.Trim)
                Else
                    strPathPDF = outputPDF
                End If

                sMails = sMails.TrimEnd(CChar(","))


                '================================
                ' Activar correo
                '================================
                objSM = New SM1968

                '================================
                ' para five nines
                '================================
                objSM.IdKatios = gsIdKatios

                objSM.PathArchivo = strPathPDF
                ' A non-empty sAsunto becomes the body text; the subject always comes from
                ' sAsuntoMail, set by generarAsunto or setAsunto.
                If sAsunto = "" Then
                    Select Case gsIdKatios
                        ' These environment ids get the longer signed body; all others get only
                        ' the no-reply line.
                        Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                            objSM.Texto = "Correo generado automáticamente. No responder " & vbCrLf & vbCrLf & "Adjunto encontrará archivo PDF con la información de su Solicitud " & vbCrLf & vbCrLf & "Notificaciones" & vbCrLf & "Finanzas Demo"
                        Case Else
                            objSM.Texto = "Correo generado automáticamente. No responder " & vbCrLf & vbCrLf
                    End Select
                Else
                    objSM.Texto = sAsunto
                End If

                objSM.Para = sMails
                objSM.Asunto = sAsuntoMail
                If bDebugCorreos = False Then
                    ' Unlike enviarMailValidacion, this send passes no sender or password.
                    objSM.Send(False, "", "", False)
                Else
                    Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Correo en simulación")
                End If
                Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Salio a: " & sMails)
            Else
                Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "########## No hay correo destino, por favor configurar")
            End If
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Salio Error:" & ex.Message)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Sends one prepared PDF to one address and records a diary transaction through the given
    ''' FRNKatios. Nothing happens when bEnviarMailCliente is False. The shared recipient lists are
    ''' not used.
    ''' </summary>
    Public Sub enviarMailConPDF(ByVal sPathPDF As String, ByVal sTexto As String, ByVal eMail As String, ByVal asunto As String, ByVal oNegocio As FRNKatios, ByVal bEnviarMailCliente As Boolean)
        Try

            If bEnviarMailCliente = True Then

                Dim xDoc As New XmlDocument
                Dim bDebugCorreos As Boolean = False

                If Not Directory.Exists(ConfigurationManager.AppSettings("pathBase").ToString + "/Configuracion.xml") Then
                    xDoc.Load(ConfigurationManager.AppSettings("pathBase").ToString + "/Configuracion.xml")
                    If Not xDoc.SelectSingleNode("/CONFIGURACION/EMAILFROM/@DEBUG") Is Nothing Then
                        bDebugCorreos = CBool(xDoc.SelectSingleNode("/CONFIGURACION/EMAILFROM/@DEBUG").InnerText.Trim)
                    End If
                End If
                Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Entro")

                Dim objSM As SM1968

                '================================
                ' Activar correo
                '================================
                objSM = New SM1968

                '================================
                ' para five nines
                '================================
                objSM.IdKatios = gsIdKatios
                objSM.PathArchivo = sPathPDF
                objSM.Texto = sTexto

                objSM.Para = eMail
                objSM.Asunto = asunto

                If bDebugCorreos = False Then
                    objSM.Send(False, "", "", False)
                    ' The diary entry is written after a real send and also in simulation, with
                    ' text that tells the two cases apart.
                    oNegocio.crearTransaccionDiario("052", 0, "", "Envio Correo a: " & eMail, "6901", String.Empty, String.Empty, Nothing, "P", "0", "0", "", "", "", "", "", "")
                Else
                    oNegocio.crearTransaccionDiario("052", 0, "", "No Envio Correo, simulacion a: " & eMail, "6901", String.Empty, String.Empty, Nothing, "P", "0", "0", "", "", "", "", "", "")
                    Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Correo en simulación")
                End If

                Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Salio a: " & eMail)

            End If


        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Salio Error:" & ex.Message)
        End Try
    End Sub

    Public Function validarCadenaConMails(ByVal sCadena As String) As String

        Dim sNewCadena As String = sCadena
        Dim bValidacion As Boolean
        If sCadena <> "" Then

            For Each sCorreo As String In sCadena.Split(","c)

                If sCorreo.Trim <> "" Then
                    bValidacion = validar_Mail(sCorreo.Trim)
                    If bValidacion = False Then
                        sNewCadena = sNewCadena.Replace("," & sCorreo, "")
                    End If
                End If
            Next
        End If
        Return sNewCadena
    End Function

    ''' <summary>
    ''' Writes the XML to TEMP\XMLSolicitud.xml, transforms it with the XSL into
    ''' TEMP\&lt;id&gt;.html, then converts that HTML into TEMP\&lt;id&gt;.pdf and returns the PDF
    ''' path. Returns "" on any failure.
    ''' </summary>
    Public Function generarPDF(ByVal isXSL As String, ByVal ixDocImprimir As XmlDocument, ByVal idSolicitud As String) As String


        Dim streamReader As StreamReader
        Dim sPath, html As String
        Dim converter As Winnovative.PdfConverter
        Dim settings As XsltSettings
        Dim strarchivoXMLTemp As String
        Dim xslt As XslCompiledTransform
        Try
            converter = New Winnovative.PdfConverter

            converter.LicenseKey = "YOUR_WINNOVATIVE_LICENSE_KEY"
            ' Creates the TEMP folder on first use so that the Save and Transform calls below have
            ' a target directory.
            If Not Directory.Exists(ConfigurationManager.AppSettings("pathBase").ToString + "\TEMP") Then
                Directory.CreateDirectory(ConfigurationManager.AppSettings("pathBase").ToString + "\TEMP")
            End If

            xslt = New System.Xml.Xsl.XslCompiledTransform
            ' Both fields are assigned before the transform runs, so they hold these paths even if
            ' a later step fails.
            output = ConfigurationManager.AppSettings("pathBase").ToString + "\TEMP\" & idSolicitud & ".html"
            outputPDF = ConfigurationManager.AppSettings("pathBase").ToString + "\TEMP\" & idSolicitud & ".pdf"

            If gsPathxsls = "" Then
                sPath = ConfigurationManager.AppSettings("pathBase").ToString + "\XSL\"
            Else
                sPath = gsPathxsls
            End If

            strarchivoXMLTemp = ConfigurationManager.AppSettings("pathBase").ToString + "\TEMP\XMLSolicitud.xml"
            ' XsltSettings(False, True) turns off the XSLT document() function and allows embedded
            ' script blocks in the template.
            settings = New XsltSettings(False, True)
            ixDocImprimir.Save(strarchivoXMLTemp)

            Try

                ' A load error is ignored here; Transform then fails on the unloaded transform,
                ' and the outer Catch returns "".
                xslt.Load(sPath + isXSL, settings, New XmlUrlResolver())
            Catch ex As Exception

            End Try

            xslt.Transform(strarchivoXMLTemp, output)



            streamReader = New StreamReader(output)
            html = streamReader.ReadToEnd()
            converter.SavePdfFromHtmlStringToFile(html, outputPDF)

            Return outputPDF
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function validar_Mail(ByVal sMail As String) As Boolean

        ' retorna true o false   
        Return System.Text.RegularExpressions.Regex.IsMatch(sMail,
              "^([\w-]+\.)*?[\w-]+@[\w-]+\.([\w-]+\.)*?[\w]+$")
    End Function

    ''' <summary>
    ''' Looks up the description for the trimmed, upper-cased sub-state and falls back to the raw
    ''' sub-state when none exists. Only "MAIL" sets sAsuntoMail; an error leaves it unchanged.
    ''' </summary>
    Public Sub generarAsunto(ByVal ioSolicitud As Solicitud, ByVal sSubEstado As String, ByVal sOpcion As String, ByVal xDescripcion As XmlDocument)

        Dim sDescripcionSubEstado As String = String.Empty
        Try
            If Not xDescripcion.SelectSingleNode("/DESCRIPCIONES/DESCRIPCION[@SUBESTADO='" & sSubEstado.Trim.ToUpper & "']") Is Nothing Then
                sDescripcionSubEstado = xDescripcion.SelectSingleNode("/DESCRIPCIONES/DESCRIPCION[@SUBESTADO='" & sSubEstado.Trim.ToUpper & "']/@DESCRIPCION").InnerText
            Else
                sDescripcionSubEstado = sSubEstado
            End If

            If sOpcion = "MAIL" Then
                sAsuntoMail = "NOTIFICACIONES FABRICA FINANZAS DEMO: SOLICITUD #" + ioSolicitud.IdSolicitud.Trim + " SE ENCUENTRA EN ESTADO: " + sDescripcionSubEstado
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shortcut that always renders with ANALISIS.xsl and uses the default body.
    ''' </summary>
    Public Sub enviarMail(ByVal ioSolicitud As Solicitud)
        enviarMail("ANALISIS.xsl", ioSolicitud.IdSolicitud, "")
    End Sub
    ''' <summary>
    ''' Stores the body that enviarMailValidacion uses; for "VC" an empty body is replaced by the
    ''' text from getMensajesText.
    ''' </summary>
    Public Sub setMensaje(ByVal texto As String)
        sTexto = texto
    End Sub
    ''' <summary>
    ''' Stores the attachment path, which enviarMail reuses instead of generating a PDF. When HTML
    ''' is given, it is first rendered to PDF at that path.
    ''' </summary>
    Public Sub setAdjunto(ByVal path As String, Optional ByVal html As String = "")

        outputPDF = path

        If html <> "" Then
            Dim converter As Winnovative.PdfConverter
            converter = New Winnovative.PdfConverter

            converter.LicenseKey = "YOUR_WINNOVATIVE_LICENSE_KEY"
            converter.SavePdfFromHtmlStringToFile(html, outputPDF)

        End If
    End Sub
    ''' <summary>
    ''' Sender credentials used only by enviarMailValidacion when it calls Send.
    ''' </summary>
    Public Sub setRemitente(ByVal remitente As String, ByVal clave As String)
        sRemitente = remitente
        sClave = clave
    End Sub

#Region "Funcion de envio de correos para validaciones de correos"
    ''' <summary>
    ''' Procedimiento que gestiona el envio de correos
    ''' </summary>
    Public Sub enviarMailValidacion(ByVal sEmailValidar As String, ByVal sAccion As String, ByVal nombreAsuntoAdicional As String,
                                    Optional ByVal sMailsCC As String = "", Optional ByVal bCorreosCCO As Boolean = False)

        ' Sends to a given address list instead of the collected one. sAccion picks subject, body
        ' and attachment. Each send, real or simulated, is logged to the diary with sIDKEY.
        Try


            Dim objKatios As New FRNKatios(gsIdKatios)
            Dim xDoc As New XmlDocument
            Dim bDebugCorreos As Boolean = False
            Dim sMsg As String
            Dim xDocImprimir As New XmlDocument
            xDocImprimir = xSolicitud
            Dim sMailOculto As String

            If Not Directory.Exists(ConfigurationManager.AppSettings("pathBase").ToString + "/Configuracion.xml") Then
                xDoc.Load(ConfigurationManager.AppSettings("pathBase").ToString + "/Configuracion.xml")
                If Not xDoc.SelectSingleNode("/CONFIGURACION/EMAILFROM/@DEBUG") Is Nothing Then
                    bDebugCorreos = CBool(xDoc.SelectSingleNode("/CONFIGURACION/EMAILFROM/@DEBUG").InnerText.Trim)
                End If
            End If
            Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Entro")

            If sEmailValidar <> "" Then

                sMailOculto = ""
                sMailOculto = validarCadenaConMails(sMailsCC)


                Dim objSM As SM1968

                ' Replaces the collected list instead of adding to it, so only the validated
                ' sEmailValidar addresses receive this mail.
                sMails = validarCadenaConMails(sEmailValidar)
                sMails = sMails.TrimEnd(CChar(","))
                '================================
                ' Activar correo
                '================================
                objSM = New SM1968


                '================================
                ' para five nines
                '================================
                objSM.IdKatios = gsIdKatios

                Select Case sAccion
                    ' "VC" validation mail: if no body was set, one with the activation link is
                    ' built, and sTexto keeps it for later calls.
                    Case "VC"
                        If sTexto Is Nothing OrElse sTexto.Trim = "" Then
                            sTexto = getMensajesText(sEmailValidar)
                        End If
                        objSM.Texto = sTexto
                        objSM.Asunto = "Validación de Correo " & nombreAsuntoAdicional
                    Case "CAP"
                        objSM.Asunto = "Aprobación Crédito " & nombreAsuntoAdicional
                        objSM.Texto = sTexto
                        ' The PDF path and the additional attachments are joined with ";". With no
                        ' extras, "a.pdf;" is trimmed to "a.pdf".
                        objSM.PathArchivo = outputPDF & ";" & AdjuntosAdicionales
                        objSM.PathArchivo = objSM.PathArchivo.TrimEnd(CChar(";"))


                    Case "PLP"
                        objSM.Texto = sTexto
                        objSM.Asunto = sAsuntoMail
                        objSM.PathArchivo = outputPDF
                    ' Unknown actions send the stored body and subject with no attachment.
                    Case Else
                        objSM.Texto = sTexto
                        objSM.Asunto = sAsuntoMail
                End Select


                objSM.CC = sMailsCC
                objSM.Para = sMails

                If bDebugCorreos = False Then
                    ' Passes the sender and password from setRemitente; bCorreosCCO is handed to
                    ' Send unchanged.
                    objSM.Send(True, sRemitente, sClave, bCorreosCCO)
                    sMsg = ""

                Else
                    Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Correo en simulación")
                    sMsg = " en simulacion "
                End If

                Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Salio a: " & sMails)
                objKatios.crearTransaccionDiario("052", 0, "", "Envio Correo a:" & sMsg & sMails & " Con IDkey:" & sIDKEY, "6901", String.Empty, String.Empty, Nothing, "P", "0", "0", "", "", "", "", "", "")


            Else
                Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "########## No hay correo destino, por favor configurar")
            End If
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(He_Trace.TraceTipos.INFO, "enviarMail", "Salio Error:" & ex.Message)
        End Try
    End Sub
#End Region
    Public Sub setAsunto(ByVal isAsunto As String)
        sAsuntoMail = isAsunto
    End Sub
    ''' <summary>
    ''' Builds the HTML body of the validation mail. The link is URLBase plus the validation page,
    ''' with sIDKEY as the key, so sIDKEY must be set first. The listed environment ids get the
    ''' longer text with contact details.
    ''' </summary>
    Public Function getMensajesText(ByVal sMailValdar) As String

        Dim URLBase As String = ConfigurationManager.AppSettings("URLBase").ToString

        Select Case gsIdKatios
            Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                Dim sTexto As String = ""
                sTexto = sTexto & "<font color=#336699>"
                sTexto = sTexto & "Hemos registrado la siguiente dirección de correo asociada a su solicitud de crédito con Finanzas "
                sTexto = sTexto & "Demo S.A.S./Cooperativa Demo: " & sMailValdar & ". <br/>"
                sTexto = sTexto & "<br/>Para activar esta dirección, haga <a href='" & URLBase & "/we7/Site/ValidacionCorreo.aspx?key=" & sIDKEY & "' target='_blank'>Click aquí</a>. Se abrirá una ventana en el explorador de Internet "
                sTexto = sTexto & "confirmando la activación. Si tiene algún inconveniente con la activación, contáctenos en Bogotá al 555 0100 o "
                sTexto = sTexto & "desde cualquier teléfono fijo a nuestra línea gratuita nacional 01 8000 000000."
                sTexto = sTexto & "<br/><br/>Una vez activada su cuenta y aprobada su solicitud, a esta dirección enviaremos todas las comunicaciones "
                sTexto = sTexto & "relacionadas con su crédito."
                sTexto = sTexto & "<br/><br/>Cordialmente,"
                sTexto = sTexto & "<br/><br/>Finanzas Demo,"
                sTexto = sTexto & "</font>"

                Return sTexto
            Case Else
                Dim sTexto As String = ""
                sTexto = sTexto & "<font color=#336699>"
                sTexto = sTexto & "Hemos registrado la siguiente dirección de correo asociada a su solicitud de crédito  "
                sTexto = sTexto & sMailValdar & ". <br/>"
                sTexto = sTexto & "<br/>Para activar esta dirección, haga <a href='" & URLBase & "/we7/Site/ValidacionCorreo.aspx?key=" & sIDKEY & "' target='_blank'>Click aquí</a>. Se abrirá una ventana en el explorador de Internet "
                sTexto = sTexto & "confirmando la activación."
                sTexto = sTexto & "</font>"

                Return sTexto
        End Select

    End Function

End Class
