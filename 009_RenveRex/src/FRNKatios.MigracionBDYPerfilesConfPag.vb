' Adds data-access entry points that each open a GSQL helper, run one query or stored procedure,
' and hand back an XmlDocument. Read methods either build text SQL ending in FOR XML or call a
' stored procedure, and on success return the server's XML unchanged; on failure they return a
' RESPUESTA element holding ERROR and DESCRIPCION. The write methods (bulk load, project state
' change, migrations) run a stored procedure inside a transaction from crearTransaccion, then
' commit or roll back depending on liTransaccion, and answer with the RESPUESTA envelope, ERROR 0
' meaning success. Several get_ methods only forward to a new NExportarA built from a connection
' value and the company key. Any method that cannot obtain a command returns Nothing, so callers
' must check for Nothing as well as for an error envelope.
Imports System.Web.Mail
Imports System.Web.Mail.MailMessage
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Drawing.Printing
Imports System
Imports System.Configuration
Imports System.Management

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the contact rows joined with the person's Nombres for one document type and number
    ''' under gsIdKatios; isTipo narrows the rows by PContacto.Tipo, and an empty isTipo applies no
    ''' Tipo filter.
    ''' </summary>
    Public Function persona_PContacto(isTDoc As String, isNDoc As String, Optional isTipo As String = "") As Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim liError As Long
        Dim lsError As String
        Dim lsSQL As String
        Dim oXML As New Xml.XmlDocument
        Dim oGlobales As Globales = Globales.GetInstance()

        ' Each input value has its single quotes doubled before it is placed in a quoted literal,
        ' so O'Brien becomes O''Brien and stays one SQL string.
        If isTipo = "" Then
            lsSQL = " SELECT PER.Nombres, PContacto.* FROM Personas PER WITH(NOLOCK) INNER JOIN PContacto ON PContacto.NDoc = PER.NDoc AND PContacto.TDoc = PER.TDoc AND PER.IdKatios = PContacto.IdKatios WHERE PER.IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' AND PER.TDoc = '" & Replace(isTDoc, "'", "''") & "' AND PER.NDoc = '" & Replace(isNDoc, "'", "''") & "' FOR XML RAW ('PContacto'), ROOT('PContactos')"
        ElseIf isTipo = "TELEFONO" Then
            ' A "TELEFONO" request also returns mobile entries, so the filter becomes Tipo IN
            ' ('TELEFONO','MOVIL'). isTipo is known to equal "TELEFONO" on this branch, so it is
            ' inserted as is.
            lsSQL = " SELECT PER.Nombres, PContacto.* FROM Personas PER WITH(NOLOCK) INNER JOIN PContacto ON PContacto.NDoc = PER.NDoc AND PContacto.TDoc = PER.TDoc AND PER.IdKatios = PContacto.IdKatios WHERE PER.IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' AND PER.TDoc = '" & Replace(isTDoc, "'", "''") & "' AND PER.NDoc = '" & Replace(isNDoc, "'", "''") & "'  AND PContacto.Tipo IN ('" & isTipo & "','MOVIL') FOR XML RAW ('PContacto'), ROOT('PContactos')"
        Else
            ' Any other type matches exactly. For example, "EMAIL" produces Tipo = 'EMAIL' and
            ' returns only those rows.
            lsSQL = " SELECT PER.Nombres, PContacto.* FROM Personas PER WITH(NOLOCK) INNER JOIN PContacto ON PContacto.NDoc = PER.NDoc AND PContacto.TDoc = PER.TDoc AND PER.IdKatios = PContacto.IdKatios WHERE PER.IdKatios = '" & Replace(gsIdKatios, "'", "''") & "' AND PER.TDoc = '" & Replace(isTDoc, "'", "''") & "' AND PER.NDoc = '" & Replace(isNDoc, "'", "''") & "'  AND PContacto.Tipo = '" & Replace(isTipo, "'", "''") & "' FOR XML RAW ('PContacto'), ROOT('PContactos')"
        End If

        ' The helper reports failure through liError and lsError, and the code treats a zero
        ' liError as success. On success the document's root is PContactos, as named by ROOT(),
        ' and it holds one PContacto element per row.
        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(lsSQL, liError, lsError)

        If liError = 0 Then
            Return oXML
        Else
            ' SecurityElement.Escape turns characters such as < and & in the message into
            ' entities, so LoadXml can parse the envelope whatever text the error holds. The
            ' numeric code is written directly in front of that text.
            oXML.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & liError & System.Security.SecurityElement.Escape(lsError) & "</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If
    End Function
    ''' <summary>
    ''' Forwards to NExportarA, which is built from gsConexion and gsIdKatios; the same pattern is
    ''' repeated in the get_ methods and in validarProceso and getProcesoEA below.
    ''' </summary>
    Public Function get_ProcesosServicioVencidas() As Xml.XmlDocument
        Dim oNExpEA As New NExportarA(gsConexion, gsIdKatios)
        Return oNExpEA.get_ProcesosServicioVencidas()
    End Function
    ''' <summary>
    ''' Passes TipoServicio through unchanged and returns whatever list NExportarA produces.
    ''' </summary>
    Public Function get_ProcesosServicioProcecos(ByVal TipoServicio As String) As List(Of PrisaDex.ProcesosEA)
        Dim oNExpEA As New NExportarA(gsConexion, gsIdKatios)
        Return oNExpEA.get_ProcesosServicioProcecos(TipoServicio)
    End Function
    ''' <summary>
    ''' Both filters go to NExportarA in the same order they are received: first the state, then the
    ''' service type.
    ''' </summary>
    Public Function get_ProcesosxEstado(ByVal sEstado As String, ByVal TipoServicio As String) As List(Of PrisaDex.ProcesosEA)
        Dim oNExpEA As New NExportarA(gsConexion, gsIdKatios)
        Return oNExpEA.get_ProcesosxEstado(sEstado, TipoServicio)
    End Function
    Public Function get_ProcesosxEstadoS(ByVal sEstado As String, ByVal sServicio As String) As List(Of PrisaDex.ProcesosEA)
        Dim oNExpEA As New NExportarA(gsConexion, gsIdKatios)

    End Function
    ''' <summary>
    ''' Unlike the other forwarders, this one builds NExportarA from getEmpresaBDat() rather than
    ''' gsConexion, so the insert goes to whatever connection value that call returns.
    ''' </summary>
    Public Function InsertProceso(ByVal oProceso As PrisaDex.ProcesosEA) As String
        Dim IdBD As String = getEmpresaBDat()
        Dim oNExpEA As New NExportarA(IdBD, gsIdKatios)
        Return oNExpEA.InsertProceso(oProceso)
    End Function
    ''' <summary>
    ''' Returns NExportarA's string result for the given process value without changing it.
    ''' </summary>
    Public Function validarProceso(ByVal oProceso As String) As String
        Dim oNExpEA As New NExportarA(gsConexion, gsIdKatios)
        Return oNExpEA.validarProceso(oProceso)
    End Function
    ''' <summary>
    ''' Returns NExportarA's XML for the process without wrapping it in a RESPUESTA envelope.
    ''' </summary>
    Public Function getProcesoEA(ByVal oProceso As String) As Xml.XmlDocument
        Dim oNExpEA As New NExportarA(gsConexion, gsIdKatios)
        Return oNExpEA.getProcesoEA(oProceso)
    End Function
    ''' <summary>
    ''' Runs SP_BulkCuentasMovLinea in a transaction, passing the account, number, template and the
    ''' two path strings; the file paths are sent as text parameters and are not read here. The same
    ''' create, execute, commit-or-rollback and envelope sequence is repeated by
    ''' cambiarEstadoProyectos, migrarDatos and migrarCambiarIdKatios.
    ''' </summary>
    Public Function procesarBulkCuentasMovLinea(isCuenta As String, isNumero As String, isIdPlantilla As String, isPathArchivo As String, isPathFormato As String) As Xml.XmlDocument
        Dim lsRollBack As String
        Dim liTransaccion As String
        Dim oglobales As Globales
        Dim oXML As New Xml.XmlDocument
        Dim oXMLTemp As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        ' crearTransaccion supplies a command already tied to a transaction, and the later Commit
        ' and Rollback calls go through oComando.Transaction. When no command is available the
        ' method returns Nothing rather than an envelope.
        Dim oComando As SqlCommand = oGsql.crearTransaccion(liTransaccion, lsRollBack)
        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oglobales = Globales.GetInstance()

        Dim parameter As New SqlParameter
        ' The parameters are cleared first so that only the ones added below reach the stored
        ' procedure.
        oComando.Parameters.Clear()
        oComando.CommandType = CommandType.StoredProcedure
        oComando.CommandText = "SP_BulkCuentasMovLinea"

        ' Parameter names must match the procedure's declarations. This method uses Idkatios,
        ' while persona_PContacto uses gsIdKatios.
        parameter = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parameter.Value = Idkatios
        parameter = oComando.Parameters.Add("@IdCuenta", SqlDbType.VarChar)
        parameter.Value = isCuenta
        parameter = oComando.Parameters.Add("@Numero", SqlDbType.VarChar)
        parameter.Value = isNumero
        parameter = oComando.Parameters.Add("@IdPlantilla", SqlDbType.VarChar)
        parameter.Value = isIdPlantilla
        parameter = oComando.Parameters.Add("@CSV", SqlDbType.VarChar)
        parameter.Value = isPathArchivo
        parameter = oComando.Parameters.Add("@Formato", SqlDbType.VarChar)
        parameter.Value = isPathFormato

        Dim lsResult As String
        Dim lsError As String

        ' The helper's return value is kept but not examined; the outcome is read from
        ' liTransaccion, and lsRollBack carries the message for the failure envelope.
        lsResult = oGsql.sql_EjecutarProcedimientoXTransaccion(oComando, liTransaccion, lsRollBack)

        Try
            ' A zero liTransaccion commits the work and answers ERROR 0. Any other value rolls the
            ' work back and answers ERROR 10004.
            If liTransaccion = 0 Then
                oComando.Transaction.Commit()
                oGsql.closeConnection()
                oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oComando.Transaction.Rollback()
                oGsql.closeConnection()
                ' The status and the message are joined into DESCRIPCION without escaping. If that
                ' text contained markup, LoadXml would throw here and the catch would answer 10005
                ' instead.
                oXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + liTransaccion + lsRollBack + "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            ' Any exception thrown by Commit, Rollback or LoadXml inside the Try lands here and
            ' produces the generic code 10005.
            oXML.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>")
        End Try

        Return oXML
    End Function
    ''' <summary>
    ''' isTipoProyecto selects one of five state-change procedures. For example, "PROYPAGOF" runs
    ''' SP_CambioEstadoProyectoPagoF. For any other value no branch matches, so CommandText is not
    ''' set here.
    ''' </summary>
    Public Function cambiarEstadoProyectos(isTipoProyecto As String, isIdDiario As String, isAccionProyecto As String) As Xml.XmlDocument
        Dim lsRollBack As String
        Dim liTransaccion As String
        Dim oglobales As Globales
        Dim oXML As New Xml.XmlDocument
        Dim oXMLTemp As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oComando As SqlCommand = oGsql.crearTransaccion(liTransaccion, lsRollBack)
        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oglobales = Globales.GetInstance()

        Dim parameter As New SqlParameter
        oComando.Parameters.Clear()
        oComando.CommandType = CommandType.StoredProcedure
        If isTipoProyecto = "PROYVENTA" Then
            oComando.CommandText = "SP_CambioEstadoProyectoVenta"
        ElseIf isTipoProyecto = "PROYCOMPRA" Then
            oComando.CommandText = "SP_CambioEstadoProyectoCompra"
        ElseIf isTipoProyecto = "PROYPAGO" Then
            oComando.CommandText = "SP_CambioEstadoProyectoPago"
        ElseIf isTipoProyecto = "PROYPAGOF" Then
            oComando.CommandText = "SP_CambioEstadoProyectoPagoF"
        ElseIf isTipoProyecto = "PROYCAUSAR" Then
            oComando.CommandText = "SP_CambioEstadoProyectoCausar"
        End If

        ' All five procedures receive the same three parameters, so their signatures must stay
        ' aligned.
        parameter = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parameter.Value = Idkatios
        ' @IdDiario is declared Decimal but is given the string value, so ADO.NET converts it when
        ' the command runs. "125" becomes 125, while non-numeric text fails at execution and ends
        ' in the rollback or exception path.
        parameter = oComando.Parameters.Add("@IdDiario", SqlDbType.Decimal)
        parameter.Value = isIdDiario
        parameter = oComando.Parameters.Add("@AccionProyecto", SqlDbType.VarChar)
        parameter.Value = isAccionProyecto

        Dim lsResult As String
        Dim lsError As String

        lsResult = oGsql.sql_EjecutarProcedimientoXTransaccion(oComando, liTransaccion, lsRollBack)

        Try
            If liTransaccion = 0 Then
                oComando.Transaction.Commit()
                oGsql.closeConnection()
                oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oComando.Transaction.Rollback()
                oGsql.closeConnection()
                oXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + liTransaccion + lsRollBack + "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            oXML.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>")
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Calls SP_MigrarDatosEmpresa with the source company key and the names of the source and
    ''' target databases, using the same transactional sequence as procesarBulkCuentasMovLinea.
    ''' </summary>
    Public Function migrarDatos(isIdKatiosOrigen As String, isBDOrigen As String, isBDDestino As String) As Xml.XmlDocument
        Dim lsResult As String
        Dim liTransaccion As String
        Dim lsError As String
        Dim lsRollBack As String
        Dim oGlobales As Globales
        Dim oXML As New Xml.XmlDocument
        Dim oXMLTemp As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oComando As SqlCommand = oGsql.crearTransaccion(liTransaccion, lsRollBack)
        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oGlobales = Globales.GetInstance()

        Dim parameter As New SqlParameter

        oComando.Parameters.Clear()
        oComando.CommandType = CommandType.StoredProcedure
        ' Only these three parameters are sent; Idkatios is not passed, so the source key comes
        ' entirely from isIdKatiosOrigen.
        oComando.CommandText = "SP_MigrarDatosEmpresa"

        parameter = oComando.Parameters.Add("@KatiosOrigen", SqlDbType.VarChar)
        parameter.Value = isIdKatiosOrigen
        parameter = oComando.Parameters.Add("@BDOrigen", SqlDbType.VarChar)
        parameter.Value = isBDOrigen
        parameter = oComando.Parameters.Add("@BDDestino", SqlDbType.VarChar)
        parameter.Value = isBDDestino

        lsResult = oGsql.sql_EjecutarProcedimientoXTransaccion(oComando, liTransaccion, lsRollBack)

        Try
            If liTransaccion = 0 Then
                oComando.Transaction.Commit()
                oGsql.closeConnection()
                oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oComando.Transaction.Rollback()
                oGsql.closeConnection()
                oXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + liTransaccion + lsRollBack + "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            oXML.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>")
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Calls SP_MigrarEmpresaV2 with the source key, the target key and the target database, so
    ''' that data can be moved under a different company key.
    ''' </summary>
    Public Function migrarCambiarIdKatios(isIdKatiosOrigen As String, isKatiosDestino As String, isBDDestino As String) As Xml.XmlDocument
        Dim lsResult As String
        Dim liTransaccion As String
        Dim lsError As String
        Dim lsRollBack As String
        Dim oGlobales As Globales
        Dim oXML As New Xml.XmlDocument
        Dim oXMLTemp As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oComando As SqlCommand = oGsql.crearTransaccion(liTransaccion, lsRollBack)
        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oGlobales = Globales.GetInstance()

        Dim parameter As New SqlParameter

        oComando.Parameters.Clear()
        oComando.CommandType = CommandType.StoredProcedure
        ' The result envelope follows the same rules as migrarDatos: ERROR 0 after a commit, 10004
        ' after a rollback, and 10005 on an exception.
        oComando.CommandText = "SP_MigrarEmpresaV2"

        parameter = oComando.Parameters.Add("@KatiosOrigen", SqlDbType.VarChar)
        parameter.Value = isIdKatiosOrigen
        parameter = oComando.Parameters.Add("@KatiosDestino", SqlDbType.VarChar)
        parameter.Value = isKatiosDestino
        parameter = oComando.Parameters.Add("@BDDestino", SqlDbType.VarChar)
        parameter.Value = isBDDestino

        lsResult = oGsql.sql_EjecutarProcedimientoXTransaccion(oComando, liTransaccion, lsRollBack)

        Try
            If liTransaccion = 0 Then
                oComando.Transaction.Commit()
                oGsql.closeConnection()
                oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oComando.Transaction.Rollback()
                oGsql.closeConnection()
                oXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + liTransaccion + lsRollBack + "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            oXML.LoadXml("<RESPUESTA><ERROR>10005</ERROR><DESCRIPCION>ERROR EJECUTANDO SENTENCIA</DESCRIPCION></RESPUESTA>")
        End Try

        Return oXML
    End Function

    ''' <summary>
    ''' Runs SP_CrearYRestaurarBD without a transaction, reducing the outcome to the Boolean from
    ''' SQL_EjecutaSentencia; liError and lsError are filled but not reported.
    ''' </summary>
    Public Function migrarCrearYRestaurarBD(isBaseDatos As String, isPathBD As String) As Xml.XmlDocument
        Dim lsResult As Boolean
        Dim lsSQL As String
        Dim lsError As String
        Dim liError As Long

        Dim oXML As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()

        ' A batch that begins with a procedure name executes that procedure. Inputs X and P
        ' produce SP_CrearYRestaurarBD 'X','P', with any single quotes inside them doubled.
        lsSQL = "SP_CrearYRestaurarBD '" + Replace(isBaseDatos, "'", "''") + "','" + Replace(isPathBD, "'", "''") + "'"
        lsResult = oGsql.SQL_EjecutaSentencia(lsSQL, liError, lsError)

        ' A True result answers ERROR 0. A False result answers ERROR 10 with a fixed description,
        ' so the server's own message does not reach the caller.
        If lsResult = True Then
            oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Ejecucion exitosa</DESCRIPCION></RESPUESTA>")
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If
        Return oXML

    End Function

    ''' <summary>
    ''' Runs SP_SacarBackUpBD for the named database and path, and reports the outcome with the same
    ''' Boolean mapping as migrarCrearYRestaurarBD.
    ''' </summary>
    Public Function realizarCopiaSeguridad(isBaseDatos As String, isPathBD As String) As Xml.XmlDocument
        Dim lsResult As Boolean
        Dim lsSQL As String
        Dim lsError As String
        Dim liError As Long

        Dim oXML As New Xml.XmlDocument
        Dim appStrSQL As String
        ' Connects through the SQLSTR application setting rather than gsConexion. If that key is
        ' missing, ToString is called on Nothing and throws before any SQL runs.
        appStrSQL = System.Configuration.ConfigurationManager.AppSettings("SQLSTR").ToString
        Dim oGsql As New GSQL(appStrSQL)
        Dim oGlobales As Globales = Globales.GetInstance()

        ' The call is built the same way as in migrarCrearYRestaurarBD, so a name such as A'B is
        ' sent as 'A''B'.
        lsSQL = "SP_SacarBackUpBD '" + Replace(isBaseDatos, "'", "''") + "','" + Replace(isPathBD, "'", "''") + "'"
        lsResult = oGsql.SQL_EjecutaSentencia(lsSQL, liError, lsError)

        If lsResult = True Then
            oXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Ejecucion exitosa</DESCRIPCION></RESPUESTA>")
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If
        Return oXML

    End Function

    ''' <summary>
    ''' Returns profile types for a drop-down list: a SELECCIONE row comes first, followed by the
    ''' Nivel and Descripcion of each parameter in group 54.
    ''' </summary>
    Public Function obtenerTiposPerfil() As Xml.XmlDocument
        Dim liError As Long
        Dim lsError As String
        Dim oXML As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim parameter As New SqlParameter
        Dim oComando As SqlCommand = oGsql.crearComando(liError, lsError)

        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If

        oComando.CommandType = CommandType.Text
        ' UNION ALL keeps the SELECCIONE row at the head of the list. Nivel is cast to VARCHAR(18)
        ' so that both branches share a type with the text literal. FOR XML RAW('TPER') emits one
        ' TPER element per row.
        oComando.CommandText = " SELECT 'SELECCIONE' AS Nivel, 'SELECCIONE' AS Descripcion UNION ALL " & _
                               "SELECT CAST(tbp.Nivel AS VARCHAR(18)) AS Nivel, tbp.Descripcion FROM TBLParametros tbp WITH(NOLOCK) " & _
                               "WHERE tbp.Grupo = '54' " & _
                               "FOR XML RAW('TPER'), TYPE"

        ' Each text query in this file that ends in FOR XML ... TYPE passes True here, and each
        ' stored-procedure call passes False.
        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, liError, lsError, True)

        If liError = 0 Then
            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If

    End Function

    ''' <summary>
    ''' Calls SP_SECImportarPerfilConfPag with Idkatios, the profile name and the process id, and
    ''' returns the procedure's XML unchanged when liError is zero.
    ''' </summary>
    Public Function obtenerSECImportarPerfilConfPag(ByVal sPerfil As String, ByVal sIdProceso As String) As Xml.XmlDocument
        Dim liError As Long
        Dim lsError As String
        Dim oXML As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim parameter As New SqlParameter
        Dim oComando As SqlCommand = oGsql.crearComando(liError, lsError)

        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        ' Because these values travel as parameters, they are not quote-escaped here, unlike in
        ' the text queries.
        oComando.CommandType = CommandType.StoredProcedure
        oComando.CommandText = "SP_SECImportarPerfilConfPag"
        parameter = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parameter.Value = Idkatios
        parameter = oComando.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        parameter.Value = sPerfil
        parameter = oComando.Parameters.Add("@IdProceso", SqlDbType.VarChar)
        parameter.Value = sIdProceso
        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, liError, lsError, False)
        If liError = 0 Then
            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If
    End Function

    Public Function obtenerSECPerfilConfPagPlantillas(ByVal isIdProceso As String, isIdPagaduria As String, isTipo As String) As Xml.XmlDocument
        Dim liError As Long
        Dim lsError As String
        Dim oXML As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim parameter As New SqlParameter
        Dim oComando As SqlCommand = oGsql.crearComando(liError, lsError)

        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oComando.CommandType = CommandType.Text

        ' The comparison trims and upper-cases first, so " exportar " selects the export branch.
        If isTipo.Trim().ToUpper().Equals("EXPORTAR") Then
            ' The stored XML column is cast to XML, and nodes() yields each PLANTILLAS node under
            ' the PROCESO whose ID matches. Each node's @ID is then joined to the template table
            ' for the same process. For the XPath literal, quotes become four: an id of A'B is
            ' written as A''''B in the SQL text, which is read as A''B inside the XPath string and
            ' matches A'B.
            oComando.CommandText = " SELECT 'SELECCIONE' AS IdPlantilla, 'SELECCIONE' AS Descripcion UNION ALL " & _
                                   "SELECT tbe.IdPlantilla, tbe.Descripcion " & _
                                   " FROM ( " & _
                                   " SELECT CAST(pag.XMLPlantillasE AS XML) AS PlantillasE " & _
                                   " FROM Pagaduria pag WITH(NOLOCK) " & _
                                   " WHERE pag.IdKatios = '" & Replace(Idkatios, "'", "''") & "' AND pag.Codigo = '" & Replace(isIdPagaduria, "'", "''") & "' " & _
                                   " ) c1 CROSS APPLY c1.PlantillasE.nodes('//PROCESO[@ID=''" & Replace(isIdProceso.ToUpper(), "'", "''''") & "'']/PLANTILLAS') as T2(car) " & _
                                   " INNER JOIN TBLPlantillasE tbe WITH(NOLOCK) ON tbe.IdKatios = '" & Replace(Idkatios, "'", "''") & "' " & _
                                   " AND tbe.IdPlantilla = car.value('@ID[1]','VARCHAR(20)') AND tbe.IdProceso = '" + Replace(isIdProceso.ToUpper(), "'", "''") + "'" & _
                                   " FOR XML RAW('PROC'), TYPE "
        Else
            ' This branch mirrors the export query but uses the import column and table. The
            ' process id is upper-cased in both places, so "venta" matches the PROCESO ID "VENTA"
            ' and the IdProceso VENTA.
            oComando.CommandText = " SELECT 'SELECCIONE' AS IdPlantilla, 'SELECCIONE' AS Descripcion UNION ALL " & _
                                   "SELECT tbe.IdPlantilla, tbe.Descripcion " & _
                                   " FROM ( " & _
                                   " SELECT CAST(pag.XMLPlantillasI AS XML) AS PlantillasI " & _
                                   " FROM Pagaduria pag WITH(NOLOCK) " & _
                                   " WHERE pag.IdKatios = '" & Replace(Idkatios, "'", "''") & "' AND pag.Codigo = '" & Replace(isIdPagaduria, "'", "''") & "' " & _
                                   " ) c1 CROSS APPLY c1.PlantillasI.nodes('//PROCESO[@ID=''" & Replace(isIdProceso.ToUpper(), "'", "''''") & "'']/PLANTILLAS') as T2(car) " & _
                                   " INNER JOIN TBLPlantillasI tbe WITH(NOLOCK) ON tbe.IdKatios = '" & Replace(Idkatios, "'", "''") & "' " & _
                                   " AND tbe.IdPlantilla = car.value('@ID[1]','VARCHAR(20)') AND tbe.IdProceso = '" + Replace(isIdProceso.ToUpper(), "'", "''") + "'" & _
                                   " FOR XML RAW('PROC'), TYPE "
        End If


        ' If the pagaduría has no matching PROCESO, only the SELECCIONE row comes back.
        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, liError, lsError, True)

        If liError = 0 Then
            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If

    End Function

    ''' <summary>
    ''' Mirrors obtenerSECImportarPerfilConfPag but calls SP_SECExportarPerfilConfPag with the same
    ''' three parameters.
    ''' </summary>
    Public Function obtenerSECExportarPerfilConfPag(ByVal sPerfil As String, ByVal sIdProceso As String) As Xml.XmlDocument
        Dim liError As Long
        Dim lsError As String
        Dim oXML As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim parameter As New SqlParameter
        Dim oComando As SqlCommand = oGsql.crearComando(liError, lsError)

        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oComando.CommandType = CommandType.StoredProcedure
        oComando.CommandText = "SP_SECExportarPerfilConfPag"
        parameter = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parameter.Value = Idkatios
        parameter = oComando.Parameters.Add("@NomPerfil", SqlDbType.VarChar)
        parameter.Value = sPerfil
        parameter = oComando.Parameters.Add("@IdProceso", SqlDbType.VarChar)
        parameter.Value = sIdProceso
        ' On failure the caller receives the generic ERROR 10 envelope, and lsError is not
        ' included in it.
        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, liError, lsError, False)
        If liError = 0 Then
            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If
    End Function

    ''' <summary>
    ''' Returns a SELECCIONE row followed by each distinct IdProceso in the export or import
    ''' template table for Idkatios. The choice of table follows the same trimmed, upper-cased
    ''' "EXPORTAR" test used in obtenerSECPerfilConfPagPlantillas.
    ''' </summary>
    Public Function obtenerProcesos(isTipoProceso As String) As Xml.XmlDocument
        Dim liError As Long
        Dim lsError As String
        Dim oXML As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim parameter As New SqlParameter
        Dim oComando As SqlCommand = oGsql.crearComando(liError, lsError)

        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oComando.CommandType = CommandType.Text
        ' DISTINCT collapses processes that have several templates into one PROC element, so a
        ' process with three templates is listed once.
        If isTipoProceso.Trim().ToUpper().Equals("EXPORTAR") Then
            oComando.CommandText = " SELECT 'SELECCIONE' AS IdProceso UNION ALL SELECT DISTINCT tbl.IdProceso FROM TBLPlantillasE tbl WITH(NOLOCK) WHERE tbl.IdKatios='" & Replace(Idkatios, "'", "''") & "' FOR XML RAW('PROC'), TYPE"
        Else
            oComando.CommandText = " SELECT 'SELECCIONE' AS IdProceso UNION ALL SELECT DISTINCT tbl.IdProceso FROM TBLPlantillasI tbl WITH(NOLOCK) WHERE tbl.IdKatios='" & Replace(Idkatios, "'", "''") & "' FOR XML RAW('PROC'), TYPE"
        End If

        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, liError, lsError, True)
        If liError = 0 Then
            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If
    End Function

    ''' <summary>
    ''' Calls SP_GetOficinasAsociadas for one document type and number under Idkatios, and returns
    ''' the procedure's XML or the ERROR 10 envelope.
    ''' </summary>
    Public Function obtenerOficinasAsociadas(isTDoc As String, isNDoc As String) As Xml.XmlDocument
        Dim liError As Long
        Dim lsError As String
        Dim oXML As New Xml.XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim parameter As New SqlParameter
        Dim oComando As SqlCommand = oGsql.crearComando(liError, lsError)

        If (oComando Is Nothing) Then
            oGsql.closeConnection()
            Return Nothing
        End If
        oComando.CommandType = CommandType.StoredProcedure
        ' The command type is StoredProcedure, so CommandText holds only the procedure name and
        ' the three values are bound as parameters.
        oComando.CommandText = "SP_GetOficinasAsociadas"
        parameter = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        parameter.Value = Idkatios
        parameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
        parameter.Value = isTDoc
        parameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
        parameter.Value = isNDoc
        ' False is passed here, as in every stored-procedure read in this file.
        oXML = oGsql.sql_SeleccionRegistrosXMLExplicit(oComando, liError, lsError, False)
        If liError = 0 Then
            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
            Return oXML
        End If
    End Function

End Class
