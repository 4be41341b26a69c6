' Loads loan ("prestamo") data for the current company and returns it either as a populated PRSTSM
' object, as XML documents or as single text values. Each method creates a GSQL helper on
' gsConexion. Some open and close their own command, while the "Trx" variants and the overloads
' taking oCmdEjecutar run on a command the caller already created, so they join the caller's
' transaction and leave commit and close to the caller. The get_OPrestamo overloads share one
' flow: run SP_GETPRESTAMO, deserialize the returned nodes into PRSTSM, load its administrative
' data, then hand the object and the whole result document to cargarPRSTMSCC. Most query failures
' come back as a RESPUESTA/ERROR document instead of an exception. ValorAlDia chains
' get_VentaPrestamo, getDTFTasaUltimoAjuste, get_OPrestamoXML and PRSTSM.valorAldia to value a
' sold loan at a date.
Imports PrisaDex
Imports System.Data.SqlClient

Partial Public Class FRNKatios


    ''<Summary>
    '' Este modulo contiene los datos y metodos relacionados
    '' con credito
    '' </Summary>

    Public Function get_OPrestamo(ByVal isCtivo As String, ByRef lError As Long, Optional tipo As String = "1") As PRSTSM
        ' Opens its own connection and transaction, reads the loan and returns it. It returns
        ' Nothing when no command could be created or when the procedure yields no child rows.
        ' lError hands the last error code back to the caller.
        Dim loError As String
        Dim goNodo As Xml.XmlNode
        Dim goSerializador As Xml.Serialization.XmlSerializer
        Dim goEsc As IO.StringReader
        Dim goReader As Xml.XmlTextReader
        Dim oRetorno As PRSTSM = Nothing


        Dim oSQL As New GSQL(gsConexion)


        Dim oCmd As SqlCommand

        ' crearTransaccion reports failure through lError/loError and a Nothing command. In that
        ' case the connection is closed and the method leaves before any parameter is touched.
        oCmd = oSQL.crearTransaccion(lError, loError)

        If oCmd Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If


        Dim oParam As New SqlParameter 'Parametro usado en los comandos sql


        oCmd.Parameters.Clear()
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETPRESTAMO"

        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios


        oParam = oCmd.Parameters.Add("@IdPrestamo ", SqlDbType.Int)
        ' isCtivo is a string bound to an Int parameter, so it is converted to an integer only
        ' when the command executes.
        oParam.Value = isCtivo


        oParam = oCmd.Parameters.Add("@Tipo ", SqlDbType.Int)
        ' tipo defaults to "1" and is converted to Int the same way.
        oParam.Value = tipo


        Dim oXML As New Xml.XmlDocument


        ' The whole result arrives as one XmlDocument, and lError receives this call's error code,
        ' which later decides commit or rollback.
        oXML = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, lError, loError, False)

        ' An empty result has no DocumentElement. It skips deserialization entirely and leaves
        ' oRetorno as Nothing.
        If Not oXML.DocumentElement Is Nothing Then

            Dim oPrestamo As New PRSTSM

            ' Each child node is deserialized on its own and replaces oPrestamo, so only the last
            ' row survives; with three child nodes the third one is returned. A new serializer is
            ' built on every pass.
            For Each goNodo In oXML.DocumentElement.ChildNodes

                goSerializador = New Xml.Serialization.XmlSerializer(oPrestamo.GetType)
                goEsc = New IO.StringReader(goNodo.OuterXml)
                goReader = New Xml.XmlTextReader(goEsc)

                oPrestamo = CType(goSerializador.Deserialize(goReader), PRSTSM)

            Next

            ' With zero children, oPrestamo is still the blank New PRSTSM and is not returned;
            ' oRetorno stays Nothing.
            If oXML.DocumentElement.ChildNodes.Count > 0 Then

                'carga los datos adminsitrativos del credito
                Try
                    ' Any exception from loading administrative data is swallowed, so the loan is
                    ' still returned without that data. This parameterless call does not receive
                    ' lError and cannot affect the commit decision.
                    oPrestamo.cargarAdministrativos()
                Catch ex As Exception

                End Try


                ' cargarPRSTMSCC gets the full result document, not just the node that was
                ' deserialized.
                Me.cargarPRSTMSCC(oPrestamo, oXML)
                oRetorno = oPrestamo

            End If

        End If

        ' The transaction is committed only when lError is 0 after the query. Otherwise it is
        ' rolled back, even if a loan object was built.
        If lError = 0 Then
            oCmd.Transaction.Commit()

        Else
            oCmd.Transaction.Rollback()

        End If

        ' Closing is wrapped in Try so that an exception while closing cannot prevent returning
        ' the loan.
        Try
            oSQL.closeConnection()

            oSQL = Nothing
        Catch ex2 As Exception

        End Try


        Return oRetorno

    End Function

    Public Function get_OPrestamo(ByVal isCtivo As String,
                                 ByVal oCmdEjecutar As SqlCommand,
                                 ByRef lError As Long,
                                 Optional tipo As String = "1") As PRSTSM
        ' Runs on the caller's command and therefore inside whatever transaction that command
        ' carries. This overload never commits, rolls back or closes; the caller owns the command,
        ' its connection and its transaction.
        Dim loError As String
        Dim goNodo As Xml.XmlNode
        Dim goSerializador As Xml.Serialization.XmlSerializer
        Dim goEsc As IO.StringReader
        Dim goReader As Xml.XmlTextReader


        Dim oSQL As New GSQL(gsConexion)


        Dim oParam As New SqlParameter 'Parametro usado en los comandos sql 


        ' The shared command may still hold the parameters and command type of a previous call, so
        ' both are reset before the procedure is set up.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETPRESTAMO"

        oParam = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios

        ' Here the loan id is bound as Decimal instead of Int, converted from the string when the
        ' command executes.
        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo ", SqlDbType.Decimal)
        oParam.Value = isCtivo


        oParam = oCmdEjecutar.Parameters.Add("@Tipo ", SqlDbType.Int)
        oParam.Value = tipo


        Dim oXML As New Xml.XmlDocument


        oXML = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, loError, False)
        If Not oXML.DocumentElement Is Nothing Then

            Dim oPrestamo As New PRSTSM

            For Each goNodo In oXML.DocumentElement.ChildNodes

                goSerializador = New Xml.Serialization.XmlSerializer(oPrestamo.GetType)
                goEsc = New IO.StringReader(goNodo.OuterXml)
                goReader = New Xml.XmlTextReader(goEsc)

                oPrestamo = CType(goSerializador.Deserialize(goReader), PRSTSM)

            Next

            If oXML.DocumentElement.ChildNodes.Count > 0 Then

                'carga los datos adminsitrativos del credito

                Try
                    ' Administrative data is loaded through the same command and lError, so it
                    ' runs in the caller's transaction and can change lError. Exceptions are
                    ' swallowed as in the other overloads.
                    oPrestamo.cargarAdministrativos(oCmdEjecutar, lError)
                Catch ex As Exception

                End Try


                Me.cargarPRSTMSCC(oPrestamo, oXML)
                ' Returns immediately, so the caller sees Nothing both for a missing result
                ' document and for a document without rows.
                Return oPrestamo

            Else
                Return Nothing
            End If


        Else
            Return Nothing
        End If

    End Function

    ''' <Summary>
    ''' Crea un endoso para el prestamo indicado
    ''' </Summary>
    Public Function add_EndosoPrestamo(ByVal ioProyecto As ProyEndoso, ByVal FInicial As Boolean, ByVal idPrestamo As String, oCmdEjecutar As SqlCommand, ByRef lError As String) As Xml.XmlDocument
        ' Runs SP_AddEndoso on the caller's command, inside its transaction, and reports the
        ' outcome as a RESPUESTA document whose ERROR is 0 on success.
        Dim resultadoetl As String
        Dim oRetorno As New Xml.XmlDocument
        Dim xmldoc As New Xml.XmlDocument()
        Dim oSql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()


        Dim oParam As New SqlParameter 'Parametro usado en los comandos sql
        Dim lsErr As String

        ' A missing command yields Nothing instead of a RESPUESTA document, so callers must check
        ' for both.
        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_AddEndoso"

        'parametros

        oParam = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParam.Value = gsIdKatios


        oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParam.Value = idPrestamo

        oParam = oCmdEjecutar.Parameters.Add("@Tdoc", SqlDbType.VarChar)
        oParam.Value = ioProyecto.TDoc


        oParam = oCmdEjecutar.Parameters.Add("@Ndoc", SqlDbType.VarChar)
        oParam.Value = ioProyecto.NDoc

        ' FInicial picks which date is sent: True sends ioProyecto.Fecha as @FechaIngreso, False
        ' sends it as @FechaSalida. The other date parameter is not added at all.
        If FInicial = True Then
            oParam = oCmdEjecutar.Parameters.Add("@FechaIngreso", SqlDbType.Date)
            oParam.Value = ioProyecto.Fecha
        Else
            oParam = oCmdEjecutar.Parameters.Add("@FechaSalida", SqlDbType.Date)
            oParam.Value = ioProyecto.Fecha
        End If



        ' lError is a String here. The helper fills it and lsErr with the outcome of executing the
        ' procedure within the transaction.
        resultadoetl = oSql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, lsErr)


        ' lError is compared numerically, so the text "0" produces the success document.
        If CDbl(lError) = 0 Then
            xmldoc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ' The description is the error code immediately followed by the message, with no
            ' separator. For example, lError "50000" and lsErr "Falla" give "50000Falla" under
            ' code 10004.
            xmldoc.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + lError + lsErr + "</DESCRIPCION></RESPUESTA>")
        End If

        Return xmldoc

    End Function

    Public Function get_ProyendososxCredito(ByVal idPrestamo As String) As Xml.XmlDocument

        Dim oSQL As New GSQL(gsConexion)

        Dim lError As Long
        Dim loError As String = ""
        Dim lsql As String = ""


        Dim oXML As New Xml.XmlDocument

        Dim oGlobales As Globales = Globales.GetInstance()

        ' FOR XML AUTO, TYPE returns each endorsement row as a PEN element with columns as
        ' attributes. Single quotes in idPrestamo are doubled so the value stays inside its SQL
        ' literal. lError is not inspected, and whatever the helper returns is passed back
        ' unchanged.
        lsql = "SELECT * FROM PRSTMSENDOSOS PEN WHERE PEN.IdKatios = '" & gsIdKatios & "' AND PEN.IdPrestamo = '" & Replace(idPrestamo, "'", "''") & " ' FOR XML AUTO,TYPE"
        oXML = oSQL.sql_SeleccionRegistrosXML(lsql, lError, loError)


        Return oXML

    End Function

    Public Function get_getProyectoCustodio(ByVal idPrestamo As String) As String

        Dim oSQL As New GSQL(gsConexion)

        Dim lError As Long
        Dim loError As String = ""
        Dim lsql As String = ""


        Dim oGlobales As Globales = Globales.GetInstance()

        Dim sProyecto As String = String.Empty
        ' Joins custody detail to its header on the four key columns. It keeps only headers whose
        ' FSalida is NULL, so only custodies still open for the loan are considered.
        lsql = "SELECT * FROM ProYCustodiosDetalle pycd INNER JOIN ProYCustodios pyc ON pyc.IdKatios = pycd.IdKatios AND pyc.CodCtivo = pycd.CodCtivo AND pyc.Ctivo = pycd.Ctivo AND pyc.Proyecto = pycd.Proyecto WHERE pycd.IdKatios = '" & gsIdKatios & "' AND pycd.IdPrestamo = '" & Replace(idPrestamo, "'", "''") & " ' AND pyc.FSalida IS NULL "

        sProyecto = oSQL.sql_SeleccionValor(lsql, lError, loError)

        Return sProyecto

    End Function

    Public Function get_AllProyectoVenta(ByVal sIdCuenta As String, Optional ByVal idPrestamo As String = "") As String
        Dim oSQL As New GSQL(gsConexion)


        Dim lError As Long
        Dim loError As String = ""
        Dim lsql As String = ""


        Dim oGlobales As Globales = Globales.GetInstance()

        Dim sProyecto As String = String.Empty
        ' sIdCuenta takes precedence, and idPrestamo is used only when sIdCuenta is empty. When
        ' both are empty, no query runs and String.Empty is returned.
        If sIdCuenta <> "" Then
            ' COALESCE starts from a NULL @col, so the first project gets no leading comma. Active
            ' rows for projects A, B and C produce "A,B,C", returned by the final SELECT @col.
            lsql = "DECLARE @col NVARCHAR(MAX);  select @col = COALESCE(@col + ',', '') + Proyecto " &
                   "  from VentaXFondo with(nolock) where idkatios='" & Idkatios & "' and IdCuenta='" & Replace(sIdCuenta, "'", "''") & "' and Estado='ACTIVO' ;SELECT @col "

            sProyecto = oSQL.sql_SeleccionValor(lsql, lError, loError)
        Else
            If idPrestamo <> "" Then
                ' The first attempt only considers active sales whose fupago is NULL.
                lsql = "DECLARE @col NVARCHAR(MAX);select @col = COALESCE(@col + ',', '') + Proyecto " &
                       " from VentaXFondo with(nolock) where idkatios='" & Idkatios & "' and idPrestamo='" & Replace(idPrestamo, "'", "''") & "' and fupago is null and Estado='ACTIVO';SELECT @col"

                sProyecto = oSQL.sql_SeleccionValor(lsql, lError, loError)
                'VALIDAR SI LA CONSULTA ES VACIA (SE EJECUTA OTRA VEZ LA CONSULTA SIN FPAGO NULL)
                If Trim(sProyecto) = String.Empty Then
                    lsql = "DECLARE @col NVARCHAR(MAX); select @col = COALESCE(@col + ',', '') + Proyecto " &
                           "from VentaXFondo with(nolock) where idkatios='" & Idkatios & "' and idPrestamo='" & Replace(idPrestamo, "'", "''") & "' and Estado='ACTIVO';SELECT @col"

                    sProyecto = oSQL.sql_SeleccionValor(lsql, lError, loError)
                End If
            End If
        End If

        Return sProyecto
    End Function

    ''' <summary>
    ''' Trae los proyectos asociados a una venta
    ''' </summary>
    Public Function getProyectosVentaAsoc(ByVal sIdPrestamo As String, ByVal sTDocF As String, ByVal sNDocF As String) As Xml.XmlDocument
        Dim oQuery As String = String.Empty
        Dim oXML As New Xml.XmlDocument
        Dim oSQL As New GSQL(gsConexion)
        Dim loError As String = ""


        Dim lError As Long

        Dim sIdKatios As String = gsIdKatios

        Dim oGlobales As Globales = Globales.GetInstance()

        ' Each matching sale becomes one AUD element carrying project code, name, units sold,
        ' negotiated value and rate. The rate is cast to DECIMAL(18,3), so 1.23456 is rounded to
        ' 1.235. The loan id and the two document fields are quote-escaped.
        oQuery = "SELECT pyv.Proyecto, pyv.Nombre, vxf.CVendidas, vxf.ValorNegociacion, CAST(vxf.Tasa AS DECIMAL(18,3)) AS Tasa FROM VentaXFondo vxf WITH(NOLOCK) INNER JOIN ProyVentas pyv WITH(NOLOCK) ON vxf.IdKatios = pyv.IdKatios AND vxf.Proyecto = pyv.Proyecto WHERE vxf.IdKatios = '" & gsIdKatios & "' AND vxf.IdPrestamo = '" & Replace(sIdPrestamo, "'", "''") & "' AND vxf.TDocF = '" & Replace(sTDocF, "'", "''") & "' AND vxf.NDocF = '" & Replace(sNDocF, "'", "''") & "' AND vxf.Estado='ACTIVO' FOR XML RAW('AUD'), TYPE "
        oXML = oSQL.sql_SeleccionRegistrosXML(oQuery, lError, loError)

        ' On a query error, the document's content is replaced by error 10, so callers get the
        ' same RESPUESTA shape used elsewhere.
        If lError <> 0 Then
            oXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If
        Return oXML
    End Function

    Public Function get_SubEstadoPrestamo(ByVal sCtivo As String) As String
        Dim oSQL As New GSQL(gsConexion)


        Dim lError As Long
        Dim loError As String = ""
        Dim lsql As String = ""


        Dim oGlobales As Globales = Globales.GetInstance()

        Dim sSubEstado As String = String.Empty

        ' Looks up the loan by ctivo, with the value's quotes doubled, and returns the SubEstado
        ' column through the helper.
        lsql = "select SubEstado from prstms with(nolock) where idkatios='" & Idkatios & "' and ctivo='" & Replace(sCtivo, "'", "''") & "'"

        sSubEstado = oSQL.sql_SeleccionValor(lsql, lError, loError)


        Return sSubEstado
    End Function


    Public Function get_getProyectoVenta(ByVal sIdCuenta As String, Optional ByVal idPrestamo As String = "") As String

        Dim oSQL As New GSQL(gsConexion)


        Dim lError As Long
        Dim loError As String = ""
        Dim lsql As String = ""


        Dim oGlobales As Globales = Globales.GetInstance()

        Dim sProyecto As String = String.Empty

        ' Same precedence as get_AllProyectoVenta, but returns one project instead of a
        ' comma-separated list.
        If sIdCuenta <> "" Then
            lsql = "select Proyecto from VentaXFondo with(nolock) where idkatios='" & Idkatios & "' and IdCuenta='" & Replace(sIdCuenta, "'", "''") & "' and Estado='ACTIVO' "
            sProyecto = oSQL.sql_SeleccionValor(lsql, lError, loError)
        Else
            If idPrestamo <> "" Then
                ' TOP 1 without ORDER BY returns any one matching row when several active unpaid
                ' sales exist.
                lsql = "select top 1 Proyecto from VentaXFondo with(nolock) where idkatios='" & Idkatios & "' and idPrestamo='" & Replace(idPrestamo, "'", "''") & "' and fupago is null and Estado='ACTIVO'"
                sProyecto = oSQL.sql_SeleccionValor(lsql, lError, loError)
                'VALIDAR SI LA CONSULTA ES VACIA (SE EJECUTA OTRA VEZ LA CONSULTA SIN FPAGO NULL)
                If Trim(sProyecto) = String.Empty Then
                    ' The fallback drops the fupago filter when the first lookup found no project.
                    lsql = "select top 1 Proyecto from VentaXFondo with(nolock) where idkatios='" & Idkatios & "' and idPrestamo='" & Replace(idPrestamo, "'", "''") & "' and Estado='ACTIVO'"
                    sProyecto = oSQL.sql_SeleccionValor(lsql, lError, loError)
                End If
            End If
        End If
        Return sProyecto
    End Function

    Public Function get_VentaPrestamo(ByVal isIdCuenta As String, ByVal idProyecto As String) As Xml.XmlDocument
        Dim lError As Long
        Dim loError As String

        Dim oSQL As GSQL
        Dim oCmd As SqlCommand

        Dim oParam As New SqlParameter 'Parametro usado en los comandos sql

        Dim oXML As Xml.XmlDocument

        ' Try/Finally closes the connection on every exit, including the early return and
        ' exceptions. oSQL is checked for Nothing because the constructor itself may be what
        ' failed.
        Try

            oSQL = New GSQL(gsConexion)

            ' A plain command without a transaction is enough, because this only reads.
            oCmd = oSQL.crearComando(lError, loError)
            If oCmd Is Nothing Then
                oSQL.closeConnection()
                Return Nothing
            End If



            oCmd.Parameters.Clear()
            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.CommandText = "SP_GetVentaPrestamo"

            oParam = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            oParam.Value = gsIdKatios


            oParam = oCmd.Parameters.Add("@IDPRESTAMO", SqlDbType.VarChar)
            ' The first argument is bound to @IDPRESTAMO; ValorAlDia passes a loan id here.
            oParam.Value = isIdCuenta

            oParam = oCmd.Parameters.Add("@Proyecto", SqlDbType.VarChar)
            oParam.Value = idProyecto


            oXML = New Xml.XmlDocument
            oXML = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, lError, loError, False)


            ' On success, the procedure's document is returned as is. Otherwise its content is
            ' replaced by an ERROR that holds text rather than a numeric code.
            If lError = 0 Then

                Return oXML
            End If


            oXML.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>")
            Return oXML


        Catch ex As Exception
            ' Any exception yields the same error document as a failed query, so callers cannot
            ' tell the two apart.
            Dim oXMLError As Xml.XmlDocument
            oXMLError = New Xml.XmlDocument
            oXMLError.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>")
            Return oXMLError

        Finally
            If Not oSQL Is Nothing Then oSQL.closeConnection()
        End Try
    End Function

    Public Function get_VentaPrestamoTrx(ByVal isIdCuenta As String, ByVal oCmdEjecutar As SqlCommand) As Xml.XmlDocument
        Dim lError As Long
        Dim loError As String

        Dim oSQL As New GSQL(gsConexion)


        Dim lsql As String = String.Empty


        Dim oXML As New Xml.XmlDocument
        ' Joins each sale header (VXF) to its detail rows (VND) on account, loan and company. With
        ' FOR XML AUTO the VND rows nest as children of their VXF element. Columns such as
        ' ValorNegociacion appear on both levels without clashing, and IdCuenta is exposed as
        ' CuentaOrden.
        lsql = " SELECT VXF.IdCuenta as CuentaOrden,VXF.FCompra,VXF.FPPago,VXF.Tasa,VXF.XMil,VXF.FondoR,VXF.TDocF,VXF.NDocF,VXF.ValorNegociacion,VXF.ValorFondoR,VXF.ValorCostos,"
        lsql &= " VXF.ValorIngreso, VXF.SaldoNegociacion,"
        lsql &= " VND.TipoDocumento, VND.FechaVencimiento, VND.NoDocumento, VND.Banco, VND.CuentaBancaria, VND.DiasVenta as Dias, VND.ValorNegociacion,"
        lsql &= " VND.ValorFondoR, VND.Cuota, VND.CapitalAlVencimiento, VND.TipoF"
        lsql &= " FROM"
        lsql &= " VentaXFondo VXF"
        lsql &= " INNER JOIN VentaDetalle VND ON VXF.IdCuenta=VND.IdCuenta AND  VXF.IdPrestamo=VND.IdPrestamo AND VXF.IdKatios=VND.IdKatios "
        lsql &= " WHERE VXF.IDKatios='" & gsIdKatios & "' AND VXF.IdPrestamo='" & Replace(isIdCuenta, "'", "''") & "'"
        ' Ordering by Cuota ascending puts the detail children in instalment order.
        lsql &= " ORDER BY VND.Cuota ASC FOR XML AUTO, TYPE"
        ' Error outputs are reset so a stale value cannot be mistaken for this query's result.
        lError = 0
        loError = ""

        oXML = oSQL.sql_SeleccionRegistrosXML(lsql, lError, loError)


        If lError = 0 Then

            Return oXML
        End If
        oXML.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>")
        Return oXML
    End Function

    ''' <Summary>
    ''' Trae la configuracion del extracto del credito
    ''' </Summary>
    Public Function extracto_getConfig() As String
        Dim oSQL As New GSQL(gsConexion)
        Dim lsql As String = ""


        ' The company row's ConfExtracto column holds the statement configuration as XML text. The
        ' shorter sql_SeleccionValor overload is used, so no error code is read.
        lsql = "SELECT ConfExtracto FROM KATIOS WITH(NOLOCK) WHERE IdKatios='" & Me.gsIdKatios & "'"

        Dim lsRet As String = oSQL.sql_SeleccionValor(lsql)

        ' Callers always receive EXTRACTO text. When nothing is stored, the default keeps every
        ' flag at 0 except MostrarSaldoAcum, and uses the MMM-yyyy date format.
        If lsRet <> "" Then
            Return lsRet
        Else                'NO SE ENCUENTRA VALOR DE LA CONFIGURACION POR DEFECTO EN EL SISTEMA
            Return "<EXTRACTO><AplicaProyeccion>0</AplicaProyeccion><FormatoFecha>MMM-yyyy</FormatoFecha><MuestraOriginacion>0</MuestraOriginacion><AplicaFechasHabiles>0</AplicaFechasHabiles><MostrarSaldoAcum>1</MostrarSaldoAcum></EXTRACTO>"
        End If
    End Function

    Public Function get_MovimientosHistoricos(ByVal sCtivoCredito As String, ByVal oCmdEjecutar As SqlCommand) As Xml.XmlDocument
        Dim lError As Long
        Dim loError As String

        Dim oSQL As New GSQL(gsConexion)


        Dim lsql As String = String.Empty


        Dim oXML As New Xml.XmlDocument
        ' Reads the historical disbursement rows for one credit, with quotes doubled in
        ' sCtivoCredito, as GirosInfoHistorico elements.
        lsql = " select * from GirosInfoHistorico with(nolock) "
        lsql &= " WHERE Ctivo = '" & Replace(sCtivoCredito, "'", "''") & "' and  IdKatios='" & gsIdKatios & "'"
        lsql &= " FOR XML AUTO, TYPE"
        lError = 0
        loError = ""

        ' The caller's command may still be set up as a stored procedure with leftover parameters.
        ' It is switched to Text and cleared before the helper runs the query inside the caller's
        ' transaction. The command stays in Text mode afterwards.
        oCmdEjecutar.CommandType = CommandType.Text
        oCmdEjecutar.Parameters.Clear()
        oXML = oSQL.sql_SeleccionRegistrosXMLTrx(lsql, oCmdEjecutar, lError, loError)


        ' A failed read replaces the content with the same ERROR text used by the other query
        ' methods.
        If lError = 0 Then

            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>")
            Return oXML
        End If

    End Function

    Public Function get_AdicionalesPrestamoTrx(ByVal isIdCuenta As String, ByVal oCmdEjecutar As SqlCommand) As Xml.XmlDocument
        Dim lError As Long
        Dim loError As String

        Dim oSQL As New GSQL(gsConexion)


        Dim lsql As String = String.Empty


        Dim oXML As New Xml.XmlDocument
        ' The LEFT JOIN keeps the loan even when it has no dynamic captures. Captures are matched
        ' by the loan's Solicitud against their NoProducto within the same company.
        lsql = " SELECT Prestamos.*, VCD.IdCaptura,VCD.Valor AS ValorVCD, VCD.Descripcion as DescripcionVCD  FROM PRSTMS Prestamos with(nolock) "
        lsql &= " LEFT JOIN ValoresCapturasDinamicas VCD with(nolock) ON PRESTAMOS.Solicitud=VCD.NoProducto AND VCD.IdKatios=PRESTAMOS.IdKatios "
        lsql &= " WHERE PRESTAMOS.IdPrestamo = '" & Replace(isIdCuenta, "'", "''") & "' and  PRESTAMOS.IdKatios='" & gsIdKatios & "'"
        lsql &= " FOR XML AUTO, TYPE"
        lError = 0
        loError = ""

        ' Reset for the same reason as in get_MovimientosHistoricos, because the command is shared
        ' with earlier calls.
        oCmdEjecutar.CommandType = CommandType.Text
        oCmdEjecutar.Parameters.Clear()
        oXML = oSQL.sql_SeleccionRegistrosXMLTrx(lsql, oCmdEjecutar, lError, loError)


        If lError = 0 Then

            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>")
            Return oXML
        End If

    End Function

    Public Function get_AdicionalesPrestamo(ByVal isIdCuenta As String) As Xml.XmlDocument
        Dim lError As Long
        Dim loError As String

        Dim oSQL As New GSQL(gsConexion)

        Dim lsql As String = String.Empty
        Dim oXML As New Xml.XmlDocument
        ' Instead of a join, a correlated FOR XML AUTO, TYPE subquery embeds each loan's captures
        ' as typed XML inside the loan element, so the loan row is not repeated once per capture.
        ' This variant uses its own connection, outside any transaction.
        lsql = " SELECT Prestamos.*,"
        lsql &= " (SELECT VCD.IdCaptura,VCD.Valor AS ValorVCD, VCD.Descripcion as DescripcionVCD FROM ValoresCapturasDinamicas VCD WITH(NOLOCK) WHERE VCD.NoProducto = Prestamos.Solicitud and  "
        lsql &= " VCD.IdKatios='" & gsIdKatios & "' FOR XML AUTO, TYPE)"
        lsql &= " FROM PRSTMS Prestamos WITH(NOLOCK) WHERE  Prestamos.IdPrestamo = '" & Replace(isIdCuenta, "'", "''") & "' and Prestamos.IdKatios='" & gsIdKatios & "' FOR XML AUTO, TYPE"
        lError = 0
        loError = ""


        oXML = oSQL.sql_SeleccionRegistrosXML(lsql, lError, loError)


        If lError = 0 Then

            Return oXML
        Else
            oXML.LoadXml("<RESPUESTA><ERROR>NO SE PUDO TRAER LA INFORMACION </ERROR></RESPUESTA>")
            Return oXML
        End If


    End Function


    ''' <summary>
    ''' Reads the loan on a plain command with no transaction. The connection is closed before each
    ''' of the three returns.
    ''' </summary>
    Public Function get_OPrestamo(ByVal isCtivo As String, Optional tipo As String = "1") As PRSTSM
        Dim lError As Long
        Dim loError As String
        Dim goNodo As Xml.XmlNode
        Dim goSerializador As Xml.Serialization.XmlSerializer
        Dim goEsc As IO.StringReader
        Dim goReader As Xml.XmlTextReader

        Dim oSQL As New GSQL(gsConexion)


        Dim oCmd As SqlCommand

        Dim oParam As New SqlParameter 'Parametro usado en los comandos sql

        ' crearComando is used instead of crearTransaccion, so nothing needs committing.
        oCmd = oSQL.crearComando(lError, loError)
        If oCmd Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_GETPRESTAMO"

        oParam = oCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        oParam.Value = gsIdKatios


        oParam = oCmd.Parameters.Add("@IdPrestamo ", SqlDbType.Decimal)
        oParam.Value = isCtivo

        oParam = oCmd.Parameters.Add("@Tipo ", SqlDbType.Int)
        oParam.Value = tipo


        Dim oXML As New Xml.XmlDocument


        oXML = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, lError, loError, False)

        If Not oXML.DocumentElement Is Nothing Then


            Dim oPrestamo As New PRSTSM

            For Each goNodo In oXML.DocumentElement.ChildNodes

                goSerializador = New Xml.Serialization.XmlSerializer(oPrestamo.GetType)
                goEsc = New IO.StringReader(goNodo.OuterXml)
                goReader = New Xml.XmlTextReader(goEsc)

                oPrestamo = CType(goSerializador.Deserialize(goReader), PRSTSM)

            Next

            If oXML.DocumentElement.ChildNodes.Count > 0 Then

                'carga los datos adminsitrativos del credito
                Try
                    ' Administrative data is loaded through oCmd before the connection is closed;
                    ' closing first would leave it no open connection to use.
                    oPrestamo.cargarAdministrativos(oCmd, lError)
                Catch ex As Exception

                End Try


                Me.cargarPRSTMSCC(oPrestamo, oXML)
                oSQL.closeConnection()
                Return oPrestamo

            Else
                oSQL.closeConnection()
                Return Nothing
            End If


        Else
            oSQL.closeConnection()
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' buscar duplicados
    ''' </summary>
    ''' <param name="idKatios">Empresa</param>
    ''' <param name="Tipo">valor numerico del tipo de proceso que se va a consultar</param>
    Public Function empresa_DuplicadosSolicitud(ByVal idKatios As String, ByVal Tipo As Integer, ByVal Placa As String, ByVal sSolicitud As String, ByVal NDoc As String) As String
        ' Uses the idKatios argument instead of gsIdKatios, so the company can differ from the
        ' current one. It returns whatever value the procedure query yields, or Nothing when no
        ' command could be created.
        Dim lError As Long
        Dim loError As String = ""
        Dim lsql As String = ""
        Dim oSQL As New GSQL(gsConexion)
        Dim oParam As New SqlParameter
        Dim oXML As New Xml.XmlDocument

        Dim oCmd As SqlCommand
        oCmd = oSQL.crearComando(lError, loError)
        If oCmd Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.CommandText = "SP_ValidarIndicadores"

        oParam = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParam.Value = idKatios
        oParam = oCmd.Parameters.Add("@SOL", SqlDbType.VarChar)
        oParam.Value = sSolicitud
        oParam = oCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
        ' The integer Tipo is sent as VarChar, so 3 travels as the text "3"; Placa is sent as
        ' @Obs.
        oParam.Value = Tipo
        oParam = oCmd.Parameters.Add("@Obs", SqlDbType.VarChar)
        oParam.Value = Placa
        oParam = oCmd.Parameters.Add("@NDocUsuario", SqlDbType.VarChar)
        oParam.Value = NDoc
        Return oSQL.sql_valorSPQuery(oCmd, lError, loError)
    End Function


    ''' <summary>
    ''' Value at sFechaUP of a sold loan's remaining instalments in project idProyecto,
    ''' discounted at the rate of the last DTF adjustment, or at the sale rate when there is none.
    ''' </summary>
    Public Function ValorAlDia(ByVal idkatios As String, ByVal sIdPrestamo As String, ByVal sFechaUP As String, ByVal idProyecto As String) As Decimal
        ' Expects the sale document to contain a RESPUESTA/VXF node. An error document has no such
        ' node, so xVXF is Nothing and reading its attributes throws.
        Dim xVXF As Xml.XmlNode = get_VentaPrestamo(sIdPrestamo, idProyecto).SelectSingleNode("RESPUESTA/VXF")
        ' sFechaUP is parsed with CDate under the current culture. The rate lookup is keyed by the
        ' loan, the sale's CuentaOrden and the TDocF and NDoc attributes of that node.
        Dim sTasa As String = getDTFTasaUltimoAjuste(CDate(sFechaUP), sIdPrestamo, xVXF.Attributes("CuentaOrden").Value, xVXF.Attributes("TDocF").Value, xVXF.Attributes("NDoc").Value)
        ' A non-numeric result, such as an empty string, means no adjustment rate was found, and
        ' the sale's own TasaVenta attribute is used instead.
        If Not IsNumeric(sTasa) Then sTasa = xVXF.Attributes("TasaVenta").Value
        ' The loan object is built from the XML text of the loan read with tipo "1", and the
        ' project is passed through so the valuation is tied to idProyecto.
        Dim oPrestamo As New PRSTSM(idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, get_OPrestamoXML(sIdPrestamo, URLBase, "1", False, "", True).OuterXml, False, True, "", "", "", Nothing, True, idProyecto)
        ' The rate is converted with CDec, so it must be numeric text under the current culture. 0
        ' is passed as the third argument.
        Return oPrestamo.valorAldia(CDate(sFechaUP), CDec(sTasa), 0, idProyecto)
    End Function

End Class
