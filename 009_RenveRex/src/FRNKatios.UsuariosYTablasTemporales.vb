Imports WE7EncCLV
Imports EPPlus
Imports Fachada.BLL
Imports System.Data.SqlClient
Imports Trace.WNVHtml2Pdf
Imports Trace.WNVHtml2Pdf.Entities
Imports System.Configuration
Imports System.Net.Mail
Imports RenveRex.Colores.OrigenColores
Imports PrisaDex.Colores
Imports RenveRex.Colores
Imports System.Xml
Imports System.Globalization

Imports IDAutomation.LinearBarCode
Imports System.Drawing

Partial Public Class FRNKatios
#Region "Propiedades y variables"

#End Region


#Region "Funciones"


    Public Function empresa_AddPersonaFondo(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isNombres As String, ByVal isApellidos As String, _
                                            ByVal isCelular As String, ByVal isDocumento As String, ByVal isFechaNacimiento As String, ByVal isIdKey As String, _
                                            ByVal isTipoFondo As String, ByVal isCiuDocumento As String, ByVal isTDocConyuge As String, ByVal isNDocConyuge As String, _
                                            Optional sexo As String = "", Optional ByVal ibExistePersona As Boolean = False, Optional ByVal nombre1 As String = "", _
                                            Optional ByVal nombre2 As String = "", Optional ByVal apellido1 As String = "", Optional ByVal apellido2 As String = "", _
                                            Optional ByVal codigo As String = "") As XmlDocument
        Dim loXmlDatos As New XmlDocument
        Dim liReg As Long
        Dim lsRta As String
        Dim lsSQL As String
        Dim lsSQL2 As String
        Dim lsSQLAdmin As String
        Dim lsIdKey As String
        Dim lsMes As String

        Dim lsFechaActual As String = Now.ToString("yyyy/MM/dd")
        Dim lsTipoPersona As String
        Dim oCrypto As New WE7EncCLV.EncClv

        Dim laDatos As String()
        Dim lsCLV As String
        Dim goG As Globales = Globales.GetInstance
        Dim loXMLRespuesta As New XmlDocument
        Dim lsCLVEnc As String

        Dim loGSQL As New GSQL(gsConexion)

        Dim sClave As String = isTDoc & isNDoc
        If isNDoc.Length < 4 Then
            sClave = "9999"
        End If

        If isTDoc.Equals("3") Then
            lsTipoPersona = "JURIDICA"
        Else
            lsTipoPersona = "NATURAL"
        End If

        If Not ibExistePersona Then
            lsCLVEnc = oCrypto.EncripcionClave(Strings.Right(Strings.Trim(sClave), 4))
            isTDoc = textoSqlSeguro(isTDoc)
            isNDoc = textoSqlSeguro(isNDoc)
            isNombres = textoSqlSeguro(isNombres)
            isApellidos = textoSqlSeguro(isApellidos)
            isCelular = textoSqlSeguro(isCelular)
            isIdKey = textoSqlSeguro(isIdKey)
            isTipoFondo = textoSqlSeguro(isTipoFondo)
            isCiuDocumento = textoSqlSeguro(isCiuDocumento)
            codigo = textoSqlSeguro(codigo)
            isFechaNacimiento = textoSqlSeguro(isFechaNacimiento)
            sexo = textoSqlSeguro(sexo)
            nombre1 = textoSqlSeguro(nombre1)
            nombre2 = textoSqlSeguro(nombre2)
            apellido1 = textoSqlSeguro(apellido1)
            apellido2 = textoSqlSeguro(apellido2)
            isTDocConyuge = textoSqlSeguro(isTDocConyuge)
            isNDocConyuge = textoSqlSeguro(isNDocConyuge)

            If isDocumento = "M" Or isDocumento = "F" Then
                lsSQL = "INSERT INTO PERSONAS ( IdKatios, TDoc, NDoc, Nombres, NombreCorto,  Celular, TipoPersona , " & _
                            "FechaInscripcion, RecibirInformacion,idKey, email,PERCodigoLector, tipo, estado, clave,PERCLVENC, PERCLVFECHA) values ("
                lsSQL = lsSQL & "'" & gsIdKatios & "',"                                                     '     IdKatios    
                lsSQL = lsSQL & "'" & isTDoc & "',"                                                         '       TDoc    
                lsSQL = lsSQL & "'" & isNDoc & "',"                                                         '       NDoc    
                laDatos = New String() {lsSQL, "'", isNombres, " ", isApellidos, "',"}
                lsSQL = String.Concat(laDatos)                                              ' Nombre
                laDatos = New String() {lsSQL, "'", isNombres, " ", isApellidos, "',"}
                lsSQL = String.Concat(laDatos)                                              ' Nombre
                lsSQL = lsSQL & "'" & isCelular & "',"
                lsSQL = lsSQL & "'" & lsTipoPersona & "',"
                lsSQL = lsSQL & "'" & lsFechaActual & "',"

                lsSQL = lsSQL & "'" & 0 & "',"
                lsSQL = lsSQL & "'" & isIdKey & "',"
                lsSQL = lsSQL & "'" & isTipoFondo & "',"
                lsSQL = lsSQL & "'" & codigo & "',"
                lsSQL = lsSQL & "'" & "01" & "',"
                lsSQL = lsSQL & "'" & "1" & "',"
                lsSQL = lsSQL & "'" & "" & "',"
                lsSQL = lsSQL & "'" & lsCLVEnc & "',"
                lsSQL = lsSQL & "'" & DateTime.Now.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "' ) "
            Else
                lsSQL = "INSERT INTO PERSONAS ( IdKatios, TDoc, NDoc, Nombres, NombreCorto,  Celular, TipoPersona , " & _
                            "FechaInscripcion, RecibirInformacion,IdKey,  PERDocDane,PERCodigoLector, email,tipo, estado, clave,PERCLVENC, PERCLVFECHA) values ("
                lsSQL = lsSQL & "'" & gsIdKatios & "',"                                                     '     IdKatios    
                lsSQL = lsSQL & "'" & isTDoc & "',"                                                         '       TDoc    
                lsSQL = lsSQL & "'" & isNDoc & "',"                                                         '       NDoc    
                laDatos = New String() {lsSQL, "'", isNombres, " ", isApellidos, "',"}
                lsSQL = String.Concat(laDatos)                                              ' Nombre
                laDatos = New String() {lsSQL, "'", isNombres, " ", isApellidos, "',"}
                lsSQL = String.Concat(laDatos)                                              ' Nombre
                lsSQL = lsSQL & "'" & isCelular & "',"
                lsSQL = lsSQL & "'" & lsTipoPersona & "',"
                lsSQL = lsSQL & "'" & lsFechaActual & "',"
                lsSQL = lsSQL & "'" & 0 & "',"
                lsSQL = lsSQL & "'" & isIdKey & "',"
                lsSQL = lsSQL & "'" & isCiuDocumento & "',"
                lsSQL = lsSQL & "'" & codigo & "',"
                lsSQL = lsSQL & "'" & isTipoFondo & "',"    'email
                lsSQL = lsSQL & "'" & "01" & "',"
                lsSQL = lsSQL & "'" & "1" & "',"
                lsSQL = lsSQL & "'" & "" & "',"
                lsSQL = lsSQL & "'" & lsCLVEnc & "',"
                lsSQL = lsSQL & "'" & DateTime.Now.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "' ) "
            End If
            If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                If Not isTDoc = 3 Then
                    lsSQL = "INSERT INTO PNGeneral (idkatios, TDOC, NDOC, PERNOMBRES , PERAPELLIDOS, PERFechaNacimiento, PERsexo,PERNombre1" & _
                            ",PERNombre2,PERApellido1,PERApellido2"
                    If Not isTDocConyuge = String.Empty Then
                        lsSQL = lsSQL & ",PERNdocCYG,PERNTdocCYG"
                    End If
                    lsSQL = lsSQL & ") values ("
                    lsSQL = lsSQL & "'" & gsIdKatios & "',"                                                     '     IdKatios    
                    lsSQL = lsSQL & "'" & isTDoc & "',"                                                         '       TDoc    
                    lsSQL = lsSQL & "'" & isNDoc & "',"                                                         '       NDoc    

                    lsSQL = lsSQL & "'" & isNombres & "',"
                    lsSQL = lsSQL & "'" & isApellidos & "',"
                    lsSQL = lsSQL & "'" & isFechaNacimiento & "',"
                    lsSQL = lsSQL & "'" & sexo & "',"
                    lsSQL = lsSQL & "'" & nombre1 & "',"
                    lsSQL = lsSQL & "'" & nombre2 & "',"
                    lsSQL = lsSQL & "'" & apellido1 & "',"
                    lsSQL = lsSQL & "'" & apellido2 & "'"
                    If Not isTDocConyuge = String.Empty Then
                        lsSQL = lsSQL & ",'" & isNDocConyuge & "'"
                        lsSQL = lsSQL & ",'" & isTDocConyuge & "'"
                    End If
                    lsSQL = lsSQL & ")"
                Else
                    lsSQL = "INSERT INTO PJGeneral (idkatios, TDOC, NDOC) values ("
                    lsSQL = lsSQL & "'" & gsIdKatios & "',"                                                     '     IdKatios    
                    lsSQL = lsSQL & "'" & isTDoc & "',"                                                         '       TDoc    
                    lsSQL = lsSQL & "'" & isNDoc & "')"                                                         '       NDoc    
                End If
                If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                    lsSQL2 = "INSERT INTO POcupacion (idkatios, TDOC, NDOC) values ("
                    lsSQL2 = lsSQL2 & "'" & gsIdKatios & "',"                                                     '     IdKatios    
                    lsSQL2 = lsSQL2 & "'" & isTDoc & "',"                                                         '       TDoc    
                    lsSQL2 = lsSQL2 & "'" & isNDoc & "')"

                    lsSQLAdmin = "INSERT INTO PFinancieros (idkatios, TDOC, NDOC) values ("
                    lsSQLAdmin = lsSQLAdmin & "'" & gsIdKatios & "',"                                                     '     IdKatios    
                    lsSQLAdmin = lsSQLAdmin & "'" & isTDoc & "',"                                                         '       TDoc    
                    lsSQLAdmin = lsSQLAdmin & "'" & isNDoc & "')"

                    If loGSQL.SQL_EjecutaSentencia(lsSQLAdmin, liReg, lsRta) And loGSQL.SQL_EjecutaSentencia(lsSQL2, liReg, lsRta) Then

                        If Not isTDocConyuge = String.Empty Then
                            laDatos = New String() {"UPDATE PNGeneral SET PERNdocCYG='", isNDoc, "',PERNTdocCYG='", isTDoc, "' WHERE IdKatios='", gsIdKatios, _
                                                    "' AND TDoc='", isTDocConyuge, "' AND NDoc='", isNDocConyuge, "'"}
                            lsSQL = String.Concat(laDatos)
                            If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                            Else
                                Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
                            End If
                        Else
                            loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                        End If
                        Return loXMLRespuesta
                    Else
                        Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
                    End If
                Else
                    Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
                End If
            Else
                Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
            End If
        Else
            'Actualizar si tiene conyuge
            If Not isTDocConyuge = String.Empty Then
                isTDoc = textoSqlSeguro(isTDoc)
                isNDoc = textoSqlSeguro(isNDoc)
                isTDocConyuge = textoSqlSeguro(isTDocConyuge)
                isNDocConyuge = textoSqlSeguro(isNDocConyuge)
                laDatos = New String() {"UPDATE PNGeneral SET PERNdocCYG='", isNDocConyuge, "',PERNTdocCYG='", isTDocConyuge, "' WHERE IdKatios='", gsIdKatios, "' AND TDoc='", isTDoc, "' AND NDoc='", isNDoc, "'"}
                lsSQL = String.Concat(laDatos)
                If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                    laDatos = New String() {"UPDATE PNGeneral SET PERNdocCYG='", isNDoc, "',PERNTdocCYG='", isTDoc, "' WHERE IdKatios='", gsIdKatios, _
                                            "' AND TDoc='", isTDocConyuge, "' AND NDoc='", isNDocConyuge, "'"}


                    lsSQL = String.Concat(laDatos)
                    If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                        loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Else
                        Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
                    End If
                Else
                    Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
                End If
            Else
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            End If

            Return loXMLRespuesta

        End If

    End Function

    Public Function empresa_UdpUsuario(ByVal isIdUsuario As String, ByVal isNombre As String, _
                                       ByVal isDir1 As String, ByVal isTel1 As String, _
                                       ByVal isDir2 As String, ByVal isTel2 As String, _
                                       ByVal isCelular As String, ByVal isEmail As String, ByVal isFax As String) As XmlDocument


        Dim loXmlDatos As New XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim liReg As Long
        Dim goG As Globales
        Dim lsRta As String
        Dim lsSQL As String
        Dim loGSQL As New GSQL(gsConexion)
        goG = Globales.GetInstance
        lsSQL = "UPDATE USUARIOS set "
        lsSQL = lsSQL & "Nombre = '" & textoSqlSeguro(isNombre) & "',"
        lsSQL = lsSQL & "DirCasa = '" & textoSqlSeguro(isDir1) & "',"
        lsSQL = lsSQL & "DirOficina = '" & textoSqlSeguro(isDir2) & "',"
        lsSQL = lsSQL & "TelCasa = '" & textoSqlSeguro(isTel1) & "',"
        lsSQL = lsSQL & "TelOficina = '" & textoSqlSeguro(isTel2) & "',"
        lsSQL = lsSQL & "Celular = '" & textoSqlSeguro(isCelular) & "',"
        lsSQL = lsSQL & "PERNoDocumento = '" & textoSqlSeguro(isEmail) & "' "
        lsSQL = lsSQL & " where  idUsuario = '" & textoSqlSeguro(isIdUsuario) & "'"


        If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then

            lsSQL = "UPDATE USUXFONDO set Tipo='" & textoSqlSeguro(isFax) & "' where idkatios = '" & gsIdKatios & "' and  IdUsuario ='" & textoSqlSeguro(isIdUsuario) & "'"

            If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return loXmlRta
            Else
                Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
            End If
        Else
            Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
        End If

    End Function

    Public Function empresa_AddUsuario(ByVal isIdUsuario As String, ByVal isNombre As String, _
                                       ByVal isDir1 As String, ByVal isTel1 As String, _
                                       ByVal isDir2 As String, ByVal isTel2 As String, _
                                       ByVal isCelular As String, ByVal isEmail As String, ByVal isFax As String) As XmlDocument


        Dim loXmlDatos As New XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim liReg As Long
        Dim goG As Globales
        Dim lsRta As String
        Dim lsSQL As String
        Dim loGSQL As New GSQL(gsConexion)
        goG = Globales.GetInstance


        Dim sClave As String = isIdUsuario
        If isIdUsuario.Length < 4 Then
            sClave = "9999"
        End If

        lsSQL = "INSERT INTO USUARIOS ( IdUsuario, Nombre, clave, DirCasa, DirOficina, TelCasa, TelOficina, Celular, fax, PERNoDocumento, Estado) values ("
        lsSQL = lsSQL & "'" & textoSqlSeguro(isIdUsuario) & "',"    'IdUsuario
        lsSQL = lsSQL & "'" & textoSqlSeguro(isNombre) & "',"       'Nombre
        lsSQL = lsSQL & "'" & textoSqlSeguro(Strings.Right(Strings.Trim(sClave), 4)) & "',"    'Clave
        lsSQL = lsSQL & "'" & textoSqlSeguro(isDir1) & "',"   'Direccion 1
        lsSQL = lsSQL & "'" & textoSqlSeguro(isDir2) & "',"   'Direccion 2
        lsSQL = lsSQL & "'" & textoSqlSeguro(isTel1) & "',"   'Telefono 1
        lsSQL = lsSQL & "'" & textoSqlSeguro(isTel2) & "',"   'Telefono 2
        lsSQL = lsSQL & "'" & textoSqlSeguro(isCelular) & "',"   'Celular
        lsSQL = lsSQL & "'" & "00" & "',"   'Fax
        lsSQL = lsSQL & "'" & textoSqlSeguro(isEmail) & "', '1')"   'email


        If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then

            lsSQL = "INSERT INTO USUXFONDO (idkatios, IdUsuario, Tipo, R1, R2, R3) values ("
            lsSQL = lsSQL & "'" & gsIdKatios & "',"    'IdKatios
            lsSQL = lsSQL & "'" & textoSqlSeguro(isIdUsuario) & "',"    'IdUsuario
            lsSQL = lsSQL & "'" & textoSqlSeguro(isFax) & "',0,0,0)"    'Tipo

            If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return loXmlRta
            Else
                Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
            End If
        Else

            If liReg = 2627 Then
                lsSQL = "INSERT INTO USUXFONDO (idkatios, IdUsuario, Tipo) values ("
                lsSQL = lsSQL & "'" & gsIdKatios & "',"    'IdKatios
                lsSQL = lsSQL & "'" & textoSqlSeguro(isIdUsuario) & "',"    'IdUsuario
                lsSQL = lsSQL & "'" & textoSqlSeguro(isFax) & "')"    'Tipo

                If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
                    loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return loXmlRta
                End If
            End If
            Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)

        End If

    End Function


    Public Function empresa_AddUsuarioV2(ByVal isIdUsuario As String, ByVal isEmailUsuario As String, _
                                           ByVal isNombres As String, _
                                           ByVal isApellidos As String, _
                                           ByVal isCelular As String, _
                                           ByVal isFlagRecibir As String, _
                                           ByVal isClave As String, _
                                           ByVal isCCReferencia As String, _
                                           ByVal isCelularRef As String _
                                        ) As XmlDocument

        Dim loXmlRta As New XmlDocument
        Dim loFecha As DateTime
        Dim lsIdReferencia As String
        Dim lsMailReferencia As String
        Dim lsSQL As String
        loFecha = Now
        Dim loServidor As String = System.Configuration.ConfigurationManager.AppSettings("URLBase").ToString
        Dim lsBody As String

        lsMailReferencia = String.Empty

        lsIdReferencia = Strings.Left(isIdUsuario, 1) & Strings.Left(isNombres, 1) & Strings.Mid(isCelular, 5, 3) & Strings.Format(loFecha, "MMddsmh")

        loXmlRta = empresa_AddUsuarioNatural(isIdUsuario, isEmailUsuario, isNombres, isApellidos, isCelular, isFlagRecibir, isClave, lsIdReferencia, isCCReferencia, _
                                           isCelularRef, lsMailReferencia)

        If Trim(loXmlRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText) = 0 Then

            empresa_AdicionarReferencia(isIdUsuario, isNombres, lsMailReferencia, isCelularRef, isNombres, "")


            Dim lConf As New SM1968

            lConf.De = TraerCorreoAdministrador(gsIdKatios)
            lConf.Para = isEmailUsuario
            lConf.Asunto = " Activación de cuenta " & isIdUsuario
            lsBody = TraerTexto("EmailUsuNuevo.txt")
            lsBody = lsBody.Replace("@FECHA@", Strings.Trim(Now.ToShortDateString))
            lsBody = lsBody.Replace("@NOMBRE@", isNombres & " " & isApellidos)
            lsBody = lsBody.Replace("@LINK@", loServidor & "/WPE7/Certificacion.aspx?Id=USU" & "&Folder=" & Strings.Trim(gsIdKatios) & "&IdReferencia=" & lsIdReferencia)
            lConf.Texto = lsBody
            lConf.Send(False, "", "", False)
            loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Referencia Solicitada Exitosamente</DESCRIPCION></RESPUESTA>")
            Return loXmlRta
        Else
            loXmlRta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & loXmlRta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText & "</DESCRIPCION></RESPUESTA>")
            Return loXmlRta
        End If
    End Function

    Public Function empresa_AddUsuarioNatural(ByVal isIdUsuario As String, ByVal isEmailUsuario As String, _
                                           ByVal isNombres As String, _
                                           ByVal isApellidos As String, _
                                           ByVal isCelular As String, _
                                           ByVal isFlagRecibir As String, _
                                           ByVal isClave As String, _
                                           ByVal isIdKey As String, _
                                           ByVal isCCReferencia As String, _
                                           ByVal isCelularRef As String, _
                                           ByRef osMailReferencia As String _
                                           ) As XmlDocument
        Dim loXmlDatos As New XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim liReg As Long
        Dim goG As Globales
        Dim lsRta As String
        Dim lsSQL As String
        Dim loFecha As DateTime
        Dim loGSQL As New GSQL(gsConexion)
        Dim lsEstado As String
        loFecha = Now

        lsEstado = ""
        goG = Globales.GetInstance

        isIdUsuario = textoSqlSeguro(isIdUsuario)
        isEmailUsuario = textoSqlSeguro(isEmailUsuario)
        isNombres = textoSqlSeguro(isNombres)
        isApellidos = textoSqlSeguro(isApellidos)
        isCelular = textoSqlSeguro(isCelular)
        isFlagRecibir = textoSqlSeguro(isFlagRecibir)
        isClave = textoSqlSeguro(isClave)
        isIdKey = textoSqlSeguro(isIdKey)
        isCCReferencia = textoSqlSeguro(isCCReferencia)
        isCelularRef = textoSqlSeguro(isCelularRef)
        lsSQL = "SELECT Estado FROM Usuarios WHERE IdUsuario ='" & isCCReferencia & "' and Celular = '" & isCelularRef & "' "
        lsEstado = loGSQL.sql_SeleccionValor(lsSQL, liReg, lsRta)


        If liReg = 0 And lsEstado = "1" Then
            lsSQL = "SELECT COUNT(IdUsuario) AS EXISTE FROM Usuarios WHERE IdUsuario ='" & isIdUsuario & "'  "
            lsEstado = loGSQL.sql_SeleccionValor(lsSQL, liReg, lsRta)
            If CInt(lsEstado) = 0 Then

                lsSQL = "INSERT INTO USUARIOS ( IdUsuario, Nombre, clave, Celular, fax, " & _
                        " PERApellidos, PERNombres, FechaInscripcion, RecibirInformacion,IdKey,PEREmail,Estado ) values ("
                lsSQL = lsSQL & "'" & isIdUsuario & "',"    'IdUsuario
                lsSQL = lsSQL & "'" & isNombres & " " & isApellidos & "',"    'Nombre
                lsSQL = lsSQL & "'" & isClave & "',"   'Clave
                lsSQL = lsSQL & "'" & isCelular & "',"   'Celular
                lsSQL = lsSQL & "'" & "00" & "',"   'Fax
                lsSQL = lsSQL & "'" & isApellidos & "',"   'Apellidos
                lsSQL = lsSQL & "'" & isNombres & "',"   'Nombres
                lsSQL = lsSQL & "'" & loFecha.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "',"   'Fecha de inscripcion
                lsSQL = lsSQL & "'" & isFlagRecibir & "',"   'Recibir informacion
                lsSQL = lsSQL & "'" & isIdKey & "',"    'IdKey
                lsSQL = lsSQL & "'" & isEmailUsuario & "',"    'email
                lsSQL = lsSQL & "'" & "0" & "') "    'Estado


                If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then

                    lsSQL = "SELECT PEREmail FROM Usuarios WHERE IdUsuario ='" & isCCReferencia & "' and Celular = '" & isCelularRef & "' "
                    osMailReferencia = loGSQL.sql_SeleccionValor(lsSQL, liReg, lsRta)
                    loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    Return loXmlRta
                Else
                    Return goG.ArmarRtaError("10003", liReg.ToString() & lsRta)
                End If
            Else
                loXmlRta.LoadXml("<RESPUESTA><ERROR>4</ERROR><DESCRIPCION>El usuario ya se encuentra registrado en el sistema. Por favor recupere la clave</DESCRIPCION></RESPUESTA>")
                Return loXmlRta
            End If

        Else
            Return goG.ArmarRtaError("10021", liReg.ToString() & lsRta)
        End If


    End Function

    Public Function empresa_AddTablaTemp(ByVal query As String) As XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim liReg As Long
        Dim lsSQL As String
        Dim lsRta As String
        Dim lsConeccion As String

        lsSQL = query
        lsConeccion = getEmpresaBDat()
        Dim loGSQL As New GSQL(lsConeccion)
        If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
            loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION> #TEMP </DESCRIPCION></RESPUESTA>")
        Else
            loXmlRta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsRta) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return loXmlRta


    End Function

    Public Function empresa_AddRegistroTemp(ByVal query As String) As XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim liReg As Long
        Dim lsSQL As String
        Dim lsRta As String
        Dim lsConeccion As String

        lsSQL = query
        lsConeccion = getEmpresaBDat()
        Dim loGSQL As New GSQL(lsConeccion)
        If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
            loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION> #TEMP </DESCRIPCION></RESPUESTA>")
        Else
            loXmlRta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsRta) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return loXmlRta
    End Function

    Public Function empresa_DropTablaTemp() As XmlDocument
        Dim loXmlRta As New XmlDocument
        Dim liReg As Long
        Dim lsSQL As String
        Dim lsRta As String
        Dim lsConeccion As String

        lsSQL = "DROP TABLE TEMP"
        lsConeccion = getEmpresaBDat()
        Dim loGSQL As New GSQL(lsConeccion)
        If loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta) Then
            loXmlRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION> #TEMP </DESCRIPCION></RESPUESTA>")
        Else
            loXmlRta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsRta) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return loXmlRta

    End Function


    Public Function empresa_AddRegistrosTabla(ByVal isIdPlantilla) As Boolean
        Dim loXML As New XmlDocument
        Dim liReg As Long
        Dim lsSQL As String
        Dim lsRta As String
        Dim lbRta As Boolean
        Dim loGSQL As New GSQL(gsConexion)
        Dim goG As Globales = Globales.GetInstance

        lsSQL = "SP_CARGUEINFO '" & isIdPlantilla & "'"
        lbRta = loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta)
        Return lbRta

    End Function

    Public Function empresa_RecuperarClavePersona(ByVal isIdKatios As String, _
                                                   ByVal isTDoc As String, _
                                                   ByVal isNDoc As String, _
                                                   ByVal isOrigen As String, _
                                   ByVal isClaveGen As String, _
                                   ByVal isObligaCambio As String) As XmlDocument

        Dim lsRta As String
        Dim liReg As Long
        Dim oNodo As XmlNode
        Dim lsIdKey As String
        Dim lsEmail As String
        Dim lsCuerpo As String
        Dim lsSQL As String
        Dim loXML As New XmlDocument
        Dim loXMLRespuesta As New XmlDocument
        Dim lsCLV As String
        Dim lsCLVEnc As String
        Dim loGSQL As New GSQL(getEmpresaBDat)
        Dim loCrypto As New EncClv
        Dim loXMLRespCaja As New XmlDocument
        Dim goG As Globales
        Dim lsServidor As String = System.Configuration.ConfigurationManager.AppSettings("URLBase").ToString
        Dim loMail As SM1968
        Dim loXMLRpta As XmlDocument
        Dim loXMLOtrosDatos As XmlDocument
        Dim loEx As System.Exception

        Dim loFecha As DateTime = Now
        loXML = loGSQL.sql_SeleccionRegistros("SELECT * FROM PERSONAS WITH(NOLOCK) WHERE idkatios='" & gsIdKatios & "' AND TDOC='" & textoSqlSeguro(isTDoc) & "' AND NDOC ='" & textoSqlSeguro(isNDoc) & "' for xml auto", liReg, lsRta)

        If liReg = 0 Then

            If Len(isNDoc) > 6 Then
                lsIdKey = Strings.Mid(isTDoc, 3, 3) & Strings.Mid(isNDoc, 3, 3) & Strings.Left(isNDoc, 2) & Strings.Format(loFecha, "MMddsmh")
                lsIdKey = lsIdKey.Replace(".", "0")
            Else
                lsIdKey = Strings.Left(isTDoc, 2) & Strings.Left(isNDoc, 2) & Strings.Format(loFecha, "MMddsmh")
            End If


            If Not loXML.ChildNodes(0).ChildNodes(0).Attributes("Email") Is Nothing Then
                lsEmail = loXML.ChildNodes(0).ChildNodes(0).Attributes("Email").InnerText

            End If

            If Not lsEmail = "" Then


                lsCLVEnc = loCrypto.EncripcionClave(isClaveGen)

                lsSQL = "UPDATE  PERSONAS set IdKey=" & " '" & textoSqlSeguro(lsIdKey) & "', PERCLVENC='" & textoSqlSeguro(lsCLVEnc) & "', CambioClave='" & textoSqlSeguro(isObligaCambio) & "' "
                lsSQL = lsSQL & " where TDOC = '" & textoSqlSeguro(isTDoc) & "' and NDOC='" & textoSqlSeguro(isNDoc) & "' and idkatios='" & gsIdKatios & "'"
                loGSQL.SQL_EjecutaSentencia(lsSQL, liReg, lsRta)



                If liReg = 0 Then
                    loMail = New SM1968
                    loMail.De = TraerCorreoAdministrador(gsIdKatios)
                    loMail.Para = lsEmail
                    loMail.Asunto = " RECUPERACION DE CLAVE "
                    lsCuerpo = TraerTexto("EmailRClave.txt")
                    lsCuerpo = lsCuerpo.Replace("@FECHA@", Strings.Trim(Now.ToLongDateString()))
                    lsCuerpo = lsCuerpo.Replace("@NOMBRE@", isNDoc)
                    lsCuerpo = lsCuerpo.Replace("@CLAVEGEN@", isClaveGen)
                    lsCuerpo = lsCuerpo.Replace("@LINK@", lsServidor & "/WE7/ResetClv2.aspx?Folder=" & isIdKatios & "&IdKey=" & lsIdKey & "&Origen=" & isOrigen)
                    loMail.Texto = lsCuerpo
                    loMail.Send(False, "", "", False)
                    Try
                        loXMLRpta = New XmlDocument
                        loXMLOtrosDatos = New XmlDocument

                        loXMLOtrosDatos.LoadXml("<CATEGORIAS></CATEGORIAS>")
                        loXMLRespCaja.LoadXml("<RESPUESTA></RESPUESTA>")
                        loXMLRpta.LoadXml(caja_Administrativo(Now, TDocUsuarioActual, gsUsuarioActual, "Solicitud Cambio clave de " & isNDoc, loXMLOtrosDatos, 0, "6901", 2, "", 0, "0035", isNDoc, loXMLRespCaja, Nothing, "", "", "", "", "", -1).OuterXml)


                    Catch loEx
                    End Try
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>" & lsEmail & "</DESCRIPCION></RESPUESTA>")

                Else
                    loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsRta) & "</DESCRIPCION></RESPUESTA>")
                End If
            Else
                loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Correo NO existe, por favor comuniquese con el administrador</DESCRIPCION></RESPUESTA>")
            End If
        Else
            loXMLRespuesta.LoadXml("<RESPUESTA><ERROR>3</ERROR><DESCRIPCION>Usuario no Existe</DESCRIPCION></RESPUESTA>")

        End If
        Return loXMLRespuesta
    End Function
#End Region

End Class
