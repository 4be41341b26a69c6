' Data-access methods for this partial class that read and write billing, payroll-source, product,
' request, process and loan-balance records, and assemble one enriched request document. Nine
' methods share one pattern: a GSQL helper built from the connection string returns a command
' bound to a transaction through crearTransaccion, stored-procedure parameters are filled, the
' call runs, and a zero Error_Number commits while anything else rolls back, with the connection
' closed on both paths. Five other methods build a FOR XML query string filtered by the shared
' gsIdKatios and return the XmlDocument produced by sql_SeleccionRegistrosXMLTrx.
' getXmlSolicitudCompleta chains class lookups and configuration reads into a single document.
' Failures reach callers in different shapes depending on the method: an empty DataSet, Nothing,
' an error string, or a RESPUESTA/ERROR XML reply.
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports IDAutomation.Windows.Forms.LinearBarcode
Imports PrisaDex
Imports System.Drawing.Imaging
Imports System.Xml.XPath
Imports PrisaDex.AutenticarEntities

Partial Public Class FRNKatios

    ''' <summary>
    ''' Runs SP_GetPagaduriaV2 for a code within a Katios id and returns its result set. When no
    ''' transaction can be opened, the caller gets a new empty DataSet. When the procedure fails,
    ''' the caller gets whatever the helper returned after the rollback. No error number or message
    ''' is passed back, so callers only ever see a DataSet.
    ''' </summary>
    Public Function getPagaduriaV2(ByVal isIdKatios As String, sCodigo As String) As DataSet
        Dim Error_Number As Long
        Dim sError As String

        Dim oFunciones As New GSQL(gsConexion)
        Dim miSQL As SqlClient.SqlCommand
        Dim dts As DataSet
        Dim sParameter As SqlClient.SqlParameter
        sParameter = New SqlClient.SqlParameter()
        dts = New DataSet()
        ' crearTransaccion hands back a command that already carries a connection and a
        ' transaction, which is why Commit and Rollback are later called on miSQL.Transaction.
        ' Nothing means it could not be created, and Error_Number and sError then hold the reason.
        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        ' The connection is still closed on this early exit so the helper does not keep it open.
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return dts
        End If

        miSQL.CommandType = CommandType.StoredProcedure

        miSQL.CommandText = "SP_GetPagaduriaV2"

        sParameter = miSQL.Parameters.Add("@Codigo", SqlDbType.VarChar)
        sParameter.Value = sCodigo

        sParameter = miSQL.Parameters.Add("@idKatios", SqlDbType.Char)
        sParameter.Value = isIdKatios

        ' The select runs inside the transaction, and the Error_Number it sets is the only thing
        ' that decides between commit and rollback below.
        dts = oFunciones.sql_SeleccionRegistrosDataSet(miSQL, Error_Number, sError)
        If Error_Number = 0 Then
            ' The transaction is ended before the connection is closed on both branches, so the
            ' command's transaction is never left pending.
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
        End If

        Return dts

    End Function

    ''' <summary>
    ''' Same transaction pattern as getPagaduriaV2, calling SP_GetVProductos. iOpcion picks the
    ''' procedure's mode, and an empty product id is passed through unchanged for the procedure to
    ''' interpret.
    ''' </summary>
    Public Function getVProductos(ByVal iOpcion As Integer, ByVal isIdKatios As String, ByVal sIdProducto As String) As DataSet
        Dim Error_Number As Long
        Dim sError As String

        Dim oFunciones As New GSQL(gsConexion)
        Dim miSQL As SqlClient.SqlCommand
        Dim dts As DataSet
        Dim sParameter As SqlClient.SqlParameter
        sParameter = New SqlClient.SqlParameter()
        dts = New DataSet()
        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return dts
        End If

        miSQL.CommandType = CommandType.StoredProcedure

        miSQL.CommandText = "SP_GetVProductos"

        sParameter = miSQL.Parameters.Add("@iOpcion", SqlDbType.VarChar)
        ' The parameter is declared VarChar, so SqlClient sends the integer as its text form; for
        ' example, 2 travels as "2".
        sParameter.Value = iOpcion

        sParameter = miSQL.Parameters.Add("@IdKatios", SqlDbType.Char)
        sParameter.Value = isIdKatios

        sParameter = miSQL.Parameters.Add("@IdProducto", SqlDbType.Char)
        sParameter.Value = sIdProducto

        dts = oFunciones.sql_SeleccionRegistrosDataSet(miSQL, Error_Number, sError)
        If Error_Number = 0 Then
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
        End If

        Return dts

    End Function


    ''' <summary>
    ''' Returns the SP_GetFacturacion result for a Katios id and a date. The optional sIdTrx
    ''' defaults to 0 and is always sent, so the procedure receives 0 when the caller gives no
    ''' transaction id.
    ''' </summary>
    Public Function getFacturacion(ByVal iOpcion As Integer, ByVal isIdKatios As String, ByVal dFecha As Date, Optional ByVal sIdTrx As Integer = 0) As DataSet
        Dim Error_Number As Long
        Dim sError As String

        Dim oFunciones As New GSQL(gsConexion)
        Dim miSQL As SqlClient.SqlCommand
        Dim dts As DataSet
        Dim sParameter As SqlClient.SqlParameter
        sParameter = New SqlClient.SqlParameter()
        dts = New DataSet()
        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return dts
        End If

        miSQL.CommandType = CommandType.StoredProcedure

        miSQL.CommandText = "SP_GetFacturacion"

        sParameter = miSQL.Parameters.Add("@iOpcion", SqlDbType.VarChar)
        sParameter.Value = iOpcion

        sParameter = miSQL.Parameters.Add("@IdKatios", SqlDbType.Char)
        sParameter.Value = isIdKatios

        sParameter = miSQL.Parameters.Add("@Fecha", SqlDbType.DateTime)
        sParameter.Value = dFecha

        sParameter = miSQL.Parameters.Add("@IdTrx", SqlDbType.Int)
        sParameter.Value = sIdTrx

        dts = oFunciones.sql_SeleccionRegistrosDataSet(miSQL, Error_Number, sError)
        If Error_Number = 0 Then
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
        End If

        Return dts

    End Function

    ''' <summary>
    ''' Saves an invoice header and its detail rows in one SP_ADDFacturacion call inside a
    ''' transaction. It returns an empty string on success, the helper's error message on failure,
    ''' and Nothing when no transaction could be opened. Callers therefore test the result for
    ''' emptiness rather than for Nothing alone.
    ''' </summary>
    Public Function addFacturacion(ByVal iOpcion As Integer, ByVal idKatios As String, ByVal idTRX As Integer, ByVal Memo As String, ByVal TDoc As String, ByVal NDoc As String, ByVal VR_Neto As Decimal, ByVal VR_Bruto As Decimal, ByVal VRImpuestos As Decimal, ByVal No_Items As Integer, ByVal Fecha As Date, ByVal TDocUsuario As String, ByVal NDocUsuario As String, dtDatosDetalle As DataTable) As String
        Dim Error_Number As Long
        Dim sError As String
        Dim SQL As String
        Dim xmlDoc As New XmlDocument
        Dim xmlDocEntrada As New XmlDocument

        Dim oFunciones As New GSQL(gsConexion)
        Dim ogFrn As Globales = Globales.GetInstance()
        Dim miSQL As SqlClient.SqlCommand
        Dim oDataset As Data.DataSet
        Dim oParameter As SqlClient.SqlParameter
        Dim sCadena As String

        oParameter = New SqlClient.SqlParameter

        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return Nothing
        End If

        miSQL.CommandType = CommandType.StoredProcedure

        miSQL.CommandText = "SP_ADDFacturacion"

        oParameter = miSQL.Parameters.Add("@iOpcion", SqlDbType.Int)
        oParameter.Value = iOpcion

        oParameter = miSQL.Parameters.Add("@idKatios", SqlDbType.Char)
        oParameter.Value = idKatios

        oParameter = miSQL.Parameters.Add("@idTRX", SqlDbType.Char)
        oParameter.Value = idTRX

        oParameter = miSQL.Parameters.Add("@Memo", SqlDbType.VarChar)
        oParameter.Value = Memo

        oParameter = miSQL.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParameter.Value = TDoc

        oParameter = miSQL.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParameter.Value = NDoc

        oParameter = miSQL.Parameters.Add("@VR_Neto", SqlDbType.Decimal)
        oParameter.Value = VR_Neto

        oParameter = miSQL.Parameters.Add("@VR_Bruto", SqlDbType.Decimal)
        oParameter.Value = VR_Bruto

        oParameter = miSQL.Parameters.Add("@VRImpuestos", SqlDbType.Decimal)
        oParameter.Value = VRImpuestos

        oParameter = miSQL.Parameters.Add("@No_Items", SqlDbType.Int)
        oParameter.Value = No_Items

        oParameter = miSQL.Parameters.Add("@Fecha", SqlDbType.DateTime)
        oParameter.Value = Fecha

        oParameter = miSQL.Parameters.Add("@TDocUsuario", SqlDbType.VarChar)
        oParameter.Value = TDocUsuario

        oParameter = miSQL.Parameters.Add("@NDocUsuario", SqlDbType.VarChar)
        oParameter.Value = NDocUsuario

        ' AddWithValue with a DataTable makes SqlClient send it as a table-valued parameter. The
        ' columns of dtDatosDetalle must match, in order and type, the table type the procedure
        ' declares for @dtDatosDetalle.
        miSQL.Parameters.AddWithValue("@dtDatosDetalle", dtDatosDetalle)

        ' sql_EjecutarProcedimientoXTransaccion runs the procedure inside the open transaction.
        ' Its string result lands in sCadena, but success is judged only by Error_Number.
        sCadena = oFunciones.sql_EjecutarProcedimientoXTransaccion(miSQL, Error_Number, sError)

        If Error_Number = 0 Then
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            ' An empty string is the success signal for this method.
            Return ""
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & Error_Number & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            ' Only the message text goes back to the caller; the numeric Error_Number is not part
            ' of the return value.
            Return sError
        End If

    End Function

    ''' <summary>
    ''' Sends a company's legal representatives, identified by IdKatios, TDoc and NDoc, to
    ''' SP_AddRepLegal in one transaction. The result is a RESPUESTA document with ERROR 0 on
    ''' success, or ERROR 10004 with details on failure. When no transaction could be opened, the
    ''' result is Nothing.
    ''' </summary>
    Public Function empresa_AddRepLegal2(ByVal IdKatios As String, ByVal NDoc As String, ByVal TDoc As String, dtRepresentantes As DataTable) As XmlDocument
        Dim sCadena As String
        Dim Error_Number As Long
        Dim sError As String
        Dim SQL As String
        Dim xmlDoc As New XmlDocument
        Dim xmlDocEntrada As New XmlDocument

        Dim oFunciones As New GSQL(gsConexion)
        Dim ogFrn As Globales = Globales.GetInstance()
        Dim miSQL As SqlClient.SqlCommand
        Dim oDataset As Data.DataSet
        Dim oParameter As SqlClient.SqlParameter

        oParameter = New SqlClient.SqlParameter

        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return Nothing
        End If

        miSQL.CommandType = CommandType.StoredProcedure

        miSQL.CommandText = "SP_AddRepLegal"

        oParameter = miSQL.Parameters.Add("@IdKatios", SqlDbType.Char)
        oParameter.Value = IdKatios

        oParameter = miSQL.Parameters.Add("@Tdoc", SqlDbType.VarChar)
        oParameter.Value = TDoc

        oParameter = miSQL.Parameters.Add("@Ndoc", SqlDbType.VarChar)
        oParameter.Value = NDoc

        ' The DataTable becomes a table-valued parameter, so dtRepresentantes must have the column
        ' layout of the procedure's representative table type.
        miSQL.Parameters.AddWithValue("@dtTypeRepresentanteLegal", dtRepresentantes)

        sCadena = oFunciones.sql_EjecutarProcedimientoXTransaccion(miSQL, Error_Number, sError)

        If Error_Number = 0 Then
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlDoc
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
            ' DESCRIPCION joins the number and the escaped message with no separator. For example,
            ' Error_Number 547 with sError "a<b" gives "547a&lt;b". Escape keeps any markup
            ' characters in the message from breaking LoadXml.
            xmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & Error_Number & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return xmlDoc
        End If
    End Function

    ''' <summary>
    ''' Same flow and reply format as empresa_AddRepLegal2, but it sends statute and reform rows to
    ''' SP_AddEstatutosYReformas. Despite its prefix, dsEstYRef is a single DataTable.
    ''' </summary>
    Public Function empresa_AddEstatutosYReformas(ByVal IdKatios As String, ByVal NDoc As String, ByVal TDoc As String, dsEstYRef As DataTable) As XmlDocument
        Dim sCadena As String
        Dim Error_Number As Long
        Dim sError As String
        Dim SQL As String
        Dim xmlDoc As New XmlDocument
        Dim xmlDocEntrada As New XmlDocument

        Dim oFunciones As New GSQL(gsConexion)
        Dim ogFrn As Globales = Globales.GetInstance()
        Dim miSQL As SqlClient.SqlCommand
        Dim oDataset As Data.DataSet
        Dim oParameter As SqlClient.SqlParameter

        oParameter = New SqlClient.SqlParameter

        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return Nothing
        End If

        miSQL.CommandType = CommandType.StoredProcedure

        miSQL.CommandText = "SP_AddEstatutosYReformas"

        oParameter = miSQL.Parameters.Add("@IdKatios", SqlDbType.Char)
        oParameter.Value = IdKatios

        oParameter = miSQL.Parameters.Add("@Tdoc", SqlDbType.VarChar)
        oParameter.Value = TDoc

        oParameter = miSQL.Parameters.Add("@Ndoc", SqlDbType.VarChar)
        oParameter.Value = NDoc

        ' Sent as a table-valued parameter, so the columns of dsEstYRef must match the procedure's
        ' table type.
        miSQL.Parameters.AddWithValue("@dtTypeTEstatutosReformasPJ", dsEstYRef)

        sCadena = oFunciones.sql_EjecutarProcedimientoXTransaccion(miSQL, Error_Number, sError)

        If Error_Number = 0 Then
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xmlDoc
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & Error_Number & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return xmlDoc
        End If
    End Function


    ''' <summary>
    ''' Returns TDetalleProcesos rows for the current gsIdKatios whose FechaHoraIni falls within the
    ''' range, bounds included because of BETWEEN, and whose SubEstado is in the comma-separated
    ''' list sCadena. The result comes back as FOR XML AUTO elements named after the table.
    ''' </summary>
    Public Function getTDetalleProcesos(ByVal DTFechaIni As DateTime, ByVal DTFechaFinal As DateTime, ByVal sCadena As String) As XmlDocument
        Dim iError As Long
        Dim sError As String
        Dim sSQL As String
        Dim xmlDoc As New XmlDocument
        Dim response As XmlDocument
        Dim oFunciones As New GSQL(gsConexion)
        Dim sDatoAdicional As String = String.Empty

        ' The list is split on the server by the SPLIT function; for example, sCadena "A,B" yields
        ' the values A and B for the IN test. Single quotes in sCadena are doubled so the literal
        ' stays closed. Both dates are embedded as 24-hour yyyy-MM-dd HH:mm:ss text.
        sSQL = "select * from TDetalleProcesos  where FechaHoraIni BETWEEN '" & DTFechaIni.ToString("yyyy-MM-dd HH:mm:ss") & "' and '" & DTFechaFinal.ToString("yyyy-MM-dd HH:mm:ss") & "' and IDKatios ='" + gsIdKatios + "' AND SubEstado in(select value from SPLIT(',', '" & Replace(sCadena, "'", "''") & "')) for xml auto, type "
        ' The final SQL text is written to the trace singleton before it runs, so the logged query
        ' is exactly the one executed.
        Trace.we7Trace.GetInstance.escribir(0, "Consulta realizada", sSQL)
        ' iError is filled by the helper but not checked here, so callers receive whatever
        ' document the helper returns, even on failure.
        response = oFunciones.sql_SeleccionRegistrosXMLTrx(sSQL, iError, sDatoAdicional)

        Return response

    End Function


    ''' <summary>
    ''' With no id, returns every SolicitudesxFondo row for gsIdKatios. With an id, it also filters
    ''' on IdSolicitud cast to int, compared against the quoted id. SQL Server converts that text to
    ''' int, so "007" and "7" match the same request. A non-numeric id makes the conversion fail on
    ''' the server.
    ''' </summary>
    Public Function getSolicitudes(Optional ByVal sIDSolicitud As String = "") As XmlDocument
        Dim iError As Long
        Dim sError As String
        Dim sSQL As String
        Dim xmlDoc As New XmlDocument
        Dim response As XmlDocument
        Dim oFunciones As New GSQL(gsConexion)
        Dim sDatoAdicional As String = String.Empty

        If sIDSolicitud <> "" Then
            sSQL = "select * from SolicitudesxFondo where cast(IdSolicitud as int) ='" & Replace(sIDSolicitud, "'", "''") & "' and IdKatios ='" + gsIdKatios + "' FOR XML AUTO,TYPE "
        Else
            sSQL = "select * from SolicitudesxFondo where IdKatios ='" + gsIdKatios + "' FOR XML AUTO,TYPE "
        End If

        response = oFunciones.sql_SeleccionRegistrosXMLTrx(sSQL, iError, sDatoAdicional)

        Return response

    End Function

    ''' <summary>
    ''' Runs SP_GetEstadosSolicitud in the standard transaction pattern. Unlike the query methods,
    ''' it takes the Katios id as an argument instead of reading gsIdKatios. iTipoEjecucion selects
    ''' the procedure's mode.
    ''' </summary>
    Public Function GetEstadosSolicitud(iTipoEjecucion As Integer, sIdSolicitud As String, sIdKatios As String) As DataSet
        Dim Error_Number As Long
        Dim sError As String

        Dim oFunciones As New GSQL(gsConexion)
        Dim miSQL As SqlClient.SqlCommand
        Dim dts As DataSet
        Dim sParameter As SqlClient.SqlParameter
        sParameter = New SqlClient.SqlParameter()
        dts = New DataSet()
        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return dts
        End If

        miSQL.CommandType = CommandType.StoredProcedure

        miSQL.CommandText = "SP_GetEstadosSolicitud"

        sParameter = miSQL.Parameters.Add("@TipoEjecucion", SqlDbType.Int)
        sParameter.Value = iTipoEjecucion

        sParameter = miSQL.Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
        sParameter.Value = sIdSolicitud
        sParameter = miSQL.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        sParameter.Value = sIdKatios

        dts = oFunciones.sql_SeleccionRegistrosDataSet(miSQL, Error_Number, sError)
        If Error_Number = 0 Then
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
        End If

        Return dts

    End Function

    ''' <summary>
    ''' Builds its helper from Me.Conexion and uses crearComando instead of crearTransaccion, so
    ''' there is no commit or rollback step. When the command cannot be created, it returns a new
    ''' empty DataSet; any procedure error is not reported to the caller.
    ''' </summary>
    Public Function GetDataXEstados(ByVal iTipoEjecucion As Integer, ByVal idKatios As String, ByVal sEstado As String) As DataSet
        Dim Error_Number As Long
        Dim sError As String

        Dim oFunciones As New GSQL(Me.Conexion)
        Dim miSQL As SqlClient.SqlCommand
        Dim miParametro As SqlClient.SqlParameter
        Dim dtsRespuesta As DataSet
        sError = ""

        miSQL = oFunciones.crearComando(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return New DataSet()
        End If
        miSQL.CommandType = CommandType.StoredProcedure
        miSQL.CommandText = "SP_GetDataXEstados"

        miParametro = miSQL.Parameters.Add("@TipoEjecucion", SqlDbType.VarChar)
        ' TipoEjecucion is declared VarChar, so the integer is sent as its text form.
        miParametro.Value = iTipoEjecucion

        miParametro = miSQL.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        miParametro.Value = idKatios

        miParametro = miSQL.Parameters.Add("@Estado", SqlDbType.VarChar)
        miParametro.Value = sEstado

        dtsRespuesta = oFunciones.sql_SeleccionRegistrosDataSet(miSQL, Error_Number, sError)

        ' With no transaction to end, the connection is closed right after the read, whether or
        ' not the read succeeded.
        oFunciones.closeConnection()

        Return dtsRespuesta
    End Function

    ''' <summary>
    ''' Returns the process permissions for one user. The user is found in UsuariosSistema by NDoc
    ''' and TDoc within gsIdKatios and joined to SECProcesosXPerfil on the profile name in
    ''' PERProcesos and the same IdKatios. Only SXP columns are selected, so FOR XML AUTO produces
    ''' elements named SXP.
    ''' </summary>
    Public Function getProcesosxUsuario(ByVal sNDoc As String, ByVal sTDoc As String) As XmlDocument
        Dim iError As Long
        Dim sError As String
        Dim sSQL As String
        Dim xmlDoc As New XmlDocument
        Dim response As XmlDocument
        Dim oFunciones As New GSQL(gsConexion)
        Dim sDatoAdicional As String = String.Empty


        ' Quotes in the user's document number and type are doubled before being embedded in the
        ' string literals.
        sSQL = " SELECT SXP.* FROM UsuariosSistema US INNER JOIN SECProcesosXPerfil SXP ON SXP.NomPerfil = US.PERProcesos AND SXP.IdKatios = US.idKatios " & _
                " WHERE US.idKatios ='" + gsIdKatios + "' AND US.NDoc ='" & Replace(sNDoc, "'", "''") & "' AND US.TDoc ='" & Replace(sTDoc, "'", "''") & "' " & _
                " FOR XML AUTO, TYPE "

        response = oFunciones.sql_SeleccionRegistrosXMLTrx(sSQL, iError, sDatoAdicional)

        Return response

    End Function

    ''' <summary>
    ''' Inserts or updates a code of type "DIST" for the current gsIdKatios through SP_IUSECCodigos,
    ''' with a name, property, memo, exceptions and four condition/description pairs. On success it
    ''' returns a RESPUESTA document with ERROR 0. On failure, or when no transaction could be
    ''' opened, it returns the XmlDocument never loaded, which has no DocumentElement. Callers must
    ''' check for that.
    ''' </summary>
    Private Function add_distmemolma(ByVal Codigo As String, ByVal Nombre As String, ByVal Inmueble As String, ByVal Condicion1 As String,
    ByVal Descripcion1 As String, ByVal Condicion2 As String, ByVal Descripcion2 As String, ByVal Condicion3 As String, ByVal Descripcion3 As String,
    ByVal Condicion4 As String, ByVal Descripcion4 As String, ByVal Excepciones As String, ByVal Memorando As String) As XmlDocument

        Dim Error_Number As Long
        Dim sError As String
        Dim sSQL As String
        Dim xmlDoc As New XmlDocument
        Dim response As XmlDocument
        Dim oFunciones As New GSQL(gsConexion)
        Dim sDatoAdicional As String = String.Empty
        Dim miSQL As SqlClient.SqlCommand
        Dim miParameter As SqlClient.SqlParameter
        miParameter = New SqlClient.SqlParameter

        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return xmlDoc
        End If

        miSQL.CommandType = CommandType.StoredProcedure
        miSQL.CommandText = "SP_IUSECCodigos"

        miParameter = miSQL.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        miParameter.Value = gsIdKatios

        miParameter = miSQL.Parameters.Add("@Codigo", SqlDbType.VarChar)
        miParameter.Value = Codigo

        miParameter = miSQL.Parameters.Add("@Nombre", SqlDbType.VarChar)
        miParameter.Value = Nombre

        miParameter = miSQL.Parameters.Add("@Tipo", SqlDbType.VarChar)
        ' The type is fixed here, so every code written through this method is stored as "DIST".
        miParameter.Value = "DIST"

        miParameter = miSQL.Parameters.Add("@Memorando", SqlDbType.VarChar)
        miParameter.Value = Memorando

        miParameter = miSQL.Parameters.Add("@Inmueble", SqlDbType.VarChar)
        miParameter.Value = Inmueble

        miParameter = miSQL.Parameters.Add("@Condicion1", SqlDbType.VarChar)
        miParameter.Value = Condicion1

        miParameter = miSQL.Parameters.Add("@Descripcion1", SqlDbType.VarChar)
        miParameter.Value = Descripcion1

        miParameter = miSQL.Parameters.Add("@Condicion2", SqlDbType.VarChar)
        miParameter.Value = Condicion2

        miParameter = miSQL.Parameters.Add("@Descripcion2", SqlDbType.VarChar)
        miParameter.Value = Descripcion2

        miParameter = miSQL.Parameters.Add("@Condicion3", SqlDbType.VarChar)
        miParameter.Value = Condicion3

        miParameter = miSQL.Parameters.Add("@Descripcion3", SqlDbType.VarChar)
        miParameter.Value = Descripcion3

        miParameter = miSQL.Parameters.Add("@Condicion4", SqlDbType.VarChar)
        miParameter.Value = Condicion4

        miParameter = miSQL.Parameters.Add("@Descripcion4", SqlDbType.VarChar)
        miParameter.Value = Descripcion4

        miParameter = miSQL.Parameters.Add("@Excepciones", SqlDbType.VarChar)
        miParameter.Value = Excepciones

        sSQL = oFunciones.sql_EjecutarProcedimientoXTransaccion(miSQL, Error_Number, sError)
        If Error_Number = 0 Then
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
            xmlDoc.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>OK</DESCRIPCION><NODESCRIPCION>OK:0</NODESCRIPCION></RESPUESTA>")
        Else
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
        End If
        ' On the rollback path xmlDoc was never loaded, so an empty document is returned.
        Return xmlDoc

    End Function

    ''' <summary>
    ''' Loads a request through empresa_SolicitudID and returns it unchanged if it is an error
    ''' reply. Otherwise it expands the Solidarios and VerificacionT attributes into child elements
    ''' and adds the request's persons. It then appends Site, Carpeta and FREP nodes and an ORIGEN
    ''' block describing the company, its legal representative, the optional commercial contact and
    ''' the active user. The result is returned as a freshly parsed copy.
    ''' </summary>
    Public Function getXmlSolicitudCompleta(ByVal isSolicitud As String, ByVal isIdkatios As String, ByVal isUsuarioActivo As String, Optional ByVal sTipoEntidad As String = "") As XmlDocument

        Dim sCadena As String
        Dim response As XmlDocument = New XmlDocument
        response = Me.empresa_SolicitudID(isSolicitud, sTipoEntidad)

        Dim Errorxmldoc As Integer

        ' Errorxmldoc becomes 1 only when a RESPUESTA node exists and RESPUESTA/ERROR resolves
        ' from the document root, which is the shape of an error reply. An ordinary request
        ' document gives 0.
        If response.DocumentElement.SelectSingleNode("//RESPUESTA") Is Nothing OrElse IsNothing(response.SelectSingleNode("RESPUESTA/ERROR")) Then
            Errorxmldoc = 0
        Else
            Errorxmldoc = 1
        End If
        ' The Integer is used as a condition, so 1 counts as True and returns the error reply as
        ' is.
        If Errorxmldoc Then
            Return response
        End If

        Dim oPersonaxsol As New XmlDocument
        Dim XmlSolidarios As New XmlDocument
        Dim XmlVerificacion As New XmlDocument
        Dim xmlcomercial As New XmlDocument
        ' ---------------------------CAPTURE EN EL NODO VERIFICACION
        oPersonaxsol.LoadXml("<Personas>" & Me.empresa_get_PersonaxSol(isSolicitud, isIdkatios).OuterXml & "</Personas>")
        ' The persons XML and the Solidarios attribute are each wrapped in their own root element
        ' because they may hold several sibling elements. The Solidarios attribute must be
        ' present, since GetNamedItem returns Nothing when it is missing.
        XmlSolidarios.LoadXml("<XMLSolidarios>" & response.DocumentElement.Attributes.GetNamedItem("Solidarios").Value & "</XMLSolidarios>")
        ' VerificacionT is loaded without wrapping, so its value must already be a complete XML
        ' document with one root.
        XmlVerificacion.LoadXml(response.DocumentElement.Attributes.GetNamedItem("VerificacionT").Value)

        ' Nodes from another XmlDocument cannot be appended directly, so each one is imported as a
        ' deep copy before AppendChild.
        response.DocumentElement.AppendChild(response.ImportNode(XmlSolidarios.DocumentElement.CloneNode(True), True))
        response.DocumentElement.AppendChild(response.ImportNode(oPersonaxsol.DocumentElement.CloneNode(True), True))
        response.DocumentElement.AppendChild(response.ImportNode(XmlVerificacion.DocumentElement.CloneNode(True), True))


        Dim oNodoAux As XmlNode
        'Crear Nodo Site
        oNodoAux = response.CreateElement("Site")
        ' Site is always added with empty text.
        oNodoAux.InnerText = ""
        response.DocumentElement.AppendChild(oNodoAux)

        'Crear Nodo Carpeta
        oNodoAux = response.CreateElement("Carpeta")
        ' Carpeta carries the Katios id passed in.
        oNodoAux.InnerText = isIdkatios
        response.DocumentElement.AppendChild(oNodoAux)

        'Crear Nodo FREP
        oNodoAux = response.CreateElement("FREP")
        ' FREP stamps the local time at which the document was built. The "/" separators in the
        ' format follow the current culture's date separator.
        oNodoAux.InnerText = Format(Now(), "yyyy/MM/dd HH:mmm:ss")
        response.DocumentElement.AppendChild(oNodoAux)

        Dim responseLogin As New XmlDocument
        Dim sRepLegal As String = String.Empty
        Dim sEmpresa As String = String.Empty
        ' The first child of the configuration reply carries the IURepresentante and IUEmpresa
        ' attributes, which give the document numbers of the legal representative and the company.
        ' Either one stays empty when its attribute is missing.
        responseLogin = Me.empresa_Configuracionv2()
        Dim sDatosEmpresa As String = String.Empty

        ' This requires the configuration reply to have at least one child node under its root.
        If Not responseLogin.DocumentElement.ChildNodes(0).Attributes.Item("IURepresentante") Is Nothing Then
            sRepLegal = Trim(responseLogin.DocumentElement.ChildNodes(0).Attributes.Item("IURepresentante").InnerText)
        End If

        If Not responseLogin.DocumentElement.ChildNodes(0).Attributes.Item("IUEmpresa") Is Nothing Then
            sEmpresa = Trim(responseLogin.DocumentElement.ChildNodes(0).Attributes.Item("IUEmpresa").InnerText)
        End If

        Dim oRepresentanteLegal As PNatural = New PNatural
        Dim oEmpresa As PJuridica = New PJuridica

        sDatosEmpresa = ""
        'DATOS DE LA EMPRESA
        oEmpresa = Me.empresa_getPersonaJGeneral("3-" & sEmpresa, isIdkatios)
        ' Person lookups take a "type-document" key. The company is fetched with "3-" and the
        ' juridical-person lookup, while the representative and active user use "1-" and the
        ' natural-person lookup.
        sDatosEmpresa = sDatosEmpresa & "<ORIGEN>"

        sDatosEmpresa = sDatosEmpresa & "<Empresa>"
        sDatosEmpresa = sDatosEmpresa & "<IdUsuario>" & isIdkatios & "</IdUsuario>"

        ' Only Nombre is escaped. The other values are inserted raw, so they must not contain XML
        ' markup characters or the LoadXml at the end rejects the string.
        sDatosEmpresa = sDatosEmpresa & "<Nombre>" & System.Security.SecurityElement.Escape(Trim(oEmpresa.Nombre)) & "</Nombre>"
        sDatosEmpresa = sDatosEmpresa & "<Documento>" & Trim(sEmpresa) & "</Documento>"
        sDatosEmpresa = sDatosEmpresa & "<DocTipo>" & Trim(oEmpresa.TipoDoc) & "</DocTipo>"
        sDatosEmpresa = sDatosEmpresa & "<DocCiudad>" & Trim(oEmpresa.DDocDane) & "</DocCiudad>"
        sDatosEmpresa = sDatosEmpresa & "<CELULAR>" & Trim(oEmpresa.Celular) & "</CELULAR>"
        sDatosEmpresa = sDatosEmpresa & "</Empresa>"

        'DATOS DEL REPRESENTANTE LEGAL ENCARGADO
        oRepresentanteLegal = Me.empresa_getPersonaNGeneral("1-" & sRepLegal, isIdkatios)


        ' The representative block repeats the company block's layout, using the configured
        ' document number as both IdUsuario and Documento.
        sDatosEmpresa = sDatosEmpresa & "<Representante>"

        sDatosEmpresa = sDatosEmpresa & "<IdUsuario>" & sRepLegal & "</IdUsuario>"

        sDatosEmpresa = sDatosEmpresa & "<Nombre>" & System.Security.SecurityElement.Escape(Trim(oRepresentanteLegal.Nombre)) & "</Nombre>"
        sDatosEmpresa = sDatosEmpresa & "<Documento>" & Trim(sRepLegal) & "</Documento>"
        sDatosEmpresa = sDatosEmpresa & "<DocTipo>" & Trim(oRepresentanteLegal.TipoDoc) & "</DocTipo>"
        sDatosEmpresa = sDatosEmpresa & "<DocCiudad>" & Trim(oRepresentanteLegal.DDocDane) & "</DocCiudad>"
        sDatosEmpresa = sDatosEmpresa & "<CELULAR>" & Trim(oRepresentanteLegal.Celular) & "</CELULAR>"
        sDatosEmpresa = sDatosEmpresa & "</Representante>"
        Dim sComercial As String
        ' Errorxmldoc is reused here as a flag meaning the request has a non-empty Comercial
        ' attribute. When the attribute is absent or empty, no Comercial block is written.
        If response.DocumentElement.Attributes.GetNamedItem("Comercial") Is Nothing OrElse response.DocumentElement.Attributes.GetNamedItem("Comercial").Value = String.Empty Then
            Errorxmldoc = 0
        Else
            Errorxmldoc = 1
        End If
        If Errorxmldoc Then
            sComercial = response.DocumentElement.Attributes.GetNamedItem("Comercial").Value

            ' Comercial holds a "type-document" key, for example "3-900123" or "1-52000". A first
            ' part starting with "3" selects the juridical lookup, anything else the natural one.
            ' The part after the hyphen becomes IdUsuario and Documento, so a value without a
            ' hyphen cannot be indexed.
            If Not sComercial.Split("-")(0).ToString.StartsWith("3") Then
                Dim oComercial As PNatural = New PNatural

                oComercial = Me.empresa_getPersonaNGeneral(sComercial, isIdkatios)

                sDatosEmpresa = sDatosEmpresa & "<Comercial>"

                sDatosEmpresa = sDatosEmpresa & "<IdUsuario>" & sComercial.Split("-").GetValue(1) & "</IdUsuario>"

                sDatosEmpresa = sDatosEmpresa & "<Nombre>" & System.Security.SecurityElement.Escape(Trim(oComercial.Nombre)) & "</Nombre>"
                sDatosEmpresa = sDatosEmpresa & "<Documento>" & Trim(sComercial.Split("-").GetValue(1)) & "</Documento>"
                sDatosEmpresa = sDatosEmpresa & "<DocTipo>" & Trim(oComercial.TipoDoc) & "</DocTipo>"
                sDatosEmpresa = sDatosEmpresa & "<DocCiudad>" & Trim(oComercial.DDocDane) & "</DocCiudad>"
                sDatosEmpresa = sDatosEmpresa & "<CELULAR>" & Trim(oComercial.Celular) & "</CELULAR>"
                sDatosEmpresa = sDatosEmpresa & "</Comercial>"

            Else
                Dim oComercial As PJuridica = New PJuridica

                oComercial = Me.empresa_getPersonaJGeneral(sComercial, isIdkatios)

                sDatosEmpresa = sDatosEmpresa & "<Comercial>"


                sDatosEmpresa = sDatosEmpresa & "<IdUsuario>" & sComercial.Split("-").GetValue(1) & "</IdUsuario>"

                sDatosEmpresa = sDatosEmpresa & "<Nombre>" & System.Security.SecurityElement.Escape(Trim(oComercial.Nombre)) & "</Nombre>"
                sDatosEmpresa = sDatosEmpresa & "<Documento>" & Trim(sComercial.Split("-").GetValue(1)) & "</Documento>"
                sDatosEmpresa = sDatosEmpresa & "<DocTipo>" & Trim(oComercial.TipoDoc) & "</DocTipo>"
                sDatosEmpresa = sDatosEmpresa & "<DocCiudad>" & Trim(oComercial.DDocDane) & "</DocCiudad>"
                sDatosEmpresa = sDatosEmpresa & "<CELULAR>" & Trim(oComercial.Celular) & "</CELULAR>"
                sDatosEmpresa = sDatosEmpresa & "</Comercial>"

            End If
        End If

        ' The active user is always looked up as a natural person under the "1-" prefix.
        Dim ogeneralUsuarioActivo As PNatural = New PNatural

        ogeneralUsuarioActivo = Me.empresa_getPersonaNGeneral("1-" & isUsuarioActivo, isIdkatios)

        sDatosEmpresa = sDatosEmpresa & "<UActivo>"

        sDatosEmpresa = sDatosEmpresa & "<IdUsuario>" & isUsuarioActivo & "</IdUsuario>"

        sDatosEmpresa = sDatosEmpresa & "<Nombre>" & System.Security.SecurityElement.Escape(Trim(ogeneralUsuarioActivo.Nombre)) & "</Nombre>"
        sDatosEmpresa = sDatosEmpresa & "<Documento>" & Trim(isUsuarioActivo) & "</Documento>"
        sDatosEmpresa = sDatosEmpresa & "<DocTipo>" & Trim(ogeneralUsuarioActivo.TipoDoc) & "</DocTipo>"
        sDatosEmpresa = sDatosEmpresa & "<DocCiudad>" & Trim(ogeneralUsuarioActivo.DDocDane) & "</DocCiudad>"
        sDatosEmpresa = sDatosEmpresa & "<CELULAR>" & Trim(ogeneralUsuarioActivo.Celular) & "</CELULAR>"
        sDatosEmpresa = sDatosEmpresa & "</UActivo>"

        sDatosEmpresa = sDatosEmpresa & "</ORIGEN>"

        ' The assembled string must be well-formed XML with ORIGEN as its single root before it is
        ' imported into the response.
        xmlcomercial.LoadXml(sDatosEmpresa)
        response.DocumentElement.AppendChild(response.ImportNode(xmlcomercial.DocumentElement.CloneNode(True), True))

        Dim ResponseAux As New XmlDocument

        ' Serializing the response and reparsing it hands the caller a new document that is
        ' separate from the nodes built and imported above.
        ResponseAux.LoadXml(response.InnerXml)
        Return ResponseAux
    End Function


    ''' <summary>
    ''' Lists each distinct concepto in SALDOSCONCEPTOSXMES for the current gsIdKatios, returned as
    ''' FOR XML AUTO elements named after the table.
    ''' </summary>
    Public Function getConceptosDistincReportePRSTMS() As XmlDocument
        Dim iError As Long
        Dim sError As String
        Dim sSQL As String
        Dim xmlDoc As New XmlDocument
        Dim response As XmlDocument
        Dim oFunciones As New GSQL(gsConexion)
        Dim sDatoAdicional As String = String.Empty


        sSQL = "select distinct(concepto) from SALDOSCONCEPTOSXMES WHERE IDKATIOS='" + gsIdKatios + "' FOR XML AUTO,TYPE"

        response = oFunciones.sql_SeleccionRegistrosXMLTrx(sSQL, iError, sDatoAdicional)

        Return response

    End Function

    ''' <summary>
    ''' Returns the monthly balances of one loan within gsIdKatios, after doubling quotes in the
    ''' loan id. FECHA is built with + on Ano and Mes, which joins them with a hyphen only while
    ''' both columns are character types.
    ''' </summary>
    Public Function getReportePrstmsByNo(ByVal sIDPrestamo As String) As XmlDocument
        Dim iError As Long
        Dim sError As String
        Dim sSQL As String
        Dim xmlDoc As New XmlDocument
        Dim response As XmlDocument
        Dim oFunciones As New GSQL(gsConexion)
        Dim sDatoAdicional As String = String.Empty

        sSQL = "SELECT IdPrestamo, Ano + '-' + Mes AS FECHA, Valor " &
                " FROM SALDOSCONCEPTOSXMES WHERE IdPrestamo ='" & Replace(sIDPrestamo, "'", "''") & "' AND IdKatios ='" & gsIdKatios & "' FOR XML AUTO,TYPE"

        response = oFunciones.sql_SeleccionRegistrosXMLTrx(sSQL, iError, sDatoAdicional)

        Return response

    End Function

    ''' <summary>
    ''' Runs SP_GETREPORTEPRSTMS for a date range and concept within gsIdKatios and returns its XML
    ''' result. On a procedure error it rolls back and replaces the document's contents with a
    ''' RESPUESTA 10004 reply. When no transaction could be opened, it returns Nothing.
    ''' </summary>
    Public Function getConceptosReportePRSTMS(ByVal dDateI As Date, dDateF As Date, sConcepto As String, ByVal sIDPrestamo As String) As XmlDocument
        Dim Error_Number As Long
        Dim sError As String = ""
        Dim SQL As String
        Dim xmlDoc As New XmlDocument
        Dim xmlDocEntrada As New XmlDocument

        Dim oFunciones As New GSQL(gsConexion)
        Dim ogFrn As Globales = Globales.GetInstance()
        Dim miSQL As SqlClient.SqlCommand
        Dim oDataset As Data.DataSet
        Dim oParameter As SqlClient.SqlParameter


        oParameter = New SqlClient.SqlParameter

        miSQL = oFunciones.crearTransaccion(Error_Number, sError)
        If miSQL Is Nothing Then
            oFunciones.closeConnection()
            Return Nothing
        End If
        ' Any parameters already on the command returned by crearTransaccion are cleared, so only
        ' the four added below are sent.
        miSQL.Parameters.Clear()
        miSQL.CommandType = CommandType.StoredProcedure
        miSQL.CommandText = "SP_GETREPORTEPRSTMS"

        ' SqlDbType.Date carries only the date part, so any time of day in dDateI or dDateF is
        ' dropped before the procedure sees the range.
        oParameter = miSQL.Parameters.Add("@FECHAI", SqlDbType.Date)
        oParameter.Value = dDateI

        oParameter = miSQL.Parameters.Add("@FECHAF", SqlDbType.Date)
        oParameter.Value = dDateF

        oParameter = miSQL.Parameters.Add("@CONCEPTO", SqlDbType.VarChar)
        oParameter.Value = sConcepto

        oParameter = miSQL.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParameter.Value = gsIdKatios

        xmlDocEntrada = oFunciones.sql_SeleccionRegistrosXMLExplicit(miSQL, Error_Number, sError, False)

        ' Error_Number is used directly as a condition, so any nonzero value counts as failure and
        ' takes the rollback branch.
        If Error_Number Then
            miSQL.Transaction.Rollback()
            oFunciones.closeConnection()
            xmlDocEntrada.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & Error_Number & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
        Else
            miSQL.Transaction.Commit()
            oFunciones.closeConnection()
        End If

        Return xmlDocEntrada

    End Function


End Class
