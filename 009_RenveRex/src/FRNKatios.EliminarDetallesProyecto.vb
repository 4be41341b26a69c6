' Turns XML project documents into typed project objects chosen by a process name, and runs the
' stored procedures and queries behind endorsement projects, purchase general data, sale detail
' reads and detail deletions for sale, purchase, payment and custodian projects. Each write method
' follows the same order: ask GSQL for a transactional command, return Nothing if none comes back,
' set the procedure name and parameters, execute, then commit or roll back on liError and close
' the connection. The write methods answer with a RESPUESTA document holding ERROR 0 or ERROR
' 10004. The read methods build SELECT ... FOR XML AUTO, TYPE statements and return the XML that
' GSQL produces. Every direct query and procedure call is scoped by the shared gsIdKatios value.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.IO
Imports System.Web.Services
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.HttpContext
Imports IDAutomation.Windows.Forms.LinearBarCode
Imports System.Math


Partial Public Class FRNKatios


    ''' <summary>
    ''' Chooses the concrete project class from sIdProceso and deserializes isProyecto into it,
    ''' returning it typed as PrisaDex.Proyecto. Callers assign the result to the class of the
    ''' branch they asked for; for example, deleteProyCompraDetalleBatch passes "COMPRA" and
    ''' receives a ProyCompra.
    ''' </summary>
    Public Function serializarProyecto(ByVal isProyecto As String, ByVal sIdProceso As String) As PrisaDex.Proyecto
        Dim oRetorno As PrisaDex.Proyecto
        ' Upper-casing first makes the match case-insensitive, so "venta", "Venta" and "VENTA" all
        ' take the VENTA branch.
        Select Case sIdProceso.ToUpper
            Case "REINTEGRO"

            Case "VENTA"
                Dim oProyecto As New PrisaDex.ProyVentas
                ' The serializer is built from the runtime type of a fresh instance, so the XML's
                ' root must match what that class serializes to. Deserialize's result replaces the
                ' instance, which only served to supply the type.
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                ' Setting XmlResolver to Nothing stops the reader from fetching external DTDs or
                ' entities named in the incoming XML. Every branch repeats this before
                ' deserializing.
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "CUSTODIO"
                Dim oProyecto As New PrisaDex.ProyCustodio
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "ENDOSO"
                Dim oProyecto As New PrisaDex.ProyEndoso
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "PAGO"
                Dim oProyecto As New PrisaDex.ProyPagos
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "CAUSAR"
                Dim oProyecto As New PrisaDex.ProyCausar
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "COMPRA"
                Dim oProyecto As New PrisaDex.ProyCompra
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "NOVEDAD"
                ' NOVEDAD deserializes into ProyNovedadV2, so its XML must match that class's
                ' shape.
                Dim oProyecto As New PrisaDex.ProyNovedadV2
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "REVENTA"
                ' REVENTA reuses ProyVentas, so resale and sale documents share one XML shape and
                ' one class.
                Dim oProyecto As New PrisaDex.ProyVentas
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "PAGOF"
                Dim oProyecto As New PrisaDex.ProyPagosF
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case "AJUSTE"
                Dim oProyecto As New PrisaDex.ProyAjustes
                Dim xsSerializar As XmlSerializer = New XmlSerializer(oProyecto.GetType)
                Dim stringReader As New StringReader(isProyecto)
                Dim xmlTextReader As New XmlTextReader(stringReader)
                xmlTextReader.XmlResolver = Nothing
                oProyecto = xsSerializar.Deserialize(xmlTextReader)
                oRetorno = oProyecto
            Case Else
        End Select
        ' The caller receives the object from whichever branch ran.
        Return oRetorno
    End Function


    ''' <summary>
    ''' Inserts an endorsement project header through SP_ADDPROYENDOSO in its own transaction.
    ''' Callers get Nothing when no transactional command could be created; otherwise they get a
    ''' RESPUESTA document, so they must check for both.
    ''' </summary>
    Public Function addProyEndoso(ByVal proyEndoso As PrisaDex.ProyEndoso) As XmlDocument
        Dim NewId As String
        Dim liError As Long
        Dim oRetorno As New XmlDocument
        Dim RETORNO_XML As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter

        Dim stmSQL As String
        ' The returned command is tied to an open connection and transaction. When it is Nothing,
        ' the connection is closed and the method exits before any parameter is set.
        Dim loComando As SqlCommand = oSQL.crearTransaccion(liError, stmSQL)
        If loComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        'Construcción del comando
        loComando.CommandType = CommandType.StoredProcedure
        ' Only the header values go to the procedure; the detail entries themselves are not sent,
        ' and only their number is passed.
        loComando.CommandText = "SP_ADDPROYENDOSO"

        'AGREGAR PARAMETROS SP
        oParam = loComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = loComando.Parameters.Add("@TDOC", SqlDbType.VarChar)
        oParam.Value = proyEndoso.TDoc
        oParam = loComando.Parameters.Add("@NDOC", SqlDbType.VarChar)
        oParam.Value = proyEndoso.NDoc
        oParam = loComando.Parameters.Add("@CTIVO", SqlDbType.VarChar)
        oParam.Value = proyEndoso.Ctivo
        oParam = loComando.Parameters.Add("@FCREACION", SqlDbType.DateTime)
        oParam.Value = proyEndoso.FCreacion
        oParam = loComando.Parameters.Add("@FECHA", SqlDbType.DateTime)
        oParam.Value = proyEndoso.Fecha
        oParam = loComando.Parameters.Add("@NOOPERACIONES", SqlDbType.Int)
        ' The operation count is derived from the detail collection. For example, three entries in
        ' Detalle send 3. If Detalle is Nothing, Count throws before anything executes.
        oParam.Value = proyEndoso.Detalle.Count
        oParam = loComando.Parameters.Add("@DESCRIPCION", SqlDbType.VarChar)
        oParam.Value = proyEndoso.Descripcion
        oParam = loComando.Parameters.Add("@OBSERVACION", SqlDbType.VarChar)
        oParam.Value = proyEndoso.Observacion

        'FIN AGREGAR PARAMETROS
        NewId = oSQL.sql_EjecutarProcedimientoXTransaccion(loComando, liError, stmSQL)
        If liError = 0 Then
            ' The commit happens before the connection is closed, because closing a SqlClient
            ' connection with a pending transaction rolls that transaction back.
            loComando.Transaction.Commit()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loComando.Transaction.Rollback()
            oSQL.closeConnection()
            ' The description joins the error number and stmSQL directly. For example, liError 547
            ' followed by text T produces "547T".
            oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & stmSQL & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oRetorno
    End Function

    ''' <summary>
    ''' Parses sDatos with external resolution off, loads the loan object for idprestamo through
    ''' get_OPrestamoObj with an empty second argument, and hands the parsed XML to its
    ''' getTitulosCompra. Any exception, whether from malformed sDatos or the loan lookup, returns
    ''' Nothing, so callers cannot tell which step failed.
    ''' </summary>
    Public Function getTitulosCompra(ByVal idprestamo As String, sDatos As String) As XmlDocument
        Try
            Dim oRet As New XmlDocument
            Dim oDatos As New XmlDocument
            oDatos.XmlResolver = Nothing
            oDatos.LoadXml(sDatos)
            Dim prestamo As PRSTSM = get_OPrestamoObj(idprestamo, "")
            oRet = prestamo.getTitulosCompra(oDatos)
            Return oRet
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads SpreadRetenido rows for one loan, project and gsIdKatios as XML through the company
    ''' database returned by getEmpresaBDat. Single quotes in each value are doubled so the value
    ''' stays inside its SQL literal; for example, ab'c becomes ab''c.
    ''' </summary>
    Public Function get_SpreadRetenidoxProyecto(ByVal idprestamo As String, ByVal sProyecto As String) As System.Xml.XmlDocument
        Dim sEmpresa As String = getEmpresaBDat()
        Dim oSQL As New GSQL(sEmpresa)
        Dim datos As New XmlDocument
        Dim liError As Long, stmSQL As String, sError As String
        If sProyecto <> "" Then
            stmSQL = "select * from SpreadRetenido  where IdPrestamo = '" & Replace(idprestamo, "'", "''") & "' AND Proyecto='" & Replace(sProyecto, "'", "''") & "' AND IdKatios='" & Replace(gsIdKatios, "'", "''") & "'"
            stmSQL &= "FOR XML AUTO, TYPE"
        End If
        ' The liError and sError values from the select are not checked, so whatever document GSQL
        ' returns goes straight to the caller.
        datos = oSQL.sql_SeleccionRegistrosXML(stmSQL, liError, sError)
        Return datos
    End Function

    ''' <summary>
    ''' Builds one of three queries, in priority order. A non-empty sProyecto filters by project and
    ''' ignores estado. Otherwise a non-empty estado joins VentaXFondo and filters on its Estado.
    ''' Otherwise all of the loan's rows are returned. For example, sProyecto "" with estado "A"
    ''' takes the join branch. All three branches order by Cuota ascending.
    ''' </summary>
    Public Function get_VentaDetallexIdPrestamo(ByVal idprestamo As String, ByVal sProyecto As String, Optional ByVal estado As String = "") As System.Xml.XmlDocument
        Dim sEmpresa As String = getEmpresaBDat()
        Dim oSQL As New GSQL(sEmpresa)
        Dim datos As New XmlDocument
        Dim liError As Long, stmSQL As String, sError As String
        If sProyecto <> "" Then
            stmSQL = "select * from VentaDetalle  where IdPrestamo = '" & Replace(idprestamo, "'", "''") & "' AND Proyecto='" & Replace(sProyecto, "'", "''") & "' AND IdKatios='" & Replace(gsIdKatios, "'", "''") & "' order by Cuota asc "
            stmSQL &= "FOR XML AUTO, TYPE"
        ElseIf estado <> "" Then
            ' Selecting only VentaDetalle.* keeps FOR XML AUTO naming elements after VentaDetalle.
            ' If VentaXFondo has several matching rows for the loan with that state, each detail
            ' row appears once per match.
            stmSQL = " select VentaDetalle.* from VentaDetalle INNER JOIN VentaXFondo VF ON VF.IdPrestamo = VentaDetalle.IdPrestamo AND VF.IdKatios = VentaDetalle.IdKatios   where VentaDetalle.IdPrestamo = '" & Replace(idprestamo, "'", "''") & "' AND VentaDetalle.IdKatios='" & Replace(gsIdKatios, "'", "''") & "' AND VF.Estado ='" & Replace(estado, "'", "''") & "' order by Cuota asc "
            stmSQL &= " FOR XML AUTO, TYPE "
        Else
            stmSQL = "select * from VentaDetalle  where IdPrestamo = '" & Replace(idprestamo, "'", "''") & "' AND IdKatios='" & Replace(gsIdKatios, "'", "''") & "' order by Cuota asc "
            stmSQL &= "FOR XML AUTO, TYPE "
        End If
        ' The result is returned as produced, and the error outputs are not inspected here.
        datos = oSQL.sql_SeleccionRegistrosXML(stmSQL, liError, sError)
        Return datos
    End Function

    ''' <summary>
    ''' Runs SP_ACTPROYCOMPRA_GENERALES once for each /RESPUESTA/ROW in sParametros, all inside one
    ''' transaction, so either every row's update is committed or none is.
    ''' </summary>
    Public Function updateCompraGeneral(ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sParametros As String) As XmlDocument
        Dim sResultado As String
        Dim liError As Long
        Dim oRetorno As New XmlDocument
        Dim RETORNO_XML As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter
        Dim oDatos As New XmlDocument
        oDatos.XmlResolver = Nothing
        ' Parsing happens before the transaction is created, so malformed sParametros throws
        ' before any transaction exists.
        oDatos.LoadXml(sParametros)
        Dim stmSQL As String
        Dim loComando As SqlCommand = oSQL.crearTransaccion(liError, stmSQL)
        If loComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        ' With no ROW nodes nothing executes, and the outcome depends only on the liError value
        ' left after crearTransaccion.
        For Each Fila As XmlNode In oDatos.SelectNodes("/RESPUESTA/ROW")
            'Construcción del comando
            If Fila.Attributes("IDPRESTAMO") Is Nothing OrElse Fila.Attributes("CONCEPTO") Is Nothing OrElse Fila.Attributes("OBSERVACIÓN") Is Nothing Then
                liError = -1
                Exit For
            End If

            ' The same command is reused for every row. Clearing the parameters keeps a second
            ' pass from adding duplicate parameter names.
            loComando.Parameters.Clear()
            loComando.CommandType = CommandType.StoredProcedure
            loComando.CommandText = "SP_ACTPROYCOMPRA_GENERALES"

            'AGREGAR PARAMETROS SP
            oParam = loComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios
            oParam = loComando.Parameters.Add("@IDPRESTAMO", SqlDbType.Decimal)
            ' Each ROW must carry the IDPRESTAMO, CONCEPTO and OBSERVACIÓN attributes. A missing
            ' one stops the loop with liError -1, and everything is rolled back.
            oParam.Value = Fila.Attributes("IDPRESTAMO").Value
            oParam = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            oParam.Value = sCtivo
            oParam = loComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
            ' sCodCtivo is the same for every row but is checked inside the loop. A non-numeric
            ' value such as 12A sets -1 on the first row, before anything executes, and leads to
            ' rollback.
            If IsNumeric(sCodCtivo) Then
                oParam.Value = sCodCtivo
            Else
                liError = -1
                Exit For
            End If
            oParam = loComando.Parameters.Add("@SubEstado", SqlDbType.VarChar)
            oParam.Value = Fila.Attributes("CONCEPTO").Value
            oParam = loComando.Parameters.Add("@Observacion", SqlDbType.Text)
            ' The attribute name contains an accented Ó, so the incoming XML must use exactly that
            ' spelling or the check above stops the loop.
            oParam.Value = Fila.Attributes("OBSERVACIÓN").Value

            'FIN AGREGAR PARAMETROS
            sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(loComando, liError, stmSQL)
            ' The first failing row ends the loop, and the rollback below undoes the rows that had
            ' already succeeded.
            If liError <> 0 Then
                Exit For
            End If
        Next
        If liError = 0 Then
            loComando.Transaction.Commit()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loComando.Transaction.Rollback()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & stmSQL & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oRetorno
    End Function

    ''' <summary>
    ''' Deletes the sale project's detail for one loan through SP_DeleteProYVentaDetalle, keyed by
    ''' Ctivo, CodCtivo and the loan. ioProyecto is only read here, even though it is passed ByRef.
    ''' </summary>
    Public Function deleteProyVentaDetalle(ByRef ioProyecto As PrisaDex.ProyVentas, ByVal sIdPrestamo As String) As System.Xml.XmlDocument
        Dim sResultado As String
        Dim liError As Long
        Dim oRetorno As New XmlDocument
        Dim RETORNO_XML As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter
        Dim stmSQL As String
        Dim loComando As SqlCommand = oSQL.crearTransaccion(liError, stmSQL)

        If loComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        'Construcción del comando
        loComando.Parameters.Clear()
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_DeleteProYVentaDetalle"

        'AGREGAR PARAMETROS SP
        oParam = loComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Ctivo
        oParam = loComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = ioProyecto.CodCtivo
        oParam = loComando.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        ' The loan id arrives as a string and goes into a Decimal parameter, so conversion happens
        ' when the command executes.
        oParam.Value = sIdPrestamo
        'FIN AGREGAR PARAMETROS
        sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(loComando, liError, stmSQL)
        If liError = 0 Then
            loComando.Transaction.Commit()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loComando.Transaction.Rollback()
            oSQL.closeConnection()
            ' As in the other writers, the rollback happens before the connection closes, and the
            ' error document reports the code together with stmSQL.
            oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & stmSQL & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oRetorno
    End Function
    ''' <summary>
    ''' Takes the purchase project as an XML string, deserializes it through serializarProyecto with
    ''' "COMPRA", and deletes details in one call to SP_DeleteProYCompraDetalleBatch.
    ''' Deserialization runs before the transaction is created, so malformed project XML throws
    ''' before any transaction exists.
    ''' </summary>
    Public Function deleteProyCompraDetalleBatch(ByRef sProyecto As String, ByVal sIdPrestamo As String) As System.Xml.XmlDocument
        Dim ioProyecto As ProyCompra
        Dim sResultado As String
        Dim stmSQL As String, liError As Long
        Dim oRetorno As New XmlDocument
        Dim RETORNO_XML As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter

        ioProyecto = serializarProyecto(sProyecto, "COMPRA")

        Dim loComando As SqlCommand = oSQL.crearTransaccion(liError, stmSQL)
        If loComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        'Construcción del comando
        loComando.Parameters.Clear()
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_DeleteProYCompraDetalleBatch"

        'AGREGAR PARAMETROS SP
        oParam = loComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Ctivo
        oParam = loComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = ioProyecto.CodCtivo
        ' Unlike the other delete methods, IdPrestamo is sent as Text rather than Decimal. The
        ' string reaches the procedure unconverted, in whatever format
        ' SP_DeleteProYCompraDetalleBatch reads.
        oParam = loComando.Parameters.Add("@IdPrestamo", SqlDbType.Text)
        oParam.Value = sIdPrestamo
        'FIN AGREGAR PARAMETROS
        sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(loComando, liError, stmSQL)
        If liError = 0 Then
            loComando.Transaction.Commit()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loComando.Transaction.Rollback()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & stmSQL & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oRetorno
    End Function
    ''' <summary>
    ''' This deletion passes only Ctivo and the loan, with no CodCtivo or Proyecto, so the rows it
    ''' affects are identified by those two values and gsIdKatios alone.
    ''' </summary>
    Public Function deleteProYPagosFDetalle(ByRef ioProyecto As PrisaDex.ProyPagosF, ByVal sIdPrestamo As String) As System.Xml.XmlDocument
        Dim sResultado As String
        Dim liError As Long
        Dim oRetorno As New XmlDocument
        Dim RETORNO_XML As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter
        Dim stmSQL As String
        Dim loComando As SqlCommand = oSQL.crearTransaccion(liError, stmSQL)

        If loComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        'Construcción del comando
        loComando.Parameters.Clear()
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_DeleteProYPagosFDetalle"

        'AGREGAR PARAMETROS SP
        oParam = loComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Ctivo
        oParam = loComando.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = sIdPrestamo
        'FIN AGREGAR PARAMETROS
        sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(loComando, liError, stmSQL)
        If liError = 0 Then
            loComando.Transaction.Commit()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loComando.Transaction.Rollback()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & stmSQL & "</DESCRIPCION></RESPUESTA>")
        End If
        Return oRetorno
    End Function
    Public Function deleteProyPagoDetalle(ByRef ioProyecto As PrisaDex.ProyPagos, ByVal sIdPrestamo As String,
                                          Optional ByVal iID As Integer = 0) As System.Xml.XmlDocument
        Dim sResultado As String
        Dim liError As Long
        Dim oRetorno As New XmlDocument
        Dim RETORNO_XML As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter
        Dim stmSQL As String
        Dim loComando As SqlCommand = oSQL.crearTransaccion(liError, stmSQL)

        If loComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        'Construcción del comando
        loComando.Parameters.Clear()
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_DeleteProYPagoDetalle"

        'AGREGAR PARAMETROS SP
        oParam = loComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Ctivo
        oParam = loComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = ioProyecto.CodCtivo
        oParam = loComando.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = sIdPrestamo
        oParam = loComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Proyecto
        oParam = loComando.Parameters.Add("@ID", SqlDbType.Int)
        ' The procedure always receives @ID, so callers that omit iID still send the value 0.
        oParam.Value = iID
        'FIN AGREGAR PARAMETROS
        sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(loComando, liError, stmSQL)
        If liError = 0 Then
            loComando.Transaction.Commit()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loComando.Transaction.Rollback()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & stmSQL & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oRetorno
    End Function
    ''' <summary>
    ''' Deletes custodian project detail, identified by Ctivo, CodCtivo, loan and the project's
    ''' Proyecto value, using the same transaction and reply pattern as the other writers.
    ''' </summary>
    Public Function deleteProyCustodioDetalle(ByRef ioProyecto As PrisaDex.ProyCustodio, ByVal sIdPrestamo As String) As System.Xml.XmlDocument
        Dim sResultado As String
        Dim liError As Long
        Dim oRetorno As New XmlDocument
        Dim RETORNO_XML As New XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter
        Dim stmSQL As String
        Dim loComando As SqlCommand = oSQL.crearTransaccion(liError, stmSQL)

        If loComando Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        'Construcción del comando
        loComando.Parameters.Clear()
        loComando.CommandType = CommandType.StoredProcedure
        loComando.CommandText = "SP_DeleteProYCustodioDetalle"

        'AGREGAR PARAMETROS SP
        oParam = loComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios
        oParam = loComando.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Ctivo
        oParam = loComando.Parameters.Add("@CodCtivo", SqlDbType.Decimal)
        oParam.Value = ioProyecto.CodCtivo
        oParam = loComando.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = sIdPrestamo
        oParam = loComando.Parameters.Add("@Proyecto", SqlDbType.VarChar)
        oParam.Value = ioProyecto.Proyecto
        'FIN AGREGAR PARAMETROS
        sResultado = oSQL.sql_EjecutarProcedimientoXTransaccion(loComando, liError, stmSQL)
        If liError = 0 Then
            loComando.Transaction.Commit()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            loComando.Transaction.Rollback()
            oSQL.closeConnection()
            oRetorno.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & CStr(liError) & stmSQL & "</DESCRIPCION></RESPUESTA>")
        End If
        ' The reply is a RESPUESTA document here; Nothing is returned only from the early exit
        ' taken when no command was created.
        Return oRetorno
    End Function
End Class
