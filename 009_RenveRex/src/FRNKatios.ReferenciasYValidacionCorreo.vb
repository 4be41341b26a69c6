Imports PrisaDex
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports wnvhtmltopdf
Imports pdfsharp_Merge
Imports System.Configuration
Imports System.Web.Services
Imports KTServiciosK
Imports IDAutomation.LinearBarCode

Partial Public Class FRNKatios
    Public Function empresa_AdicionarReferencia(ByVal isIdUsuario As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Xml.XmlDocument
        Dim sBDatK As String = getEmpresaBDat()
        Dim lsSql, sIdTecUsuario, sMsgError As String
        Dim lMsgError As Long
        Dim oSQL As New GSQL(sBDatK)
        Dim xRta As Xml.XmlDocument
        Dim dtFechaSol As Date
        xRta = New Xml.XmlDocument
        dtFechaSol = Now
        Dim sUrlBase As String
        Dim libody As String = ""

        sIdTecUsuario = Left(isIdUsuario, 1) + Left(isIdUsuarioRef, 1) + Mid(isCelUsuario, 5, 3) + Format(dtFechaSol, "MMddsmh")

        lsSql = "INSERT INTO referencias ( IdUsuario, IdReferencia,CelularReferencia, IdRefValidado, IdKey, FechaSolicitud, Nombre, Obsv1) values ("
        lsSql &= " '" & Replace(isIdUsuario, "'", "''") & "',"
        lsSql &= " '" & Replace(isIdUsuarioRef, "'", "''") & "',"
        lsSql &= " '" & Replace(isCelUsuario, "'", "''") & "',"
        lsSql &= " '0',"
        lsSql &= " '" & Replace(sIdTecUsuario, "'", "''") & "',"
        lsSql &= " '" & dtFechaSol.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
        lsSql &= " '" & Replace(isNombre, "'", "''") & "',"
        lsSql &= " '" & Replace(isObsv1, "'", "''") & "')"


        'Envio e-mail de ACEPTACION DE REFERENCIAS
        oSQL.SQL_EjecutaSentencia(lsSql, lMsgError, sMsgError)
        If lMsgError = 0 Then
            sUrlBase = ConfigurationManager.AppSettings("URLBase").ToString()
            Dim objCorreo As New SM1968
            objCorreo.De = TraerCorreoAdministrador(gsIdLorrinix)
            objCorreo.Para = isIdUsuarioRef
            objCorreo.Asunto = isIdUsuario & " Esta Solicitando una Referencia "
            libody = TraerTexto("EmailRef.txt")
            libody = libody.Replace("@FECHA@", Trim(Now.ToLongDateString))
            libody = libody.Replace("@NOMBRE@", isNombreUsuario)
            libody = libody.Replace("@LINK@", sUrlBase + "/WPE7/Certificacion.aspx?Id=" & "REF" & "&Folder=" & Trim(gsIdLorrinix) & "&IdReferencia=" & sIdTecUsuario)

            objCorreo.Texto = libody
            objCorreo.Send(False, "", "", False)
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")
        Else
            xRta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sMsgError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return xRta


    End Function

    Public Function empresa_AdicionarReferenciaPersona(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombreUsuario As String, ByVal isIdUsuarioRef As String, ByVal isCelUsuario As String, ByVal isNombre As String, ByVal isObsv1 As String) As System.Xml.XmlDocument
        Dim sBDatK As String = getEmpresaBDat()
        Dim lsSql, sIdTecUsuario, sMsgError As String
        Dim lMsgError As Long
        Dim oSQL As New GSQL(sBDatK)
        Dim xRta As Xml.XmlDocument
        Dim dtFechaSol As Date
        xRta = New Xml.XmlDocument

        dtFechaSol = (Now.ToString("yyyy/MM/dd"))
        Dim sUrlBase As String
        Dim libody As String = ""

        sIdTecUsuario = Left(isTDoc, 1) + Left(isNDoc, 1) + Left(isIdUsuarioRef, 1) + Mid(isCelUsuario, 5, 3) + Format(dtFechaSol, "MMddsmh")

        lsSql = "INSERT INTO referencias ( TDoc , NDoc, IdReferencia,CelularReferencia, IdRefValidado, IdKey, FechaSolicitud, Nombre,IdLorrinix,Obsv1) values ("
        lsSql &= " '" & Replace(isTDoc, "'", "''") & "',"
        lsSql &= " '" & Replace(isNDoc, "'", "''") & "',"
        lsSql &= " '" & Replace(isIdUsuarioRef, "'", "''") & "',"
        lsSql &= " '" & Replace(isCelUsuario, "'", "''") & "',"
        lsSql &= " '0',"
        lsSql &= " '" & Replace(sIdTecUsuario, "'", "''") & "',"
        lsSql &= " '" & dtFechaSol.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
        lsSql &= " '" & Replace(isNombre, "'", "''") & "',"
        lsSql &= " '" & gsIdLorrinix & "',"
        lsSql &= " '" & Replace(isObsv1, "'", "''") & "')"


        'Envio e-mail de ACEPTACION DE REFERENCIAS
        oSQL.SQL_EjecutaSentencia(lsSql, lMsgError, sMsgError)
        If lMsgError = 0 Then
            sUrlBase = ConfigurationManager.AppSettings("URLBase").ToString()
            Dim objCorreo As New SM1968
            objCorreo.De = TraerCorreoAdministrador(gsIdLorrinix)
            objCorreo.Para = isIdUsuarioRef
            objCorreo.Asunto = isNDoc & " Esta Solicitando una Referencia "
            libody = TraerTexto("EmailRef.txt")
            libody = libody.Replace("@FECHA@", Trim(Now.ToLongDateString))
            libody = libody.Replace("@NOMBRE@", isNombreUsuario)
            libody = libody.Replace("@LINK@", sUrlBase + "/WPE7/Certificacion.aspx?Id=" & "REF" & "&Folder=" & Trim(gsIdLorrinix) & "&IdReferencia=" & sIdTecUsuario)

            objCorreo.Texto = libody
            objCorreo.Send(False, "", "", False)
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")
        Else
            xRta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sMsgError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return xRta


    End Function

    '---------------INICIO DATOS PERSONA----------------------------

    Public Function RedireccionValidacionCorreo(ByVal sIDKey As String) As Xml.XmlDocument
        Dim lsSql As String
        Dim sMsgError As String = ""
        Dim lMsgError As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim lValor As String
        Dim xRta As New Xml.XmlDocument


        'consulto si esta la persona
        lsSql = "select IdKey from PERSONAS WITH(NOLOCK) WHERE IDKey='" & Replace(sIDKey, "'", "''") & "' and idkatios='" & Idkatios & "'"
        lValor = oSQL.sql_SeleccionValor(lsSql, lMsgError, sMsgError)
        If lMsgError <> 0 Then
            xRta.LoadXml("<RESPUESTA><ERROR>" & lMsgError & "</ERROR><DESCRIPCION>Error en Busqueda" & System.Security.SecurityElement.Escape(sMsgError) & "</DESCRIPCION></RESPUESTA>")
            Return xRta
        End If

        ' actualiza el estado de validacion de la persona
        lMsgError = resetKeyPersona(sIDKey)
        If lMsgError <> 0 Then
            xRta.LoadXml("<RESPUESTA><ERROR>" & lMsgError & "</ERROR><DESCRIPCION>Error en Actualizar</DESCRIPCION></RESPUESTA>")
            Return xRta
        Else
            xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xRta
        End If

    End Function
    Public Function resetKeyPersona(ByVal sIDKey As String) As Long

        Dim lMsgError As Long
        Dim lData As Globales
        Dim lsSql As String
        Dim oRta As New Xml.XmlDocument
        Dim XmlMoratorios As New Xml.XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim sMsgError As String = ""
        'ACTUALIZACION DE PERSONAS CON ESTADO('V')
        lsSql = "UPDATE PERSONAS set  PERIdUsuarioValidado='V' where  IdKey = '" & Replace(sIDKey, "'", "''") & "' and idLorrinix='" & Idkatios & "' "
        oSQL.SQL_EjecutaSentencia(lsSql, lMsgError, sMsgError)

        crearTransaccionDiario("052", 0, "", "Se Valido el correo con IDkey:" & sIDKey, "6901", String.Empty, String.Empty, Nothing, "P", "0", "0", "", "", "", "", "", "")
        Return lMsgError
    End Function

    Public Function setPersonaGenericoxNDOC(ByVal sNDoc As String, ByVal sTDoc As String, ByVal xSET As System.Xml.XmlDocument) As System.Xml.XmlDocument
        Dim lMsgError As Long
        Dim xRta As New Xml.XmlDocument
        Dim lData As Globales
        Dim lsSql As String

        Try
            Dim oRta As System.Xml.XmlDocument = New Xml.XmlDocument
            Dim oSQL As GSQL = New GSQL(gsConexion)
            Dim lsError As String = ""
            Dim sSET As String = ""


            'construyo el SET para el UPDATE
            For Each oNodo As Xml.XmlNode In xSET.SelectNodes("/SET/ATRIBUTO")
                sSET = sSET & "[" & Replace(oNodo.Attributes("COLUMNA").Value, "]", "]]") & "]" & "='" & Replace(oNodo.Attributes("VALOR").Value, "'", "''") & "' ,"
            Next
            sSET = sSET.TrimEnd(",")


            lsSql = "UPDATE PERSONAS set " & sSET & " where  ndoc='" & Replace(sNDoc, "'", "''") & "' and tdoc='" & Replace(sTDoc, "'", "''") & "' and idLorrinix='" & Idkatios & "' "

            oSQL.SQL_EjecutaSentencia(lsSql, lMsgError, lsError)
            crearTransaccionDiario("052", 0, "", "Se Valido el correo de: " & sNDoc, "6901", String.Empty, String.Empty, Nothing, "P", "0", "0", "", "", "", "", "", "")
            xRta.LoadXml("<RESPUESTA><ERROR>" & lMsgError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsError) & "</DESCRIPCION></RESPUESTA>")

            Return xRta

        Catch ex As Exception
            xRta.LoadXml("<RESPUESTA><ERROR>" & "1003" & "</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xRta
        End Try
    End Function
    Public Function setKeyPersona(ByVal sIDKey As String, ByVal sNDoc As String, ByVal sTDoc As String) As Long

        Dim lMsgError As Long
        Dim lData As Globales
        Dim lsSql As String
        Dim oRta As New Xml.XmlDocument
        Dim XmlMoratorios As New Xml.XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim sMsgError As String = ""
        'ACTUALIZACION DE IDKEY EN PERSONA
        lsSql = "UPDATE PERSONAS set IdKey = '" & Replace(sIDKey, "'", "''") & "' where  ndoc = '" & Replace(sNDoc, "'", "''") & "' and tdoc='" & Replace(sTDoc, "'", "''") & "' and idLorrinix='" & Idkatios & "' "
        oSQL.SQL_EjecutaSentencia(lsSql, lMsgError, sMsgError)

        Return lMsgError
    End Function
    Public Sub validarCorreo(sEmail As String, ByRef isTDoc As String, ByVal isNDoc As String, Optional xSolicitud As System.Xml.XmlDocument = Nothing, Optional isMotorNotificaciones As Boolean = False)
        Dim sUrlBase As String
        Dim lsIdKeyEncriptada As String
        Dim xEmail As EnvioCorreos
        Dim DNIParticipantes As String
        Dim enc As PrisaDex.Encripcion
        Dim sTexto As String
        Dim sPathCuerpo As String
        Dim sUrlValidacion As String
        Dim sPathArchivoIn As String
        Dim oXslCompTransform As System.Xml.Xsl.XslCompiledTransform
        Dim rutaBase As String
        Dim settings As System.Xml.Xsl.XsltSettings
        Dim oAtt As System.Xml.XmlAttribute

        Try
            sUrlBase = ConfigurationManager.AppSettings("URLBase").ToString()
            xEmail = New EnvioCorreos(gsIdLorrinix)
            DNIParticipantes = "CLAVE_ENCRIPCION"
            enc = New PrisaDex.Encripcion
            sUrlValidacion = sUrlBase + "/we7/Site/ValidacionCorreo.aspx?key="
            oXslCompTransform = New System.Xml.Xsl.XslCompiledTransform
            rutaBase = "C:\Desarrollo\BD\Docs\ORG\"
            sPathCuerpo = rutaBase & "tmp" & Format(Now, "ssff") & ".html"
            settings = New System.Xml.Xsl.XsltSettings(False, True)
            sPathArchivoIn = rutaBase & "xSol" & Format(Now, "ssff") & ".xml"
            sTexto = String.Empty

            'IDKEY EN URL ENCRIPTADO (IDKEY=IDKATIOS/ nrodoc + FECHA)
            lsIdKeyEncriptada = Idkatios & "/" & Mid(isNDoc, 3, 4) & Format(Now.Date, "MMddsmh")
            lsIdKeyEncriptada = Encripcion.Encrypt(lsIdKeyEncriptada, DNIParticipantes)


            'agrego token
            sUrlValidacion = sUrlValidacion & lsIdKeyEncriptada

            If Not xSolicitud Is Nothing Then
                'cargo la url de validacion en la solicitud xml
                oAtt = xSolicitud.CreateAttribute("urlValidacion")
                oAtt.Value = sUrlValidacion
                xSolicitud.DocumentElement.Attributes.Append(oAtt)
                xSolicitud.Save(sPathArchivoIn)
                'CREO EL XML Y TRANSFROMO EL XML CON EL XSL PARA CARGAR EL CUERPO DEL CORREO(sPathCuerpo)-------------------
                oXslCompTransform.Load(rutaBase & "Confirmacion.xsl", settings, New System.Xml.XmlUrlResolver)
                oXslCompTransform.Transform(sPathArchivoIn, sPathCuerpo)

                'LEO Y CARGO EL ARCHIVO e-mail.html EN LA VARIABLE sTexto PARA CARGARLO EN EL MENSAJE----------------
                Dim sr As System.IO.StreamReader = New StreamReader(sPathCuerpo)
                sTexto = sr.ReadToEnd()
                xEmail.setMensaje(sTexto)
                sr.Close()

            End If

            setKeyPersona(lsIdKeyEncriptada, isNDoc, isTDoc)
            'IF PRIMERO PARA GUARDAR TRANSACCION DIARIO PARA EL CLIENTE Y MARCO COMO NOTIFICADO
            If isMotorNotificaciones Then
                Dim arrEmail As String() = sEmail.Trim(",").Split(",")
                For i As Integer = 0 To arrEmail.Length - 1
                    'Recorremos los correos para generar distintas notificaciones y grabar los archivos del/los XMLs
                    Dim sEmaill = arrEmail(i)
                    Dim sError As String = ""
                    Dim lsIdDiarioConsultado As String = ""
                    Dim lsTransaccionXML As String = ""

                    Dim oValCorreoMotor = New CorreoMotorNotif
                    'GENERAR TRASACCION DIARIO
                    lsIdDiarioConsultado = oValCorreoMotor.GenerarTrasaccionDiarioVC(gsIdLorrinix, isTDoc, isNDoc, sEmaill, lsIdKeyEncriptada, sError)

                    Dim MensajeAdjuntadoXML As Boolean = False
                    If Not xSolicitud Is Nothing Then
                        Dim rutaArchXidDiario As String
                        If Not ConfigurationManager.AppSettings("PathArchivosXIdDiario") Is Nothing Then
                            rutaArchXidDiario = ConfigurationManager.AppSettings("PathArchivosXIdDiario").ToString()

                            If Not Directory.Exists(rutaArchXidDiario & "\" & gsIdLorrinix & "\" & lsIdDiarioConsultado & "\CMENSAJE") Then
                                Directory.CreateDirectory(rutaArchXidDiario & "\" & gsIdLorrinix & "\" & lsIdDiarioConsultado & "\CMENSAJE")
                            End If
                            System.IO.File.Copy(sPathCuerpo, rutaArchXidDiario & "\" & gsIdLorrinix & "\" & lsIdDiarioConsultado & "\CMENSAJE\" & System.IO.Path.GetFileName(sPathCuerpo))
                            MensajeAdjuntadoXML = True
                        End If
                    End If


                    If lsIdDiarioConsultado <> "" Then
                        If MensajeAdjuntadoXML = False Then
                            'SI NO HAY XML SE GENERA EL MISMO A PARTIR DEL TEMPLATE Y LAS TAGS
                            Dim RtaMsjValEmail As Boolean = oValCorreoMotor.CuerpoMsjValidacionCorreo(gsIdLorrinix, sEmaill, sUrlValidacion, lsIdKeyEncriptada, lsIdDiarioConsultado, sError)
                            If RtaMsjValEmail Then
                                'ARMO EL XML DE NOTIFICACION PARA ES MANDAR A LA CONTROLADORA DE TODA ESTA PUT* MADRE
                                lsTransaccionXML = oValCorreoMotor.ArmarXMLNotificacion(gsIdLorrinix, lsIdDiarioConsultado, sEmaill, "OUTPUT", "Validación de Correo Cliente " & isNDoc, sError, "MAILORG")
                                If lsTransaccionXML <> "" Then
                                    InsertNotificacion(lsTransaccionXML) 'Acá se comprime todo (Transacción, XML adjunto al diario y se envía la notificación a la CL)
                                End If
                            End If
                        Else
                            lsTransaccionXML = oValCorreoMotor.ArmarXMLNotificacion(gsIdLorrinix, lsIdDiarioConsultado, sEmaill, "OUTPUT", "Validación de Correo Cliente " & isNDoc, sError, "MAILORG")
                            If lsTransaccionXML <> "" Then
                                InsertNotificacion(lsTransaccionXML) 'Acá se comprime todo (Transacción, XML adjunto al diario y se envía la notificación a la CL)
                            End If
                        End If

                    End If

                Next


            Else
                'ENVIO TEXTO CON LINK PARA VALIDAR
                xEmail.sIDKEY = lsIdKeyEncriptada
                xEmail.setMensaje(sTexto)
                xEmail.enviarMailValidacion(sEmail, "VC", "Cliente " & isNDoc, "", False)
            End If
            System.IO.File.Delete(sPathCuerpo)
            System.IO.File.Delete(sPathArchivoIn)
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "error en validar correo ", ex.Message)
            If Not String.IsNullOrEmpty(sPathCuerpo) AndAlso System.IO.File.Exists(sPathCuerpo) Then System.IO.File.Delete(sPathCuerpo)
            If Not String.IsNullOrEmpty(sPathArchivoIn) AndAlso System.IO.File.Exists(sPathArchivoIn) Then System.IO.File.Delete(sPathArchivoIn)
        End Try

    End Sub
    Public Function Envio_correo(ByVal xsl As String, Optional xSolicitud As System.Xml.XmlDocument = Nothing) As String
        Dim sUrlBase As String
        Dim sPathCuerpo As String
        Dim sPathArchivoIn As String
        Dim enc As PrisaDex.Encripcion
        Dim oXslCompTransform As System.Xml.Xsl.XslCompiledTransform
        Dim rutaBase As String
        Dim settings As System.Xml.Xsl.XsltSettings
        Dim oAtt As System.Xml.XmlAttribute
        Dim sTexto As String

        Try
            sUrlBase = ConfigurationManager.AppSettings("URLBase").ToString()
            enc = New PrisaDex.Encripcion
            oXslCompTransform = New System.Xml.Xsl.XslCompiledTransform
            rutaBase = "C:\Desarrollo\BD\Docs\ORG\"
            settings = New System.Xml.Xsl.XsltSettings(False, True)
            sTexto = String.Empty

            If Not System.IO.Directory.Exists(rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd")) Then
                System.IO.Directory.CreateDirectory(rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd"))
            End If

            sPathArchivoIn = rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd") & "/ARCHIVOSENVIADOS_xSol" & Format(Now, "ssff") & ".xml"
            sPathCuerpo = rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd") & "\tmp" & Format(Now, "ssff") & ".html"
            If Not xSolicitud Is Nothing Then
                xSolicitud.Save(sPathArchivoIn)
                oXslCompTransform.Load(rutaBase & xsl & ".xsl", settings, New System.Xml.XmlUrlResolver)
                oXslCompTransform.Transform(sPathArchivoIn, sPathCuerpo)

            End If


            System.IO.File.Delete(sPathArchivoIn)
            Return sPathCuerpo
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "error en enviar correo ", ex.Message)
        End Try

        Return Nothing
    End Function
    Public Sub Envio_correo(ByVal sEmail As String, sAsunto As String, ByRef isTDoc As String, ByVal isNDoc As String, ByVal xsl As String, Optional xSolicitud As System.Xml.XmlDocument = Nothing, Optional sCorreosCC As String = "", Optional bCorreosCCO As Boolean = False)
        Dim sUrlBase As String
        Dim xEmail As EnvioCorreos
        Dim enc As PrisaDex.Encripcion
        Dim sCuerpo As String
        Dim sTexto As String
        Dim sPathCuerpo As String
        Dim sPathArchivoIn As String
        Dim oXslCompTransform As System.Xml.Xsl.XslCompiledTransform
        Dim rutaBase As String
        Dim settings As System.Xml.Xsl.XsltSettings
        Dim oAtt As System.Xml.XmlAttribute

        Try
            sUrlBase = ConfigurationManager.AppSettings("URLBase").ToString()
            xEmail = New EnvioCorreos(gsIdLorrinix)
            enc = New PrisaDex.Encripcion
            oXslCompTransform = New System.Xml.Xsl.XslCompiledTransform
            rutaBase = "C:\Desarrollo\BD\Docs\ORG\"
            settings = New System.Xml.Xsl.XsltSettings(False, True)
            sTexto = String.Empty

            If Not System.IO.Directory.Exists(rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd")) Then
                System.IO.Directory.CreateDirectory(rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd"))
            End If

            sPathArchivoIn = rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd") & "/ARCHIVOSENVIADOS_xSol" & Format(Now, "ssff") & ".xml"
            sPathCuerpo = rutaBase & "ARCHIVOSENVIADOS" & Format(Now, "yyyyMMdd") & "\tmp" & Format(Now, "ssff") & ".html"
            If Not xSolicitud Is Nothing Then
                xSolicitud.Save(sPathArchivoIn)
                oXslCompTransform.Load(rutaBase & xsl & ".xsl", settings, New System.Xml.XmlUrlResolver)
                oXslCompTransform.Transform(sPathArchivoIn, sPathCuerpo)
                Dim sr As System.IO.StreamReader = New StreamReader(sPathCuerpo)
                sTexto = sr.ReadToEnd()
                xEmail.setMensaje(sTexto)
                sr.Close()
            End If
            xEmail.setMensaje(sTexto)
            xEmail.setAsunto(sAsunto)
            xEmail.enviarMailValidacion(sEmail, "Otros", "Cliente " & isNDoc, sCorreosCC, bCorreosCCO)
            System.IO.File.Delete(sPathCuerpo)
            System.IO.File.Delete(sPathArchivoIn)
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "error en enviar correo ", ex.Message)
        End Try

    End Sub
    Public Function isCambioCorreo(ByVal sEmail As String, ByVal sNDoc As String, ByVal sTDoc As String) As Boolean
        Dim lMsgError As Long
        Dim oSQL As GSQL
        Dim lsSql, lValor As String
        Dim sMsgError As String

        Try
            oSQL = New GSQL(gsConexion)
            sMsgError = ""


            lsSql = "select Email from PERSONAS WITH(NOLOCK) WHERE NDoc='" & Replace(sNDoc, "'", "''") & "' And Tdoc ='" & Replace(sTDoc, "'", "''") & "'"
            lValor = oSQL.sql_SeleccionValor(lsSql, lMsgError, sMsgError)
            If (lValor <> sEmail) Then
                Return True
            End If

            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
    '---------------FIN DATOS PERSONA----------------------------


End Class
