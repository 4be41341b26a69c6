' Web-service data methods of FRNKatios that each run one SQL Server query or stored procedure
' through a GSQL helper and hand the rows back as an XmlDocument. Each method builds a GSQL on
' gsConexion (getStatusServicio uses the SQLSTR app setting instead), asks it for a command with
' crearComando, and returns Nothing when no command comes back. Otherwise it binds typed
' parameters and reads the result through sql_SeleccionRegistrosXMLExplicit, then checks the
' status that call leaves in lResul. Most methods turn a nonzero lResul into a RESPUESTA document
' carrying an ERROR code, while a few return whatever the helper produced. None of the methods
' calls another; their only shared inputs are the IdKatios values (gsIdKatios or Idkatios) and the
' connection strings.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports PrisaDex
Imports System.Xml
Imports ElraZo

Partial Public Class FRNKatios


    ''' <summary>
    ''' Records one value that differs from its expected one by calling SP_AUDAuditoriaGen with the
    ''' product, the concept, the current and real values, a type, a status and an observation,
    ''' scoped to gsIdKatios. It returns the procedure's XML output, or a fixed error document.
    ''' </summary>
    Public Function insUpdDelValoresDiferentes(ByVal IdProducto As String, ByVal TipoProducto As String, ByVal Concepto As String, _
                                               ByVal ValorActual As String, ByVal ValorReal As String, ByVal Tipo As String, _
                                               ByVal Status As String, ByVal Observacion As String) As XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oRespuesta As New XmlDocument
        Dim lResul As Long
        Dim lsErr As String = String.Empty
        ' Everything after this needs a live command, so a Nothing here ends the call early after
        ' closing the helper's connection, and the caller receives Nothing rather than an error
        ' document.
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        Dim oParam As New SqlClient.SqlParameter
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_AUDAuditoriaGen"

        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        oParam = oCmd.Parameters.Add("@IdProducto", SqlDbType.VarChar)
        oParam.Value = IdProducto

        oParam = oCmd.Parameters.Add("@TipoProducto", SqlDbType.VarChar)
        oParam.Value = TipoProducto

        oParam = oCmd.Parameters.Add("@Concepto", SqlDbType.VarChar)
        oParam.Value = Concepto

        oParam = oCmd.Parameters.Add("@ValorActual", SqlDbType.VarChar)
        oParam.Value = ValorActual

        oParam = oCmd.Parameters.Add("@ValorReal", SqlDbType.VarChar)
        oParam.Value = ValorReal

        oParam = oCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParam.Value = Tipo

        ' Status arrives as a String but is bound to an Int parameter, so ADO.NET converts it when
        ' the command runs; text such as "1" works, while empty or non-numeric text makes
        ' execution fail.
        oParam = oCmd.Parameters.Add("@Status", SqlDbType.Int)
        oParam.Value = Status

        oParam = oCmd.Parameters.Add("@Observacion", SqlDbType.VarChar)
        oParam.Value = Observacion

        Dim oResult As New XmlDocument
        ' Unlike most read methods here, this call passes False as the last argument, as do
        ' buscarNovedades and traerMenuDinamicoSECOpciones.
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, False)
        ' On any nonzero status the helper's document is overwritten with ERROR 0 and no
        ' description, so callers cannot tell failures apart through this method.
        If lResul <> 0 Then
            oResult.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        End If
        Return oResult
    End Function


    ''' <summary>
    ''' Returns Diario.Categoria for the SOLICITUDES process row of one request (Ctivo) whose
    ''' pre-state and pre-substate are both empty. sTipoProceso is accepted but the process is fixed
    ''' to SOLICITUDES in the SQL.
    ''' </summary>
    Public Function getXmlSolInicial(ByVal sCtivo As String, ByVal sTipoProceso As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.Text
        ' WITH(NOLOCK) reads without taking shared locks, so rows being written by other
        ' transactions may be seen. The filters compare with the empty string, so rows whose
        ' EstadoPre or SubEstadoPre is NULL do not match. FOR XML RAW('AUD'), TYPE returns each
        ' row as an AUD element with the columns as attributes.
        oCmd.CommandText = "SELECT dia.Categoria FROM TDetalleProcesos tdp WITH(NOLOCK) " & _
                           "INNER JOIN Diario dia WITH(NOLOCK) ON dia.IdKatios = tdp.IdKatios AND dia.IdDiario = tdp.IDDiario " & _
                           "WHERE tdp.IDKatios = @IdKatios AND tdp.IDProceso = 'SOLICITUDES' " & _
                           "	AND tdp.Ctivo = @Ctivo " & _
                           "	AND tdp.EstadoPre = '' AND tdp.SubEstadoPre = '' FOR XML RAW('AUD'), TYPE "
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        ' This method binds Idkatios, whereas several others bind gsIdKatios.
        oParam.Value = Idkatios
        oParam = oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = sCtivo
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)

        If lResul = 0 Then
            Return oResult
        Else
            ' The description is the status number followed directly by the helper's message, so
            ' lResul 5 and lsErr "timeout" become "5timeout".
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function

    ''' <summary>
    ''' Lists commercials (TDoc, NDoc, name) whose person record has the given email, excluding the
    ''' person whose NDoc equals isNDocTitular. The caller can use the result to see whether an
    ''' email is already used by a commercial other than the account holder.
    ''' </summary>
    Public Function get_ComercialesEmail(ByVal isEmail As String, ByVal isNDocTitular As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.Text
        ' The exclusion compares only NDoc, so a commercial with the same number under a different
        ' TDoc is also left out. The Personas join on IdKatios, TDoc and NDoc means a commercial
        ' without a matching person row is never returned.
        oCmd.CommandText = "SELECT com.TDoc, com.NDoc, per.Nombres FROM Comerciales com WITH(NOLOCK) " & _
                            "INNER JOIN Personas per WITH(NOLOCK) ON per.IdKatios = com.IdKatios " & _
                           "	AND per.TDoc = com.TDoc AND per.NDoc = com.NDoc " & _
                           "WHERE com.IdKatios = @IdKatios AND per.Email = @Email " & _
                           "AND per.NDoc <> @NDocTitular FOR XML RAW('AUD'), TYPE "
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@Email", SqlDbType.VarChar)
        oParam.Value = isEmail
        oParam = oCmd.Parameters.Add("@NDocTitular", SqlDbType.VarChar)
        oParam.Value = isNDocTitular
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            ' This method reports ERROR 10 with a fixed description and drops lResul and lsErr,
            ' unlike the 10003 documents elsewhere in the class.
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Lists every request filed for one person (TDoc, NDoc), newest IdSolicitud first. Each row
    ''' carries the applicant's name, the payer (pagaduría), the commercial's name, the office name
    ''' and the current SOLICITUDES substate.
    ''' </summary>
    Public Function getSolicitudesAsociadasPersona(ByVal sTDoc As String, ByVal sNDoc As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.Text
        ' All joins are INNER, so a request missing its process row, commercial, office or payer
        ' is dropped entirely; the ISNULL wrappers only blank NULL columns on rows that did match.
        ' The commercial is matched by concatenating TDoc, a hyphen and NDoc, so
        ' SolicitudesxFondo.Comercial must hold that form, e.g. "CC-123" for TDoc "CC" and NDoc
        ' "123".
        oCmd.CommandText = "SELECT sxf.IdSolicitud, ISNULL(per.Nombres,'') AS Nombres, ISNULL(pvf.Nombre,'') AS Pagaduria, " & _
                           "ISNULL(com.Nombres,'') AS Comercial, ISNULL(ofi.OFNombre,'') AS Oficina, tpr.SubEstado " & _
                           "FROM SolicitudesxFondo sxf WITH(NOLOCK) " & _
                           " INNER JOIN TProcesos tpr WITH(NOLOCK) ON tpr.IdKatios = sxf.IdKatios " & _
                           "AND tpr.Ctivo = sxf.IdSolicitud AND tpr.IDProceso = 'SOLICITUDES' " & _
                           "INNER JOIN Personas per WITH(NOLOCK) ON sxf.IdKatios = per.IdKatios " & _
                           "AND per.TDoc = sxf.TDoc AND per.NDoc = sxf.NDoc " & _
                           "INNER JOIN Personas com WITH(NOLOCK) ON sxf.IdKatios = com.IdKatios " & _
                           "AND com.TDoc + '-' + com.NDoc = sxf.Comercial " & _
                           "INNER JOIN Oficinas ofi WITH(NOLOCK) ON sxf.IdKatios = ofi.IdKatios " & _
                           "AND sxf.OFCodigo = ofi.OFCodigo " & _
                           "INNER JOIN PagaduriaVF pvf WITH(NOLOCK) ON sxf.IdKatios = pvf.IdKatios " & _
                           "AND sxf.PGCodigo = pvf.CodigoPag " & _
                           "WHERE sxf.IdKatios = @IdKatios AND sxf.TDoc = @TDoc AND sxf.NDoc = @NDoc " & _
                           "ORDER BY sxf.IdSolicitud DESC FOR XML RAW('AUD'), TYPE"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = Idkatios
        oParam = oCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParam.Value = sTDoc
        oParam = oCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParam.Value = sNDoc
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)

        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Returns every column of the TDetalleProcesos rows for one process instance, with
    ''' sTipoProceso as the process id and sCtivo as its key. Rows come in FechaHoraIni order,
    ''' oldest first, so the caller gets the steps as they happened.
    ''' </summary>
    Public Function getDetalleProceso(ByVal sCtivo As String, ByVal sTipoProceso As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.Text
        ' SELECT tdp.* means the attributes of each AUD element follow the table's current
        ' columns, so callers must not rely on a fixed attribute set.
        oCmd.CommandText = "SELECT tdp.* FROM TDetalleProcesos tdp WITH(NOLOCK) " & _
                            "WHERE tdp.IDKatios = @IdKatios AND tdp.IDProceso = @IDProceso AND tdp.Ctivo = @Ctivo " & _
                            "ORDER BY tdp.FechaHoraIni asc FOR XML RAW('AUD'), TYPE"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = Idkatios
        oParam = oCmd.Parameters.Add("@IDProceso", SqlDbType.VarChar)
        oParam.Value = sTipoProceso
        oParam = oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = sCtivo
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)

        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Wraps SP_GETTRXCONFIRMACION, passing the excluded list, a date range and a transaction id as
    ''' given. The format of sExcluidas is decided by the procedure, not by this code.
    ''' </summary>
    Public Function getXmlConfirmacionDiario(ByVal sExcluidas As String, ByVal sFechaInicio As String, ByVal sFechafin As String, ByVal sIdTrx As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETTRXCONFIRMACION"
        oParam = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@EXCLUIDAS", SqlDbType.VarChar)
        oParam.Value = sExcluidas
        ' The date strings are bound to Date parameters and converted when the command runs, so
        ' they must be in a format .NET can parse as a date; otherwise execution fails and the
        ' error document is returned.
        oParam = oCmd.Parameters.Add("@FECHAINICIO", SqlDbType.Date)
        oParam.Value = sFechaInicio
        oParam = oCmd.Parameters.Add("@FECHAFIN", SqlDbType.Date)
        oParam.Value = sFechafin
        oParam = oCmd.Parameters.Add("@IDTRX", SqlDbType.VarChar)
        oParam.Value = sIdTrx
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function

    ''' <summary>
    ''' Calls SP_GetCartasNoGen with only the IdKatios value and returns its XML. The status check
    ''' and error document follow the same pattern as the other read methods.
    ''' </summary>
    Public Function getCartasNoGeneradas() As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GetCartasNoGen"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Calls SP_GetAuditoriaFS filtered by one type string and returns its XML, or a 10003 error
    ''' document built from lResul and lsErr.
    ''' </summary>
    Public Function getAuditoriaFS(ByVal isTipo As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GetAuditoriaFS"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParam.Value = isTipo
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    Public Function getAuditoriaGeneral(ByVal isTipo As String, ByVal iEstado As Integer) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GetAuditoriaGen"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        oParam.Value = isTipo
        oParam = oCmd.Parameters.Add("@Status", SqlDbType.Int)
        oParam.Value = iEstado
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Returns every row of StatusServicios on the connection named by the SQLSTR app setting
    ''' rather than gsConexion. It does not depend on the IdKatios value.
    ''' </summary>
    Public Function getStatusServicio() As XmlDocument
        ' If SQLSTR is missing from appSettings, Item returns Nothing and ToString throws a
        ' NullReferenceException before any database work starts.
        Dim lsConENOKTSComun As String = System.Configuration.ConfigurationManager.AppSettings.Item("SQLSTR").ToString()
        Dim lsSql As New GSQL(lsConENOKTSComun)
        Dim lResult As Long
        Dim lsMsg As String = ""
        Dim lsResult As New XmlDocument
        Dim lsSQLtext As String

        lsSQLtext = "select * from StatusServicios "
        ' FOR XML AUTO names each row element after the table, so rows come back as
        ' StatusServicios elements.
        lsSQLtext &= "FOR XML AUTO, TYPE"

        ' The status in lResult is never checked, so whatever the helper returns on failure is
        ' passed straight to the caller.
        lsResult = lsSql.sql_SeleccionRegistrosXML(lsSQLtext, lResult, lsMsg)
        Return lsResult
    End Function

    ''' <summary>
    ''' Searches novelties through SP_BuscarNovedades using criteria packed into an XML string. The
    ''' root element needs the children Descripcion, Tipo, Estado, FechaI, FechaF and TipoTercero.
    ''' </summary>
    Public Function buscarNovedades(ByVal sBusqueda As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        Dim oRepuestaT As New XmlDocument
        ' LoadXml throws XmlException on malformed input, and this runs after crearComando has
        ' already produced a command.
        oRepuestaT.LoadXml(sBusqueda)
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_BuscarNovedades"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@Descripcion", SqlDbType.VarChar)
        ' SelectSingleNode returns Nothing for a missing child, so a criteria document lacking any
        ' of the six elements fails with a NullReferenceException on InnerText.
        oParam.Value = oRepuestaT.DocumentElement.SelectSingleNode("Descripcion").InnerText
        ' The Int and DateTime parameters get raw InnerText and are converted when the command
        ' runs, so an empty Tipo, Estado or TipoTercero, or unparseable dates, make execution
        ' fail.
        oParam = oCmd.Parameters.Add("@Tipo", SqlDbType.Int)
        oParam.Value = oRepuestaT.DocumentElement.SelectSingleNode("Tipo").InnerText
        oParam = oCmd.Parameters.Add("@Estado", SqlDbType.Int)
        oParam.Value = oRepuestaT.DocumentElement.SelectSingleNode("Estado").InnerText
        oParam = oCmd.Parameters.Add("@FechaI", SqlDbType.DateTime)
        oParam.Value = oRepuestaT.DocumentElement.SelectSingleNode("FechaI").InnerText
        oParam = oCmd.Parameters.Add("@FechaF", SqlDbType.DateTime)
        oParam.Value = oRepuestaT.DocumentElement.SelectSingleNode("FechaF").InnerText
        oParam = oCmd.Parameters.Add("@TipoTercero", SqlDbType.Int)
        oParam.Value = oRepuestaT.DocumentElement.SelectSingleNode("TipoTercero").InnerText
        Dim oResultado As New XmlDocument
        oResultado = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, False)
        If lResul = 0 Then
            Return oResultado
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Calls SP_GETClasN1 for one person (TDoc, NDoc) and returns its XML. The method name shows
    ''' the result feeds first-level charts.
    ''' </summary>
    Public Function cargarGraficasNiv1(ByVal isTDoc As String, ByVal isNDoc As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETClasN1"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParam.Value = isTDoc
        oParam = oCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParam.Value = isNDoc
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Calls SP_GETClasN2, which adds a regional id to the person filter used by
    ''' cargarGraficasNiv1. It returns the procedure's XML or a 10003 error document.
    ''' </summary>
    Public Function cargarGraficasNiv2(ByVal isIdRegional As String, ByVal isTDoc As String, ByVal isNDoc As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETClasN2"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@IdRegional", SqlDbType.VarChar)
        oParam.Value = isIdRegional
        oParam = oCmd.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParam.Value = isTDoc
        oParam = oCmd.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParam.Value = isNDoc
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function


    ''' <summary>
    ''' Calls SP_GETClasN3 filtered only by an office id and the IdKatios value.
    ''' </summary>
    Public Function cargarGraficasNiv3(ByVal isIdOficina As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETClasN3"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@IdOficina", SqlDbType.VarChar)
        oParam.Value = isIdOficina
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, True)
        If lResul = 0 Then
            Return oResult
        Else
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If
    End Function

    ''' <summary>
    ''' Returns the projected novelty lines of one loan (IdPrestamo): Ctivo, whether each was
    ''' incorporated, a description, the value and the comment.
    ''' </summary>
    Public Function cargarPlanNovedades(ByVal isIdPrestamo As String) As XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim lResult As Long
        Dim lsMsg As String = ""
        Dim lsResult As New XmlDocument
        Dim lsSQLtext As String

        lsSQLtext = String.Empty

        lsSQLtext += "SELECT * FROM"
        ' The LEFT JOIN keeps novelty lines that have no matching parameter row, giving them a
        ' NULL Descripcion. Because Grupo='50' sits in the ON clause, it limits which
        ' TBLParametros rows can match without removing any ProyNovedadDetalle rows.
        lsSQLtext += " (SELECT PND.Ctivo,PND.LIncorporada, TBP.Descripcion,PND.Valor, PND.Comentario " & _
                     " FROM ProyNovedadDetalle PND LEFT JOIN TBLParametros TBP ON "
        ' The derived table is aliased PLANN, so with FOR XML AUTO every row comes back as a PLANN
        ' element.
        lsSQLtext += " PND.TipoNovedad = TBP.Nivel AND TBP.Grupo='50' WHERE IdPrestamo=@IdPrestamo" & _
                                             " AND PND.IdKatios=@IdKatios) AS PLANN " & _
                                             "FOR XML AUTO, TYPE"

        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResult, lsMsg)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.Text
        oCmd.CommandText = lsSQLtext
        Dim oParam As SqlClient.SqlParameter
        oParam = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        oParam.Value = isIdPrestamo
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = Idkatios

        ' The status left in lResult is not inspected, so the caller gets the helper's document as
        ' is, with no RESPUESTA error wrapper.
        lsResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResult, lsMsg, True)

        Return lsResult

    End Function

    ''' <summary>
    ''' Returns the fund sales recorded for one loan: project, fund name, sold and paid
    ''' installments, sale date, state and substate. Reversed sales are left out.
    ''' </summary>
    Public Function cargarVXFPrestamo(ByVal isIdPrestamo As String) As XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim lResult As Long
        Dim lsMsg As String = ""
        Dim lsResult As New XmlDocument
        Dim lsSQLtext As String

        lsSQLtext = String.Empty

        lsSQLtext += "SELECT * FROM ("
        ' ISNULL turns missing sold or paid counts into the text '0', so these attributes are
        ' always present in the output.
        lsSQLtext += " SELECT VXF.PROYECTO, FND.Nombre, ISNULL(VXF.CVendidas,'0') AS CVendidas,ISNULL(VXF.CPagadas,'0') AS CPagadas,"
        ' CONVERT with style 126 gives ISO 8601 text, and char(10) keeps its first ten characters,
        ' the year-month-day part, so FVenta has no time component.
        lsSQLtext += " CONVERT(char(10), VXF.FCompra,126) AS FVenta, ISNULL(VXF.Estado,'') AS Estado,ISNULL(VXF.SubEstado,'') AS SubEstado" & _
                     " FROM VENTAXFONDO VXF WITH(NOLOCK)"
        lsSQLtext += " INNER JOIN Fondeador FND WITH(NOLOCK) ON VXF.TDocF=FND.TDoc AND VXF.NDocF=FND.NDoc AND VXF.IdKatios=FND.IdKatios "
        ' The INNER JOIN to PRSTMSSaldos requires at least one balance row for the loan. Each
        ' matching balance row yields its own output row, although none of its columns is
        ' selected.
        lsSQLtext += " INNER JOIN PRSTMSSaldos S WITH(NOLOCK) ON S.Idprestamo=VXF.IdPrestamo AND S.IdKatios=VXF.IdKatios "
        ' Rows whose Estado is 'RV' or 'REVERSADO' are excluded. A NULL Estado also fails both <>
        ' tests, so those rows are dropped too. The derived table is aliased VXF, which becomes
        ' the element name under FOR XML AUTO.
        lsSQLtext += " WHERE VXF.IdPrestamo=@IdPrestamo AND VXF.IdKatios=@IdKatios and (VXF.Estado<>'RV' and VXF.Estado<> 'REVERSADO')) VXF FOR XML AUTO,TYPE"

        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResult, lsMsg)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.Text
        oCmd.CommandText = lsSQLtext
        Dim oParam As SqlClient.SqlParameter
        oParam = oCmd.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        oParam.Value = isIdPrestamo
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = Idkatios

        lsResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResult, lsMsg, True)

        Return lsResult

    End Function
    ''' <summary>
    ''' Returns the menu options for one application and profile through SP_SECOpcionesMenu. It is
    ''' the only method shown that closes its GSQL connection on both the success and the error
    ''' path.
    ''' </summary>
    Public Function traerMenuDinamicoSECOpciones(ByVal isAplicacion As String, ByVal isPerfil As String) As XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim oResult As New XmlDocument
        Dim lsSql As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        Dim oG As Globales = Globales.GetInstance
        Dim lResul As Long
        Dim lsErr As String
        Dim oCmd As SqlClient.SqlCommand = lsSql.crearComando(lResul, lsErr)
        If oCmd Is Nothing Then
            lsSql.closeConnection()
            Return Nothing
        End If
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_SECOpcionesMenu"
        oParam = oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = oCmd.Parameters.Add("@IdAplicacion", SqlDbType.VarChar)
        oParam.Value = isAplicacion
        oParam = oCmd.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        oParam.Value = isPerfil
        oResult = New XmlDocument
        oResult = lsSql.sql_SeleccionRegistrosXMLExplicit(oCmd, lResul, lsErr, False)

        If lResul = 0 Then
            ' The close is wrapped in an empty Try so that a failure while closing cannot replace
            ' the result already read. Setting lsSql to Nothing drops the helper before the method
            ' returns.
            Try
                lsSql.closeConnection()
                lsSql = Nothing
            Catch ex As Exception

            End Try
            Return oResult
        Else
            ' The connection is closed before the error document is built. lResul and lsErr stay
            ' valid because they are local variables, not state held by the helper.
            Try
                lsSql.closeConnection()
                lsSql = Nothing
            Catch ex As Exception

            End Try
            oRespuesta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lResul & lsErr & "</DESCRIPCION></RESPUESTA>")
            Return oRespuesta
        End If

    End Function

End Class
