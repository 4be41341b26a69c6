Imports PrisaDex
Partial Public Class FRNKatios

    Public Function InsertNotificacion(ByVal lxDatos As String) As System.Xml.XmlDocument
        Dim liNumError As Long

        Dim xmlReturn As New System.Xml.XmlDocument
        Dim xmlDatos As New System.Xml.XmlDocument

        Dim lParam As System.Data.SqlClient.SqlParameter
        Dim lComando As System.Data.SqlClient.SqlCommand
        Dim oGSQL As GSQL
        Dim lsError As String

        Dim lnIndice As Integer
        Dim xmlNode As System.Xml.XmlNode
        Dim sErrorGeneral As String = ""

        Dim dtFechaProgramada As DateTime

        lsError = ""
        oGSQL = New GSQL(gsConexion)
        lnIndice = 1

        xmlDatos.LoadXml(lxDatos)


        For Each xmlNode In xmlDatos.DocumentElement.SelectNodes("NOTIFICACION")

            lComando = oGSQL.crearTransaccion(liNumError, lsError)
            If lComando Is Nothing Then
                oGSQL.closeConnection()
                sErrorGeneral += "Error al crear transaccion: " & liNumError & "-" & lsError
                Exit For
            End If

            lParam = New System.Data.SqlClient.SqlParameter

            lComando.CommandType = CommandType.StoredProcedure
            lComando.CommandText = "SP_ADDNotificacion"

            lComando.Parameters.Clear()

            'Validaciones 
            If ValidacionesXMLNotificaciones(xmlNode, lnIndice, sErrorGeneral, lsError) Then

                'se agrega
                lParam = lComando.Parameters.Add("@IDKATIOS", SqlDbType.NChar)
                lParam.Value = xmlNode.Attributes("IDKATIOS").Value

                lParam = lComando.Parameters.Add("@CANAL", SqlDbType.VarChar)
                lParam.Value = xmlNode.Attributes("CANAL").Value

                lParam = lComando.Parameters.Add("@IDSRV", SqlDbType.VarChar)
                lParam.Value = xmlNode.Attributes("IDSRV").Value

                lParam = lComando.Parameters.Add("@ENV", SqlDbType.Text)
                lParam.Value = xmlNode.SelectSingleNode("DESTINATARIO").OuterXml

                lParam = lComando.Parameters.Add("@MSG", SqlDbType.Text)
                lParam.Value = xmlNode.SelectSingleNode("MENSAJE").OuterXml

                lParam = lComando.Parameters.Add("@ADJ", SqlDbType.Text)
                lParam.Value = xmlNode.SelectSingleNode("ADJUNTOS").OuterXml

                lParam = lComando.Parameters.Add("@FECNOT", SqlDbType.DateTime)
                lParam.Value = Date.Now

                If Not (xmlNode.Attributes("FECHAPROGRAMADA") Is Nothing) Then
                    lParam = lComando.Parameters.Add("@FECPRG", SqlDbType.DateTime)
                    If Date.TryParse(xmlNode.Attributes("FECHAPROGRAMADA").Value, dtFechaProgramada) Then
                        lParam.Value = dtFechaProgramada
                    Else
                        lParam.Value = System.Data.SqlTypes.SqlDateTime.MinValue.Value
                    End If
                End If

                lParam = lComando.Parameters.Add("@ESTADO", SqlDbType.VarChar)
                lParam.Value = "ESPERA"

                lParam = lComando.Parameters.Add("@DESCERRO", SqlDbType.VarChar)
                lParam.Value = ""

                lParam = lComando.Parameters.Add("@IDPROCESO", SqlDbType.Decimal)
                lParam.Value = Decimal.Parse(xmlNode.Attributes("IDPROCESO").Value)
            Else
                lParam = lComando.Parameters.Add("@IDKATIOS", SqlDbType.NChar)
                lParam.Value = ""

                lParam = lComando.Parameters.Add("@CANAL", SqlDbType.VarChar)
                lParam.Value = ""

                lParam = lComando.Parameters.Add("@IDSRV", SqlDbType.VarChar)
                lParam.Value = ""

                lParam = lComando.Parameters.Add("@ENV", SqlDbType.Text)
                lParam.Value = xmlNode.OuterXml

                lParam = lComando.Parameters.Add("@MSG", SqlDbType.Text)
                lParam.Value = ""

                lParam = lComando.Parameters.Add("@ADJ", SqlDbType.Text)
                lParam.Value = ""

                lParam = lComando.Parameters.Add("@FECNOT", SqlDbType.DateTime)
                lParam.Value = Date.Now

                lParam = lComando.Parameters.Add("@ESTADO", SqlDbType.VarChar)
                lParam.Value = "ERROR"

                lParam = lComando.Parameters.Add("@DESCERRO", SqlDbType.VarChar)
                lParam.Value = lsError

                Dim ldIdProceso As Decimal
                lParam = lComando.Parameters.Add("@IDPROCESO", SqlDbType.Decimal)
                If xmlNode.Attributes("IDPROCESO") IsNot Nothing AndAlso Decimal.TryParse(xmlNode.Attributes("IDPROCESO").Value, ldIdProceso) Then
                    lParam.Value = ldIdProceso
                Else
                    lParam.Value = 0
                End If

            End If
            lnIndice += 1

            'hago el insert la solicitud
            If oGSQL.sql_EjecutarProcedimientoXTransaccion(lComando, liNumError, lsError) Then
                lComando.Transaction.Commit()
                oGSQL.closeConnection()
            Else
                'si genera error se hace rollback para que no se lleve a cabo la transacccion
                lComando.Transaction.Rollback()
                oGSQL.closeConnection()
                sErrorGeneral += "Error al insertar registro: " & liNumError & "-" & lsError
            End If
        Next

        If sErrorGeneral <> "" Then
            xmlReturn.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sErrorGeneral) & "</DESCRIPCION></RESPUESTA>")
        Else
            xmlReturn.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        End If

        Return xmlReturn
    End Function

    Private Function ValidacionesXMLNotificaciones(ByVal lxNode As System.Xml.XmlNode, ByVal iContador As Integer, ByRef sErrorGeneral As String, ByRef sError As String) As Boolean
        If lxNode.Attributes("IDKATIOS") Is Nothing Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": IDKatios no existe. | "
            sError = "Notificacion " & iContador.ToString() & ": IDKatios no existe."
            Return False
        ElseIf lxNode.Attributes("IDKATIOS").Value = "" Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": IDKatios no existe. | "
            sError = "Notificacion " & iContador.ToString() & ": IDKatios no existe."
            Return False
        End If

        Dim ldIdProceso As Decimal
        If lxNode.Attributes("IDPROCESO") Is Nothing Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el IDPROCESO. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae el IDPROCESO."
            Return False
        ElseIf lxNode.Attributes("IDPROCESO").Value = "" Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el IDPROCESO. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae el IDPROCESO."
            Return False
        ElseIf Not Decimal.TryParse(lxNode.Attributes("IDPROCESO").Value, ldIdProceso) Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": IDPROCESO no es numerico. | "
            sError = "Notificacion " & iContador.ToString() & ": IDPROCESO no es numerico."
            Return False
        End If

        If lxNode.Attributes("CANAL") Is Nothing Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el CANAL. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae el CANAL."
            Return False
        ElseIf lxNode.Attributes("CANAL").Value = "" Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el CANAL. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae el CANAL."
            Return False
        End If

        If lxNode.Attributes("IDSRV") Is Nothing Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el IDSRV. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae el IDSRV."
            Return False
        ElseIf lxNode.Attributes("IDSRV").Value = "" Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el IDSRV. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae el IDSRV."
            Return False
        End If


        'Primera validacion de Canal
        If lxNode.SelectSingleNode("DESTINATARIO") Is Nothing Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae DESTINATARIO. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae DESTINATARIO."
            Return False
        Else
            If lxNode.Attributes("CANAL").Value = "MAIL" Then
                If lxNode.SelectSingleNode("DESTINATARIO/CORREO") Is Nothing Then
                    sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae CORREO. | "
                    sError = "Notificacion " & iContador.ToString() & ": No trae CORREO."
                    Return False
                ElseIf lxNode.SelectSingleNode("DESTINATARIO/CORREO").InnerText = "" Then
                    sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el CORREO. | "
                    sError = "Notificacion " & iContador.ToString() & ": No trae el CORREO."
                    Return False
                End If
            ElseIf lxNode.Attributes("CANAL").Value = "SMS" Then
                If lxNode.SelectSingleNode("DESTINATARIO/CELULAR") Is Nothing Then
                    sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae CELULAR. | "
                    sError = "Notificacion " & iContador.ToString() & ": No trae CELULAR."
                    Return False
                ElseIf lxNode.SelectSingleNode("DESTINATARIO/CELULAR").InnerText = "" Then
                    sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae el CELULAR. | "
                    sError = "Notificacion " & iContador.ToString() & ": No trae el CELULAR."
                    Return False
                End If
            End If
        End If

        If lxNode.SelectSingleNode("MENSAJE") Is Nothing Then
            sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae MENSAJE. | "
            sError = "Notificacion " & iContador.ToString() & ": No trae MENSAJE."
            Return False
        Else

            If lxNode.SelectSingleNode("MENSAJE/ASUNTO") Is Nothing Then
                sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae ASUNTO. | "
                sError = "Notificacion " & iContador.ToString() & ": No trae ASUNTO."
                Return False
            ElseIf lxNode.SelectSingleNode("MENSAJE/CMENSAJE") Is Nothing Then
                If lxNode.SelectSingleNode("MENSAJE/OUTPUT") Is Nothing Then
                    sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae CMENSAJE o OUTPUT. | "
                    sError = "Notificacion " & iContador.ToString() & ": No trae CMENSAJE o OUTPUT."
                    Return False
                End If
            End If
            If lxNode.SelectSingleNode("ADJUNTOS") Is Nothing Then
                sErrorGeneral &= "Notificacion " & iContador.ToString() & ": No trae ADJUNTOS. | "
                sError = "Notificacion " & iContador.ToString() & ": No trae ADJUNTOS."
                Return False
            End If
        End If

        Return True
    End Function

    Public Function empresa_CambioClv(ByVal isTDocUsuario As String, ByVal isNDocUsuario As String, ByVal isClaveActual As String, ByVal isClaveNueva As String) As System.Xml.XmlDocument
        Dim xmlDocRet As New System.Xml.XmlDocument
        Dim xmlDTemp As New System.Xml.XmlDocument
        Dim lsError, lsSQL As String
        Dim llError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim fecha_ As DateTime = Now

        lsSQL = "SELECT * FROM PERSONAS WITH(NOLOCK) WHERE TDOC='" & Replace(isTDocUsuario, "'", "''") & "' and NDOC='" & Replace(isNDocUsuario, "'", "''") & "' and PERCLVENC ='" & Replace(isClaveActual, "'", "''") & "' and IDKatios='" & Replace(gsIdKatios, "'", "''") & "' for xml auto"
        xmlDTemp = loGSQL.sql_SeleccionRegistros(lsSQL, llError, lsError)

        If llError = 0 AndAlso xmlDTemp IsNot Nothing AndAlso xmlDTemp.SelectSingleNode("//PERSONAS") IsNot Nothing Then

            lsSQL = "UPDATE  PERSONAS set IdKey='', PERCLVENC="
            lsSQL &= " '" & Replace(isClaveNueva, "'", "''") & "' "
            lsSQL &= " where TDOC='" & Replace(isTDocUsuario, "'", "''") & "' and NDOC='" & Replace(isNDocUsuario, "'", "''") & "' and IDKatios='" & Replace(gsIdKatios, "'", "''") & "'"

            loGSQL.SQL_EjecutaSentencia(lsSQL, llError, lsError)

            If llError = 0 Then
                xmlDocRet.LoadXml("<RESPUESTA><ERROR>" & "0" & "</ERROR><DESCRIPCION>Cambio de Clave Exitosa</DESCRIPCION></RESPUESTA>")
            Else
                xmlDocRet.LoadXml("<RESPUESTA><ERROR>" & "2" & "</ERROR><DESCRIPCION>" & lsError & "</DESCRIPCION></RESPUESTA>")
            End If
        Else
            xmlDocRet.LoadXml("<RESPUESTA><ERROR>" & "3" & "</ERROR><DESCRIPCION>Usuario o Clave Invalida</DESCRIPCION></RESPUESTA>")
        End If
        Return xmlDocRet
    End Function
    Public Function get_SolicitudesVencidas(ByVal sFecha As String) As System.Xml.XmlDocument
        Dim liRetorno As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)

        Dim xmlDoc As New System.Xml.XmlDocument
        Dim lComando As System.Data.SqlClient.SqlCommand
        Dim lParametro As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter
        Dim lsMensajeError As String

        lComando = loGSQL.crearComando(liRetorno, lsMensajeError)
        If lComando Is Nothing Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComando.CommandType = CommandType.StoredProcedure
        lComando.CommandText = "SP_GETSOLICITUDESVENCIDAS"

        'IdKatios
        lParametro = lComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        lParametro.Value = gsIdKatios

        lParametro = lComando.Parameters.Add("@FECHA", SqlDbType.VarChar)
        lParametro.Value = sFecha


        xmlDoc = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComando, liRetorno, lsMensajeError, False)
        If liRetorno > 0 Then
            xmlDoc.LoadXml("<RESPUESTA><ERROR>" & liRetorno.ToString & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsMensajeError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return xmlDoc
    End Function
    Public Function get_ConfiguracionSolVencidas() As String
        Dim liRetorno As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)

        Dim lsSQL As String
        Dim lsMensajeError, lsValor As String

        Try
            lsSQL = "SELECT ConfSolicitudes FROM Katios WITH(NOLOCK) WHERE IdKatios = '" & Replace(gsIdKatios, "'", "''") & "'"
            lsValor = loGSQL.sql_SeleccionValor(lsSQL, liRetorno, lsMensajeError)
        Catch ex As Exception
            liRetorno = 1
            lsMensajeError = ex.Message
        Finally
            loGSQL.closeConnection()
        End Try

        Return lsValor
    End Function

    Public Function get_DocumentosPerfilados(ByVal sSiglaProducto As String, ByVal sNombrePerfil As String, ByVal bEsEmpresa As Boolean) As System.Xml.XmlDocument
        Dim liRetorno As Long
        Dim loGSQL As GSQL
        Dim lComando As System.Data.SqlClient.SqlCommand
        Dim lParametro As System.Data.SqlClient.SqlParameter
        Dim lsMensajeError As String

        Try
            loGSQL = New GSQL(gsConexion)
            lParametro = New System.Data.SqlClient.SqlParameter
            lComando = loGSQL.crearComando(liRetorno, lsMensajeError)
            If lComando Is Nothing Then
                loGSQL.closeConnection()
                Return Nothing
            End If

            If Not bEsEmpresa Then

                lComando.Parameters.Clear()

                lComando.CommandType = CommandType.StoredProcedure
                lComando.CommandText = "SP_GETDOCUMENTOSXPERFIL"

                lParametro = lComando.Parameters.Add("@SIGLA", SqlDbType.VarChar)
                lParametro.Value = sSiglaProducto

                lParametro = lComando.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar)
                lParametro.Value = sNombrePerfil

                lParametro = lComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                lParametro.Value = Me.Idkatios


                Dim xmlRetornoD As New System.Xml.XmlDocument
                xmlRetornoD = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComando, liRetorno, lsMensajeError, False)

                If liRetorno = 0 Then
                    Return xmlRetornoD
                Else
                    xmlRetornoD.LoadXml("<RESPUESTA><ERROR>" & liRetorno & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsMensajeError) & "</DESCRIPCION></RESPUESTA>")
                    Return xmlRetornoD
                End If
            Else
                lComando.Parameters.Clear()

                lComando.CommandType = CommandType.StoredProcedure
                lComando.CommandText = "SP_GETDOCUMENTOSXPERFILMEPRESA"

                lParametro = lComando.Parameters.Add("@NOMPERFIL", SqlDbType.VarChar)
                lParametro.Value = sNombrePerfil

                lParametro = lComando.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                lParametro.Value = Me.Idkatios

                Dim xmlRetornoD As New System.Xml.XmlDocument
                xmlRetornoD = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComando, liRetorno, lsMensajeError, False)

                If liRetorno = 0 Then
                    Return xmlRetornoD
                Else
                    xmlRetornoD.LoadXml("<RESPUESTA><ERROR>" & liRetorno & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lsMensajeError) & "</DESCRIPCION></RESPUESTA>")
                    Return xmlRetornoD
                End If
            End If


        Catch ex As Exception
            Dim xmlError As New System.Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End Try
    End Function

    Public Function getInfoNotificaciones(ByVal sIDKatios As String, ByVal dtFechaHoraInicio As Date, ByVal dtFechaHoraFin As Date) As System.Xml.XmlDocument
        Dim liRetorno As Long
        Dim loGSQL As GSQL
        Dim lComando As System.Data.SqlClient.SqlCommand
        Dim lParametro As System.Data.SqlClient.SqlParameter
        Dim lsMensajeError As String

        Try
            loGSQL = New GSQL(gsConexion)
            lParametro = New System.Data.SqlClient.SqlParameter
            lComando = loGSQL.crearComando(liRetorno, lsMensajeError)
            If lComando Is Nothing Then
                loGSQL.closeConnection()
                Return Nothing
            End If

            lComando.Parameters.Clear()

            lComando.CommandType = CommandType.StoredProcedure
            lComando.CommandText = "SP_GETNOTIFICACIONES"

            lParametro = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            lParametro.Value = sIDKatios

            lParametro = lComando.Parameters.Add("@FechaHoraInicio", SqlDbType.DateTime)
            lParametro.Value = dtFechaHoraInicio

            lParametro = lComando.Parameters.Add("@FechaHoraFin", SqlDbType.DateTime)
            lParametro.Value = dtFechaHoraFin

            Dim xmlRetornoD As New System.Xml.XmlDocument
            xmlRetornoD = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComando, liRetorno, lsMensajeError, False)

            If liRetorno = 0 Then
                Return xmlRetornoD
            Else
                xmlRetornoD.LoadXml("<RESPUESTA> <ERROR>" & liRetorno & "</ERROR> <DESCRIPCION>" & System.Security.SecurityElement.Escape(lsMensajeError) & "</DESCRIPCION> </RESPUESTA>")
                Return xmlRetornoD
            End If

        Catch ex As Exception
            Dim xmlError As New System.Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End Try
    End Function

    Public Function getCuentasVsMovLinea(ByVal isGrupos As String, ByVal dtFechaHoraInicio As String, ByVal dtFechaHoraFin As String) As System.Xml.XmlDocument
        Dim liRetorno As Long
        Dim loGSQL As GSQL
        Dim lComando As System.Data.SqlClient.SqlCommand
        Dim lParametro As System.Data.SqlClient.SqlParameter
        Dim lsMensajeError As String

        Try
            loGSQL = New GSQL(gsConexion)
            lParametro = New System.Data.SqlClient.SqlParameter
            lComando = loGSQL.crearComando(liRetorno, lsMensajeError)
            If lComando Is Nothing Then
                loGSQL.closeConnection()
                Return Nothing
            End If

            lComando.Parameters.Clear()

            lComando.CommandType = CommandType.StoredProcedure
            lComando.CommandText = "SP_GetCuentasVsMovLinea"

            lParametro = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            lParametro.Value = Me.gsIdKatios

            lParametro = lComando.Parameters.Add("@IdGrupo", SqlDbType.VarChar)
            lParametro.Value = isGrupos

            lParametro = lComando.Parameters.Add("@FechaI", SqlDbType.VarChar)
            lParametro.Value = dtFechaHoraInicio

            lParametro = lComando.Parameters.Add("@FechaF", SqlDbType.VarChar)
            lParametro.Value = dtFechaHoraFin

            Dim xmlRetornoD As New System.Xml.XmlDocument
            xmlRetornoD = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComando, liRetorno, lsMensajeError, True)

            If liRetorno = 0 Then
                Return xmlRetornoD
            Else
                xmlRetornoD.LoadXml("<RESPUESTA> <ERROR>" & liRetorno & "</ERROR> <DESCRIPCION>" & System.Security.SecurityElement.Escape(lsMensajeError) & "</DESCRIPCION> </RESPUESTA>")
                Return xmlRetornoD
            End If

        Catch ex As Exception
            Dim xmlError As New System.Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End Try
    End Function
    Public Function getCuentasVsPuente(ByVal isGrupos As String, ByVal dtFechaHoraInicio As String, ByVal dtFechaHoraFin As String) As System.Xml.XmlDocument
        Dim liRetorno As Long
        Dim loGSQL As GSQL
        Dim lComando As System.Data.SqlClient.SqlCommand
        Dim lParametro As System.Data.SqlClient.SqlParameter
        Dim lsMensajeError As String

        Try
            loGSQL = New GSQL(gsConexion)
            lParametro = New System.Data.SqlClient.SqlParameter
            lComando = loGSQL.crearComando(liRetorno, lsMensajeError)
            If lComando Is Nothing Then
                loGSQL.closeConnection()
                Return Nothing
            End If

            lComando.Parameters.Clear()

            lComando.CommandType = CommandType.StoredProcedure
            lComando.CommandText = "SP_GetCuentasVsPuente"

            lParametro = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            lParametro.Value = Me.gsIdKatios

            lParametro = lComando.Parameters.Add("@IdGrupo", SqlDbType.VarChar)
            lParametro.Value = isGrupos

            lParametro = lComando.Parameters.Add("@FechaI", SqlDbType.VarChar)
            lParametro.Value = dtFechaHoraInicio

            lParametro = lComando.Parameters.Add("@FechaF", SqlDbType.VarChar)
            lParametro.Value = dtFechaHoraFin

            Dim xmlRetornoD As New System.Xml.XmlDocument
            xmlRetornoD = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComando, liRetorno, lsMensajeError, True)

            If liRetorno = 0 Then
                Return xmlRetornoD
            Else
                xmlRetornoD.LoadXml("<RESPUESTA> <ERROR>" & liRetorno & "</ERROR> <DESCRIPCION>" & System.Security.SecurityElement.Escape(lsMensajeError) & "</DESCRIPCION> </RESPUESTA>")
                Return xmlRetornoD
            End If

        Catch ex As Exception
            Dim xmlError As New System.Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End Try
    End Function
    Public Function getInfoTimeline(ByVal sIdKatios As String, ByVal sIdSolicitud As String) As System.Xml.XmlDocument
        Dim liRetorno As Long
        Dim loGSQL As GSQL
        Dim lComando As System.Data.SqlClient.SqlCommand
        Dim lParametro As System.Data.SqlClient.SqlParameter
        Dim lsMensajeError As String

        Try
            loGSQL = New GSQL(gsConexion)
            lParametro = New System.Data.SqlClient.SqlParameter
            lComando = loGSQL.crearComando(liRetorno, lsMensajeError)
            If lComando Is Nothing Then
                loGSQL.closeConnection()
                Return Nothing
            End If

            lComando.Parameters.Clear()

            lComando.CommandType = CommandType.StoredProcedure
            lComando.CommandText = "GETINFOTIMELINE"

            lParametro = lComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            lParametro.Value = sIdKatios

            lParametro = lComando.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            lParametro.Value = sIdSolicitud

            Dim xmlRetornoD As New System.Xml.XmlDocument
            xmlRetornoD = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComando, liRetorno, lsMensajeError, False)

            If liRetorno = 0 Then
                Return xmlRetornoD
            Else
                xmlRetornoD.LoadXml("<RESPUESTA> <ERROR>" & liRetorno & "</ERROR> <DESCRIPCION>" & System.Security.SecurityElement.Escape(lsMensajeError) & "</DESCRIPCION> </RESPUESTA>")
                Return xmlRetornoD
            End If

        Catch ex As Exception
            Dim xmlError As New System.Xml.XmlDocument
            xmlError.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return xmlError
        End Try
    End Function
End Class
