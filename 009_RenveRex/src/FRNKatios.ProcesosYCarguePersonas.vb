Imports System.Math
Imports System.Management
Imports PrisaDex.Fachada

Imports ElraZo.Trace
Imports System.Data.SqlClient
Imports System
Imports System.Globalization
Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.Xml.Schema
Imports wnvhtmltopdf
Imports wnvpdfmerge
Imports mxparser
Imports System.Drawing

Imports WE7EncCLV
Imports IDAutomation.LinearBarCode
Imports System.Drawing.Drawing2D


Partial Public Class FRNKatios


#Region "Lectura Otras Entidades"

    Public Function empresa_GETTEstadoProceso(ByVal isProcesos As String) As XmlDocument
        Dim lsDatos As String
        Dim Cmnd As SqlClient.SqlCommand
        Dim lnError As Long
        Dim loExcept As Exception
        Dim lsMsgError As String
        Dim ldrResultado As SqlClient.SqlDataReader
        Dim loParam As SqlClient.SqlParameter
        Dim xmldatosP As New System.Xml.XmlDocument
        Dim xmltmp As New System.Xml.XmlDocument
        Dim oNode As XmlNode
        Dim sError As String
        Dim loGSQL As New GSQL(gsConexion)
        Dim lsSql As String


        lsSql = "SELECT " _
                          & " IDProceso,Actividad as SubEstado,TiempoOK,TiempoAdvertencia,Orden,Visible,ISNULL(Causales,'') AS Causales, isnull(MODIFICA,1) as MODIFICA FROM TActividadesProcesos WHERE IDKatios = '" & gsIdKatios & "' " _
                          & "AND IDProceso in(select value from SPLIT(',', '" & Replace(isProcesos, "'", "''") & "') )"

        lsSql = lsSql & " ORDER BY Orden FOR XML AUTO, TYPE"
        'EJECUTO EL SELECT****************************************
        Dim loDS As Data.DataSet
        xmldatosP = loGSQL.sql_SeleccionRegistrosXML(lsSql, lnError, sError)
        If (lnError = 0) Then
            Return xmldatosP
        Else
            xmldatosP.LoadXml("<RESPUESTA></RESPUESTA>")
            Return xmldatosP
        End If
    End Function


    Public Function empresa_getGeneralProcesos(ByVal isProcesos As String, ByVal tiempo As String)

        Dim loGSQL As New GSQL(gsConexion)
        Dim loParam As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim xmldatosp As New System.Xml.XmlDocument
        Dim Cmnd As SqlClient.SqlCommand
        Dim lnError As Long
        Dim lsError As String

        xmldatosp = New XmlDocument
        Cmnd = loGSQL.crearComando(lnError, lsError)
        If (Cmnd Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If
        Select Case tiempo
            Case "Mes"
                Cmnd.CommandType = Data.CommandType.StoredProcedure
                Cmnd.CommandText = "SP_GETProcesosxTipo"
                loParam = Cmnd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
                loParam.Value = gsIdKatios
                loParam = Cmnd.Parameters.Add("@IDPROCESO", SqlDbType.VarChar)
                loParam.Value = isProcesos
                xmldatosp = loGSQL.sql_SeleccionRegistrosXMLExplicit(Cmnd, lnError, lsError, False)
                Return xmldatosp
            Case "Dia"
                Cmnd.CommandType = Data.CommandType.StoredProcedure
                Cmnd.CommandText = "SP_GETProcesosxTipoDia"
                loParam = Cmnd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
                loParam.Value = gsIdKatios
                loParam = Cmnd.Parameters.Add("@IDPROCESO", SqlDbType.VarChar)
                loParam.Value = isProcesos
                xmldatosp = loGSQL.sql_SeleccionRegistrosXMLExplicit(Cmnd, lnError, lsError, False)
                Return xmldatosp
            Case Else
                loGSQL.closeConnection()
        End Select
    End Function

    Public Function empresa_GETdefProcesos() As XmlDocument
        Dim lsDatos As String
        Dim Cmnd As SqlClient.SqlCommand
        Dim lnError As Long
        Dim loExcept As Exception
        Dim lsMsgError As String
        Dim ldrResultado As SqlClient.SqlDataReader
        Dim loParam As SqlClient.SqlParameter
        Dim xmldatosP As New System.Xml.XmlDocument
        Dim xmltmp As New System.Xml.XmlDocument
        Dim oNode As XmlNode
        Dim sError As String
        Dim loGSQL As New GSQL(gsConexion)
        Dim lsSql As String

        lsSql = "select TDefProceso.IDProceso, TDefProceso.DescripcionProceso, TDefProceso.FechaCreacion, TDefProceso.Accion, TDefProceso.CODBusqueda, ISNULL(cbu.TABLA, 'Pagaduria') AS Tabla from TDefProceso  INNER JOIN CONTROLBUSQUEDA cbu ON TDefProceso.IDKatios = cbu.IDKATIOS AND TDefProceso.CODBusqueda = cbu.ID " _
        & " where TDefProceso.IDKatios ='" & Trim(gsIdKatios) & "' for xml auto, type"
        'EJECUTO EL SELECT****************************************
        Dim loDS As Data.DataSet
        xmldatosP = loGSQL.sql_SeleccionRegistrosXML(lsSql, lnError, sError)
        If (lnError = 0) Then
            Return xmldatosP
        Else
            xmldatosP.LoadXml("<RESPUESTA></RESPUESTA>")
            Return xmldatosP
        End If
    End Function

    Public Function empresa_defProcesos(ByVal isCtivo As String, ByVal sIdProceso As String) As XmlDocument
        Dim loGSQL As New GSQL(gsConexion)
        Dim loParam As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim xmldatosp As New System.Xml.XmlDocument
        Dim Cmnd As SqlClient.SqlCommand
        Dim lnError As Long
        Dim lsError As String

        xmldatosp = New XmlDocument
        Cmnd = loGSQL.crearComando(lnError, lsError)
        If (Cmnd Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If
        Cmnd.CommandType = Data.CommandType.StoredProcedure
        Cmnd.CommandText = "SP_GETDEFProceso"
        loParam = Cmnd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParam.Value = gsIdKatios
        loParam = Cmnd.Parameters.Add("@ctivo", SqlDbType.VarChar)
        loParam.Value = isCtivo
        loParam = Cmnd.Parameters.Add("@IdProceso", SqlDbType.VarChar)
        loParam.Value = sIdProceso
        xmldatosp = loGSQL.sql_SeleccionRegistrosXMLExplicit(Cmnd, lnError, lsError, False)
        Return xmldatosp
    End Function

    Public Function empresa_MatrizProcesos(ByVal tipo As String) As XmlDocument

        Dim lnError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim loGsql As GSQL
        Dim xmlrespuesta As New System.Xml.XmlDocument
        Dim xmlsolicitud As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        Dim xmlrta As XmlDocument
        loGsql = New GSQL(gsConexion)
        goGlobales = Globales.GetInstance()
        lsSql = "SELECT DISTINCT PR.EstDestino,PRS.SubEstadoDes,PRS.TRX" _
                        & " from TMatrizProceso PR" _
                        & " INNER JOIN TMatrizProceso PRS ON PR.EstDestino=PRS.EstDestino " _
                        & " AND PR.IDKATIOS=PRS.IDKATIOS" _
                        & " WHERE PR.IDKATIOS='" & Me.Idkatios & "'" _
                        & " AND PR.IDProceso='" & Replace(tipo, "'", "''") & "'" _
                        & " FOR XML AUTO,TYPE"

        xmlrta = loGsql.sql_SeleccionRegistrosXML(lsSql, lnError, lsError)
        If (lnError = 0) Then
            Return xmlrta
        Else
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If
    End Function

    Public Function PersonasJuridicas_lista(Optional ByVal Busqueda As String = "") As XmlDocument
        Dim lnError As Long = Nothing 'numero de error
        Dim lsError As String 'descripcion del error
        Dim lsSql As String

        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlDoc2 As System.Xml.XmlDocument

        Dim loGSQL As New GSQL(Me.gsConexion)
        Dim goGlobales As Globales

        Dim Cmnd As SqlCommand


        xmlDoc = New XmlDocument
        goGlobales = Globales.GetInstance()

        lsSql = "SP_PersonasJ '" & Trim(Me.Idkatios) & "','" & Replace(Busqueda, "'", "''") & "'"

        xmlDoc = loGSQL.sql_SeleccionRegistrosXMLExplicit(lsSql, lnError, lsError)


        If (lnError = 0) Then
            Return xmlDoc
        Else
            'ERROR
            xmlDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lnError & lsError) & "</DESCRIPCION></RESPUESTA>")
            Return xmlDoc
        End If
    End Function

    Public Function empresa_getEscalafon(ByVal tipo As Integer) As XmlDocument

        Dim lnError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim loGsql As GSQL
        Dim xmlrespuesta As New System.Xml.XmlDocument
        Dim xmlsolicitud As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        Dim xmlrta As XmlDocument
        loGsql = New GSQL(gsConexion)
        goGlobales = Globales.GetInstance()

        lsSql = "SELECT DISTINCT TP.DESCRIPCION,  TN1.PRIMERNIVEL, TN2.SEGUNDONIVEL ,TN2.CODIGOESCALAFON, TN2.TTipo1, TN2.VTipo1,TN2.TTipo2,TN2.VTipo2 FROM (Tescalafones TP INNER JOIN Tescalafones TN1 ON TP.DESCRIPCION= TN1.DESCRIPCION "
        lsSql = lsSql & "AND TP.IDKATIOS= TN1.IDkATIOS ) INNER JOIN Tescalafones TN2 ON TN1.DESCRIPCION= TN2.DESCRIPCION "
        lsSql = lsSql & "AND TN1.IDKATIOS= TN2.IDkATIOS AND TN1.PRIMERNIVEL= TN2.PRIMERNIVEL WHERE TP.IDKATIOS='" & Me.Idkatios & "' AND TP.CODIGOESCALAFON='" & tipo & "' FOR XML AUTO, TYPE"

        xmlrta = loGsql.sql_SeleccionRegistrosXML(lsSql, lnError, lsError)
        If (lnError = 0) Then
            Return xmlrta
        Else
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If
    End Function

    Public Function getDetalleTRX(ByVal isIdTRX As String) As XmlDocument
        Dim lsSql As String
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        Dim lnError As Long
        Dim lsError As String
        Dim loGsql As New GSQL(gsConexion)

        lsSql = "SELECT * FROM TRX WHERE IdKatios ='" & gsIdKatios & "' AND IdTrx='" & Replace(isIdTRX, "'", "''") & "' FOR XML RAW,TYPE"
        xmlrta = loGsql.sql_SeleccionRegistrosXML(lsSql, lnError, lsError)

        If (lnError = 0) Then
            Return xmlrta
        Else
            'Error
            goGlobales = Globales.GetInstance()
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If
    End Function

#End Region

#Region "Add"

    Public Function empresa_addJPersonasCargue(ByVal isIdKatios As String _
      , ByVal isTDoc As String, ByVal isNDoc As String _
       , ByVal isTipoEntidad As String, ByVal isActividadEconomica As String, ByVal isTdocCrl As String, ByVal isNdocRl As String, ByVal isInfTribu As String) As System.Xml.XmlDocument

        Dim lnError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        Dim loGsql As GSQL

        loGsql = New GSQL(gsConexion)
        ' Consulta
        lsSql = "INSERT INTO PJGeneral (IdKatios,TDoc,NDoc,TipoEntidad,ActividaEconomica,TdocRL,NdocRL,InfTributaria) values ("
        lsSql = lsSql & "'" & gsIdKatios & "',"
        lsSql = lsSql & "'" & Replace(isTDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isTipoEntidad, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isActividadEconomica, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isTdocCrl, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNdocRl, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isInfTribu, "'", "''") & "')"


        If (loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)) Then
            'RELLENAR EL xmlRta para la respuesta
            xmlrta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlrta
        Else
            'TIPOS DE ERROR
            'Error
            goGlobales = Globales.GetInstance()
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If
    End Function

    Public Function empresa_addNPersonasCargue(ByVal isIdKatios As String _
            , ByVal isTDoc As String, ByVal isNDoc As String _
            , ByVal isPERNombres As String, ByVal isPEREstadoCivil As String, ByVal isPERFechaNacimiento As String, ByVal isPERSexo As String, ByVal isPERNacionalidad As String, ByVal isPERLugarNacimiento As String, ByVal isPEREmailConyige As String, ByVal isPERNdocCYG As String, ByVal isPERTVivienda As String, ByVal isPERNTdocCYG As String, ByVal isPERDocCiudad As String) As System.Xml.XmlDocument

        Dim sfecha As String

        sfecha = CDate(isPERFechaNacimiento).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

        Dim lnError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        Dim loGsql As GSQL

        loGsql = New GSQL(gsConexion)
        ' Consulta
        lsSql = "INSERT INTO PNGeneral (IdKatios,TDoc,NDoc,PERNombres,PEREstadoCivil,PERFechaNacimiento,PERSexo,"
        lsSql = lsSql & "PERNacionalidad,PERLugarNacimiento,PEREmailConyige,PERNdocCYG,PERTVivienda,PERNTdocCYG,PERDocCiudad) values ("
        lsSql = lsSql & "'" & Replace(isIdKatios, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isTDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPERNombres, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPEREstadoCivil, "'", "''") & "',"
        lsSql = lsSql & "'" & sfecha & "',"
        lsSql = lsSql & "'" & Replace(isPERSexo, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPERNacionalidad, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPERLugarNacimiento, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPEREmailConyige, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPERNdocCYG, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPERTVivienda, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPERNTdocCYG, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPERDocCiudad, "'", "''") & "')"


        If (loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)) Then
            'RELLENAR EL xmlRta para la respuesta
            xmlrta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlrta
        Else
            'TIPOS DE ERROR
            'Error
            goGlobales = Globales.GetInstance()
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If
    End Function

    Public Function empresa_addPersonaCargue(ByVal isIdKatios As String _
       , ByVal isTDoc As String, ByVal isNDoc As String _
       , ByVal isNombre As String, ByVal isClave As String, ByVal isEmail As String _
       , ByVal isEstado As String, ByVal isUsuariValido As String _
       , ByVal isRecibirInfo As String, ByVal isFechaInsc As String, ByVal isIdKey As String, ByVal isPerDocDane As String, ByVal isFechaExpedicion As String _
       , ByVal isTipoPersona As String, ByVal isCelular As String, ByVal isPerfil As String, ByVal isTipo As String, ByVal isIdTercero As String) As System.Xml.XmlDocument

        Dim lnError As Long
        Dim lsError As String
        Dim lsSql As String
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        Dim loGsql As GSQL

        loGsql = New GSQL(gsConexion)

        Dim fechaFrm As String
        fechaFrm = CDate(isFechaInsc).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim fechaex As String
        fechaex = CDate(isFechaExpedicion).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

        lsSql = "INSERT INTO PERSONAS ( IdKatios,TDoc,NDoc,Nombres,Clave,Email,Estado, PERIdUsuarioValidado, "
        lsSql = lsSql & "RecibirInformacion, FechaInscripcion, IdKey, PERDocDane, PERFechaExpedicion, TipoPersona, Celular, Perfil, Tipo, IdTercero ) values ("
        lsSql = lsSql & "'" & Replace(isIdKatios, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isTDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNombre, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isClave, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isEmail, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isEstado, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isUsuariValido, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isRecibirInfo, "'", "''") & "',"
        lsSql = lsSql & "'" & fechaFrm & "',"
        lsSql = lsSql & "'" & Replace(isIdKey, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPerDocDane, "'", "''") & "',"
        lsSql = lsSql & "'" & fechaex & "',"
        lsSql = lsSql & "'" & Replace(isTipoPersona, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isCelular, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isPerfil, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isTipo, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isIdTercero, "'", "''") & "')"


        If (loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)) Then
            'RELLENAR EL xmlRta para la respuesta
            xmlrta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlrta
        Else
            'TIPOS DE ERROR
            'Error
            goGlobales = Globales.GetInstance()
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If
    End Function

    'cargue valor empleado
    Public Function empresa_UpdateCapturaProfile(ByVal idKatios As String, ByVal NoIdenticacion As String, ByVal tIdentifacaion As String, ByVal xmlSolicitud As String, ByVal sIdSolicitud As String) As Boolean
        Dim lnError As Long
        Dim lsSql As String = ""
        Dim xmlParametros As XmlNodeList
        Dim lbRta As Boolean
        Dim xmlDocTRX As New System.Xml.XmlDocument
        Dim xmlNodoTRX As XmlNode
        Dim loGsql As New GSQL(gsConexion)
        Dim lsError As String

        Dim sIdCampo As String
        Dim sValor As String
        Dim lbFallo As Boolean = False

        xmlDocTRX.LoadXml(xmlSolicitud)

        xmlParametros = xmlDocTRX.SelectNodes("/RESPUESTA/valores")

        For Each xmlNodoTRX In xmlParametros

            sIdCampo = xmlNodoTRX.Attributes.GetNamedItem("IdCampo").Value
            sValor = xmlNodoTRX.Attributes.GetNamedItem("Valor").Value

            If NoIdenticacion <> String.Empty Then

                lsSql = "update ValoresCapturasDinamicas set Valor='" & Replace(sValor, "'", "''") & "' "
                lsSql = lsSql & "where IdKatios = '" & Replace(idKatios, "'", "''") & "' and IdCaptura = '" & Replace(sIdCampo, "'", "''") & "' and NDocUsuario='" & Replace(NoIdenticacion, "'", "''") & "'"
                lbRta = loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)

            Else
                lsSql = "update ValoresCapturasDinamicas set Valor='" & Replace(sValor, "'", "''") & "', Descripcion='" & Replace(sValor, "'", "''") & "' "
                lsSql = lsSql & "where IdKatios = '" & Replace(idKatios, "'", "''") & "' and IdCaptura = '" & Replace(sIdCampo, "'", "''") & "' and NoProducto='" & Replace(sIdSolicitud, "'", "''") & "'"
                lbRta = loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)
            End If
            If Not lbRta Then lbFallo = True

        Next
        Return lbRta And Not lbFallo
    End Function

    Public Function usuario_ErrorFTP(ByVal Observacion As String, ByVal Tipo As String, ByVal DescripcionErr As String) As XmlDocument
        Dim lnError As Long
        Dim loGsql As GSQL
        Dim lsError As String
        Dim lsSql As String
        Dim lsSql2 As String
        Dim lsIdKatios As String
        Dim xmlDatosU As New System.Xml.XmlDocument
        Dim xmlSolicitud As New System.Xml.XmlDocument
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        Dim liIdArchivos As Integer
        lsError = ""
        lsIdKatios = gsIdKatios
        liIdArchivos = usuario_IDArchivo()

        goGlobales = Globales.GetInstance()
        loGsql = New GSQL(gsConexion)

        ' Consulta
        lsSql = "INSERT INTO CARGUEARCHIVOS(ID,FECHA) values ("
        lsSql = lsSql & "'" & liIdArchivos & "',"
        lsSql = lsSql & "'" & Format(Now, "yyyy/MM/dd HH:mm:ss.ff") & "')"

        lsSql2 = "INSERT INTO LOGSINCRONIZACIONES(ID,TIPO,OBSERVACIONES,DESCRIPCIONERR) values ("
        lsSql2 = lsSql2 & "'" & liIdArchivos & "',"
        lsSql2 = lsSql2 & "'" & Replace(Tipo, "'", "''") & "',"
        lsSql2 = lsSql2 & "'" & Replace(Observacion, "'", "''") & "',"
        lsSql2 = lsSql2 & "'" & Replace(DescripcionErr, "'", "''") & "')"

        If (loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError) And loGsql.SQL_EjecutaSentencia(lsSql2, lnError, lsError)) Then

            'RELLENAR EL xmlRta para la respuesta
            xmlrta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlrta
        Else
            'TIPOS DE ERROR
            'Error
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If

    End Function

#End Region

#Region "Update"
    Public Function empresa_UpdateArchivo(ByVal isIdKatios As String, ByVal isMemo As String, ByVal isExtension As String, ByVal isIdUsuario As String, ByVal isTipo As String, ByVal isFechaMod As DateTime) As XmlDocument
        Dim lnError As Long
        Dim loGsql As GSQL
        Dim lsError As String
        Dim lsSql As String
        Dim lsIdKatios As String
        Dim xmlDatosU As New System.Xml.XmlDocument
        Dim xmlSolicitud As New System.Xml.XmlDocument
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        lsError = ""

        lsIdKatios = gsIdKatios
        If isIdKatios = "NA" Then lsIdKatios = "NA"

        goGlobales = Globales.GetInstance()
        loGsql = New GSQL(gsConexion)

        ' Consulta
        lsSql = "UPDATE FileSystem SET FechaMod="
        lsSql = lsSql & "'" & isFechaMod.ToString("yyyy/MM/dd HH:mm:ss.ff") & "'" _
                & " WHERE IdKatios="
        lsSql = lsSql & "'" & lsIdKatios & "'" _
                & " AND Memo = "
        lsSql = lsSql & "'" & Replace(isMemo, "'", "''") & "'" _
                & " AND Extension = "
        lsSql = lsSql & "'" & Replace(isExtension, "'", "''") & "'" _
                & " AND IdUsuario = "
        lsSql = lsSql & "'" & Replace(isIdUsuario, "'", "''") & "'" _
                & " AND Tipo = "
        lsSql = lsSql & "'" & Replace(isTipo, "'", "''") & "'"

        If (loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)) Then

            'RELLENAR EL xmlRta para la respuesta
            xmlrta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlrta
        Else
            'TIPOS DE ERROR
            'Error
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If

    End Function
    Public Function empresa_AddArchivo(ByVal isIdUsuario As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As DateTime, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As XmlDocument
        Dim lnError As Long
        Dim loGsql As GSQL
        Dim lsError As String
        Dim lsSql As String
        Dim lsIdKatios As String
        Dim xmlDatosU As New System.Xml.XmlDocument
        Dim xmlSolicitud As New System.Xml.XmlDocument
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        lsError = ""

        lsIdKatios = gsIdKatios
        If (isAcceso = "PERSONAL") Then
            lsIdKatios = "NA"
            isNProducto = "NA"
            isCtivo = "0"
        End If

        goGlobales = Globales.GetInstance()
        loGsql = New GSQL(gsConexion)

        ' Consulta
        lsSql = "INSERT INTO FileSystem ( IdUsuario, IdKatios, Acceso, NProducto, Ctivo, Tipo, Memo, Numero, Fecha, FechaSubida, Ubicacion, NInterno, Extension) values ("
        lsSql = lsSql & "'" & Replace(isIdUsuario, "'", "''") & "',"
        lsSql = lsSql & "'" & lsIdKatios & "',"
        lsSql = lsSql & "'" & Replace(isAcceso, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNProducto, "'", "''") & "',"
        lsSql = lsSql & "'" & isCtivo & "',"
        lsSql = lsSql & "'" & Replace(isTipo, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isMemo, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNumero, "'", "''") & "',"
        lsSql = lsSql & "'" & isFecha.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "',"
        lsSql = lsSql & "'" & Format(Now, "yyyy/MM/dd") & "',"
        lsSql = lsSql & "'" & Replace(isUbicacion, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNinterno, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isExtension, "'", "''") & "')"

        If (loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)) Then

            'RELLENAR EL xmlRta para la respuesta
            xmlrta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlrta
        Else
            'TIPOS DE ERROR
            'Error
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If

    End Function

    Public Function empresa_AddArchivoPersona(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isAcceso As String, ByVal isNProducto As String, ByVal isCtivo As Decimal, ByVal isTipo As String, ByVal isMemo As String, ByVal isNumero As String, ByVal isFecha As DateTime, ByVal isUbicacion As String, ByVal isNinterno As String, ByVal isExtension As String) As XmlDocument
        Dim lnError As Long
        Dim loGsql As GSQL
        Dim lsError As String
        Dim lsSql As String
        Dim lsIdKatios As String
        Dim xmlDatosU As New System.Xml.XmlDocument
        Dim xmlSolicitud As New System.Xml.XmlDocument
        Dim xmlrta As New System.Xml.XmlDocument
        Dim goGlobales As Globales
        lsError = ""

        lsIdKatios = gsIdKatios
        If (isAcceso = "PERSONAL") Then
            lsIdKatios = "NA"
            isNProducto = "NA"
            isCtivo = "0"
        End If

        goGlobales = Globales.GetInstance()
        loGsql = New GSQL(gsConexion)

        ' Consulta
        lsSql = "INSERT INTO FileSystem ( TDoc,NDoc, IdKatios, Acceso, NProducto, Ctivo, Tipo, Memo, Numero, Fecha, FechaSubida, Ubicacion, NInterno, Extension) values ("
        lsSql = lsSql & "'" & Replace(isTDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNDoc, "'", "''") & "',"
        lsSql = lsSql & "'" & lsIdKatios & "',"
        lsSql = lsSql & "'" & Replace(isAcceso, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNProducto, "'", "''") & "',"
        lsSql = lsSql & "'" & isCtivo & "',"
        lsSql = lsSql & "'" & Replace(isTipo, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isMemo, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNumero, "'", "''") & "',"
        lsSql = lsSql & "'" & isFecha.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "',"
        lsSql = lsSql & "'" & Format(Now, "yyyy/MM/dd") & "',"
        lsSql = lsSql & "'" & Replace(isUbicacion, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isNinterno, "'", "''") & "',"
        lsSql = lsSql & "'" & Replace(isExtension, "'", "''") & "')"

        If (loGsql.SQL_EjecutaSentencia(lsSql, lnError, lsError)) Then

            'RELLENAR EL xmlRta para la respuesta
            xmlrta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlrta
        Else
            'TIPOS DE ERROR
            'Error
            Return goGlobales.ArmarRtaError("10003", lnError & lsError)
        End If

    End Function

#End Region

End Class
