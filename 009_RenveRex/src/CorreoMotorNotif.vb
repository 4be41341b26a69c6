Imports PrisaDex
Imports System
Imports System.xml
Imports System.Text
Imports System.Configuration

Imports System.Data.SqlClient

Imports System.Web.Services
Imports System.IO
Imports WE7EncCLV
Imports Fachada

Public Class CorreoMotorNotif


    Public Function GenerarTrasaccionDiarioVC(ByVal sIdLorrinix As String, ByVal sTDoc As String, ByVal sNDoc As String, ByVal sEMail As String, ByVal sIdKey As String, ByRef sError As [String]) As String

        Dim sIdDiario As String = ""

        Try

            'Crear un consultor de Lorrinix.
            Dim oConsultorXmlK As New FRNLorrinix(sIdLorrinix)

            'Creamos objeto XMLDocument para leer consulta.
            Dim oXmlDoc As New XmlDocument
            ' The reference joins document type and number with a hyphen, e.g. "CC" and "123" give
            ' "CC-123". The description embeds both the address and the key.
            oXmlDoc = oConsultorXmlK.crearTransaccionDiario("0903", 0, sTDoc & "-" & sNDoc, "Envio Correo a: " & sEMail & " Con IDkey:" & sIdKey, "6901", "VALCORREO", String.Empty, Nothing, "P", "0", "", "", "", "", "TERMINADO", "0", "")

            'Mira a ver si hay un error.
            If oXmlDoc.SelectSingleNode("RESPUESTA/ERROR") IsNot Nothing Then
                ' CInt throws on non-numeric ERROR text, which falls to the Catch and reaches the
                ' caller through sError.
                If CInt(oXmlDoc.SelectSingleNode("RESPUESTA/ERROR").InnerText) <= 0 Then
                    If oXmlDoc.SelectSingleNode("//TRANSACCION/@IdDiario") IsNot Nothing Then  'Verifica la existencia de IdDiario.
                        sIdDiario = oXmlDoc.SelectSingleNode("//TRANSACCION/@IdDiario").Value.Trim
                    End If
                Else
                    sError = oXmlDoc.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText
                    sIdDiario = ""
                End If
            Else
                sError = "No se genero transaccion en el Diario"
                sIdDiario = ""
            End If

        Catch ex As Exception
            sError = ex.Message
            sIdDiario = ""
        End Try

        Return sIdDiario

    End Function

    ''' <summary>
    ''' Builds the HTML validation message and writes it to InfoCorreo.html under
    ''' PathArchivosXIdDiario\sIdLorrinix\sIdDiario\CMENSAJE, the folder ArmarXMLNotificacion scans
    ''' when its text is "OUTPUT". Returns True only after the file is written. An empty IdDiario, a
    ''' missing setting or an IO exception returns False with sError set.
    ''' </summary>
    Public Function CuerpoMsjValidacionCorreo(ByVal sIdLorrinix As String, ByVal sEMail As String, ByVal sURL As String, ByVal sIdKey As String, ByVal sIdDiario As String, ByRef sError As [String]) As Boolean
        Try

            Dim sCuerpoMsj As String = ""
            ' The listed identifiers link straight to sURL, so for them the caller passes the
            ' complete activation link. Every other identifier gets sURL plus the
            ' ValidacionCorreo.aspx path, with sIdKey as the key query value.
            Select Case sIdLorrinix
                Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                    sCuerpoMsj &= "<font color=#336699>"

                    sCuerpoMsj &= "Hemos registrado la siguiente dirección de correo asociada a su solicitud de crédito con Prestamos "
                    sCuerpoMsj &= "Ejemplares S.A./Fondo Demo: " & sEMail & ". <br/>"
                    sCuerpoMsj &= "<br/>Para activar esta dirección, haga <a href='" & sURL & "' target='_blank'>Click aquí</a>. Se abrirá una ventana en el explorador de Internet "
                    sCuerpoMsj &= "confirmando la activación. Si tiene algún inconveniente con la activación, contáctenos en Bogotá al 555 0100 o "
                    sCuerpoMsj &= "desde cualquier teléfono fijo a nuestra línea gratuita nacional 01 8000 555010."


                    sCuerpoMsj &= "<br/><br/>Una vez activada su cuenta y aprobada su solicitud, a esta dirección enviaremos todas las comunicaciones "
                    sCuerpoMsj &= "relacionadas con su crédito."

                    sCuerpoMsj &= "<br/><br/>Cordialmente,"

                    sCuerpoMsj &= "<br/><br/>Prestamos Ejemplares,"

                    sCuerpoMsj &= "</font>"
                Case Else
                    sCuerpoMsj = "<font color=#336699>"


                    sCuerpoMsj &= "Hemos registrado la siguiente dirección de correo asociada a su solicitud de crédito  "
                    sCuerpoMsj &= sEMail & ". <br/>"
                    sCuerpoMsj &= "<br/>Para activar esta dirección, haga <a href='" & sURL & "/we7/Site/ValidacionCorreo.aspx?key=" & sIdKey & "' target='_blank'>Click aquí</a>. Se abrirá una ventana en el explorador de Internet "
                    sCuerpoMsj &= "confirmando la activación."

                    sCuerpoMsj &= "</font>"

            End Select


            ' This check runs after the body is built, so an empty IdDiario fails before any
            ' directory or file is touched.
            If sIdDiario = "" Then
                sError = "El IdDiario no puede ser vacio."


                Return False
            End If

            If ConfigurationManager.AppSettings("PathArchivosXIdDiario") IsNot Nothing Then

                Dim sPathArchivos As String = ConfigurationManager.AppSettings("PathArchivosXIdDiario").ToString

                ' CreateDirectory creates every missing level of the path, so the first message
                ' for a new IdDiario needs no folders to exist beforehand.
                If Not System.IO.Directory.Exists(sPathArchivos & "\" & sIdLorrinix & "\" & sIdDiario & "\" & "CMENSAJE") Then
                    System.IO.Directory.CreateDirectory(sPathArchivos & "\" & sIdLorrinix & "\" & sIdDiario & "\" & "CMENSAJE")
                End If


                ' FileMode.Create overwrites an existing InfoCorreo.html, so a second call for the
                ' same IdDiario replaces the earlier body.
                Using vFSE As New System.IO.FileStream(sPathArchivos & "\" & sIdLorrinix & "\" & sIdDiario & "\CMENSAJE\InfoCorreo.html", System.IO.FileMode.Create)

                    Using sw As New System.IO.StreamWriter(vFSE, Encoding.UTF8)
                        sw.WriteLine(sCuerpoMsj)
                        sw.Close()
                        sw.Dispose()
                        vFSE.Close()
                        vFSE.Dispose()
                    End Using

                End Using
            Else
                sError = "No existe configuracion para guardar el cuerpo del mensaje (PathArchivosXIdDiario)."

                Return False
            End If


            Return True

        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assembles the notification XML as a string holding one NOTIFICACION on channel MAIL, with
    ''' the IdDiario as IDPROCESO and sIdLorrinix as IDKATIOS. Any failure returns "". Only
    ''' exceptions set sError; the OUTPUT-mode failures just write a trace and leave sError as
    ''' passed.
    ''' </summary>
    Public Function ArmarXMLNotificacion(ByVal sIdLorrinix As String, ByVal sIdDiario As String, ByVal sDestinatario As String, ByVal sTextoMensaje As String, ByVal sAsunto As String,
                                         Optional ByRef sError As String = "", Optional sIdSrv As String = "MAILORG") As String

        Try
            Dim sXMLNotificar As String
            sXMLNotificar = "<NOTIFICACIONES>" _
                                        & "<NOTIFICACION IDPROCESO=""" & EscaparXml(sIdDiario) & """ IDKATIOS=""" & EscaparXml(sIdLorrinix) & """ CANAL=""MAIL"" IDSRV=""" & EscaparXml(sIdSrv) & """"
            sXMLNotificar &= ">"
            sXMLNotificar &= "<DESTINATARIO>" _
                   & "<CORREO>" & EscaparXml(sDestinatario) & "</CORREO>" _
                   & "</DESTINATARIO>"

            sXMLNotificar &= "<MENSAJE>"


            ' "OUTPUT", in any letter case and with any padding, switches to file mode. Instead of
            ' the literal text, each .html path in the IdDiario's CMENSAJE folder becomes an
            ' OUTPUT element, such as the InfoCorreo.html written by CuerpoMsjValidacionCorreo. An
            ' existing but empty folder yields a MENSAJE with no OUTPUT entries rather than "".
            If sTextoMensaje.Trim.ToUpper = "OUTPUT" Then

                If ConfigurationManager.AppSettings("PathArchivosXIdDiario") IsNot Nothing Then
                    Dim sPathArchivos As String = ConfigurationManager.AppSettings("PathArchivosXIdDiario").ToString
                    If IO.Directory.Exists(sPathArchivos & "\" & sIdLorrinix & "\" & sIdDiario & "\" & "CMENSAJE") Then


                        Dim sLista() As String = IO.Directory.GetFiles(sPathArchivos & "\" & sIdLorrinix & "\" & sIdDiario & "\" & "CMENSAJE", "*.html")
                        Dim sArchivo As String
                        For Each sArchivo In sLista
                            ' The element holds the full path returned by GetFiles, not the file's
                            ' content.
                            sXMLNotificar &= "<OUTPUT>" & EscaparXml(sArchivo) & "</OUTPUT>"
                        Next

                    Else
                        Trace.we7Trace.GetInstance.escribir(1, "ArmarXMLNotificacion()", "No existe XPath: " & sPathArchivos & "\" & sIdLorrinix & "\" & sIdDiario & "\" & "CMENSAJE")
                        Return ""
                    End If
                Else
                    Trace.we7Trace.GetInstance.escribir(1, "ArmarXMLNotificacion()", "Error: No esta configurado el XPath para consultar los archivos por IdDiario (PathArchivosXIdDiario), IdDiario: " & sIdDiario)
                    Return ""
                End If

            Else
                ' Escaping lets markup in the text, such as an HTML body, travel as character data
                ' inside CMENSAJE without breaking the document structure.
                sXMLNotificar &= "<CMENSAJE>" & EscaparXml(sTextoMensaje) & "</CMENSAJE>"
            End If

            sXMLNotificar &= "<ASUNTO>" & EscaparXml(sAsunto) & "</ASUNTO>"

            sXMLNotificar &= "</MENSAJE>"

            ' ADJUNTOS is emitted empty in every branch.
            sXMLNotificar &= "<ADJUNTOS></ADJUNTOS>"
            sXMLNotificar &= "</NOTIFICACION></NOTIFICACIONES>"

            Return sXMLNotificar
        Catch ex As Exception
            sError = ex.Message
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' SecurityElement.Escape replaces &amp;, &lt;, &gt;, quotes and apostrophes with entities, so
    ''' values can sit in element text and in double-quoted attributes. Nothing becomes "" instead
    ''' of throwing.
    ''' </summary>
    Private Shared Function EscaparXml(ByVal sValor As String) As String
        If sValor Is Nothing Then
            Return ""
        End If
        Return System.Security.SecurityElement.Escape(sValor)
    End Function


End Class
