' Handles project changes for sales, purchases, payments and adjustments. Each public entry point
' deserializes a project string with serializarProyecto and dispatches on the process name. The
' write paths wrap this work in a transaction opened by GSQL.crearTransaccion, committing when
' ErrCode stays 0 and rolling back otherwise. Sales also read two per-instance flags from the
' Katios table (VParciales, MProyectos) that decide which transaction node of the product's
' configuration is used, and cargarConfiguracionVenta reports the same flags as XML. Payment dates
' are checked against each loan's last recorded payment, and adjustment details are bulk-loaded
' through a DataTable filled row by row.
Imports System.Xml
Imports ElraZo
Imports Trace
Imports PrisaDex

Partial Public Class FRNKatios


    ''' <summary>
    ''' Returns an XML response document, or Nothing when no transaction could be opened. For sales,
    ''' tipo selects the action: 1 registers sold installments, 2 a state change, any other value a
    ''' transaction change. It is compared with numbers, so non-numeric text throws and ends in
    ''' ERROR 10003. Every failure path, including the 10001 configuration errors, reaches the
    ''' caller only as ERROR 10003, and ErrStr is never returned.
    ''' </summary>
    Public Function ModificarProyecto(ByVal isProyecto As String, ByVal sXMLDefiniciones As String, ByVal isIdProceso As String, ByVal tipo As String) As XmlDocument
        Dim ErrCode As Long
        Dim ErrStr As String
        Dim oProyecto As Proyecto
        Dim xRta As XmlDocument
        Dim xtemp As XmlDocument
        Dim xRtaTotales As New XmlDocument
        Dim xDefiniciones As XmlDocument
        Dim ComandoSql As SqlClient.SqlCommand
        Dim xTrxs As XmlDocument = New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oNodoTrx As XmlNode

        'Se incializa la transacc
        ComandoSql = oGSQL.crearTransaccion(ErrCode, ErrStr)
        'se cierra la transacc eracias 2
        If ComandoSql Is Nothing Then
            ' Without a command there is no transaction to roll back, so the connection is only
            ' closed and the caller gets Nothing instead of an error document.
            oGSQL.closeConnection()
            Return Nothing
        End If

        xtemp = New XmlDocument
        Try
            ' Deserialization is inside the Try, so a malformed project string rolls back and
            ' yields ERROR 10003. The object is later narrowed to ProyVentas or ProyCompra, which
            ' fails the same way if the process name and the content disagree.
            oProyecto = serializarProyecto(isProyecto, isIdProceso)
            xDefiniciones = New XmlDocument
            Dim sProyecto As String

            Select Case (isIdProceso)
                Case "VENTA"
                    'Txs Get Obj
                    Dim sParam As String
                    Dim aplicaVentaParciales As Boolean
                    Dim aplicaMProyectos As Boolean
                    Try
                        aplicaVentaParciales = True
                        aplicaMProyectos = False
                        sParam = "SELECT VParciales FROM Katios WHERE IDKATIOS='" & Idkatios & "'"
                        ' Each flag is read with a separate query. If either query throws, both
                        ' fall back to partial sales on and multiple projects off, so an
                        ' unreadable configuration behaves like the VParciales-only setup.
                        aplicaVentaParciales = ejecutarQueryGenerico(sParam, "2", "0")
                        sParam = "SELECT MProyectos FROM Katios WHERE IDKATIOS='" & Idkatios & "'"
                        aplicaMProyectos = ejecutarQueryGenerico(sParam, "2", "0")
                    Catch ex As Exception
                        aplicaVentaParciales = True
                        aplicaMProyectos = False
                    End Try
                    Dim isVentaSegunPAs As Boolean = False
                    ' Both flags on is treated as an exclusive configuration: with tipo 1 it stops
                    ' before any registration with error 10001.
                    If aplicaVentaParciales And aplicaMProyectos Then isVentaSegunPAs = True

                    Dim oProyVentas As ProyVentas = oProyecto
                    ' Only the first detail row identifies the loan. The whole project is passed
                    ' to the registrar methods, but the loan object, its product and its state all
                    ' come from this single IdPrestamo.
                    sProyecto = oProyVentas.Detalle(0).IdPrestamo
                    xDefiniciones.LoadXml(sXMLDefiniciones)
                    Dim oPresta = get_OPrestamoObj(sProyecto, "")
                    If tipo = 1 Then
                        If Not isVentaSegunPAs Then

                            If Not oProyVentas.Detalle(0) Is Nothing Then
                                ' The product configuration is read through the transaction
                                ' command. Its Trxs attribute holds an XML fragment parsed into
                                ' xtemp, whose TRX children are matched by TRX name and by a TIPO
                                ' equal to the loan state, trimmed at the end and upper-cased.
                                xTrxs = empresa_DProductosxFondoTrx(oPresta.Producto, ComandoSql)
                                '' AQUI hay que determinarl el tipo de venta: 
                                xtemp.LoadXml(xTrxs.SelectSingleNode("/RESPUESTA/row/@Trxs").InnerText)
                                ' With only partial sales, a loan with IdCuentaOrden set (not
                                ' empty and not "0") needs a REVENTA node, and any other loan a
                                ' VENTA node. Example: IdCuentaOrden "15" and IdEstado "vigente "
                                ' look up TRX[@TRX='REVENTA' and @TIPO='VIGENTE'].
                                If aplicaVentaParciales And Not aplicaMProyectos Then
                                    If oPresta.IdCuentaOrden <> "0" And oPresta.IdCuentaOrden <> "" Then
                                        If xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='REVENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']") IsNot Nothing Then
                                            ' lleva cuenta de terceros
                                            oNodoTrx = xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='REVENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']")
                                            xRtaTotales = oPresta.registrarCuotasVendidas(oProyVentas, xDefiniciones, gsConexion, oNodoTrx)
                                        Else
                                            ' A missing node leaves xRtaTotales empty and ErrCode
                                            ' at 10001, which triggers the rollback below.
                                            ErrCode = 10001
                                            ErrStr = "Configuración sin aplican en XML Producto"
                                        End If
                                    Else ' como estaba antes
                                        If xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']") IsNot Nothing Then
                                            oNodoTrx = xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']")
                                            xRtaTotales = oPresta.registrarCuotasVendidas(oProyVentas, xDefiniciones, gsConexion, oNodoTrx)
                                        Else
                                            ErrCode = 10001
                                            ErrStr = "Configuración sin aplican en XML Producto"
                                        End If
                                    End If
                                ElseIf aplicaVentaParciales = False And aplicaMProyectos Then
                                    If oPresta.IdCuentaOrden <> "0" And oPresta.IdCuentaOrden <> "" Then
                                        ErrCode = 10001
                                        ErrStr = "Configuración sin aplican en XML Producto"
                                    Else ' como estaba antes
                                        If xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']") IsNot Nothing Then
                                            oNodoTrx = xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']")
                                            xRtaTotales = oPresta.registrarCuotasVendidas(oProyVentas, xDefiniciones, gsConexion, oNodoTrx)
                                        Else
                                            ErrCode = 10001
                                            ErrStr = "Configuración sin aplican en XML Producto"
                                        End If
                                    End If
                                ElseIf aplicaVentaParciales = False And aplicaMProyectos = False Then
                                    If oPresta.IdCuentaOrden <> "0" And oPresta.IdCuentaOrden <> "" Then
                                        ErrCode = 10001
                                        ErrStr = "Configuración sin aplican en XML Producto"
                                    Else ' como estaba antes
                                        If xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']") IsNot Nothing Then
                                            oNodoTrx = xtemp.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & oPresta.IdEstado.TrimEnd().ToUpper & "']")
                                            xRtaTotales = oPresta.registrarCuotasVendidas(oProyVentas, xDefiniciones, gsConexion, oNodoTrx)
                                        Else
                                            ErrCode = 10001
                                            ErrStr = "Configuración sin aplican en XML Producto"
                                        End If
                                    End If

                                    'FIN de los cambios para el proyecto de multiples proyectos por operacion
                                End If
                            End If
                        Else
                            ' Both flags on: nothing is registered and the transaction is rolled
                            ' back.
                            ErrCode = 10001
                            ErrStr = "Configuración de ventas excluyente"
                        End If
                    ElseIf tipo = 2 Then
                        ' tipo 2 and other values skip the flag and configuration checks. They set
                        ' ErrCode 0, so unless the registrar throws, the transaction commits
                        ' whatever it returns.
                        xRtaTotales = oPresta.registrarModificacionEstado(oProyVentas)
                        ErrCode = 0
                    Else
                        'Txs Get Obj
                        xRtaTotales = oPresta.registrarModificacionTRX(oProyVentas, xDefiniciones)
                        ErrCode = 0
                    End If
                Case "COMPRA"
                    Dim oProyCompra As ProyCompra = oProyecto
                    ' Purchases ignore the flags and the product configuration. As with sales, the
                    ' loan comes from the first detail row.
                    sProyecto = oProyCompra.Detalle(0).IdPrestamo
                    xDefiniciones.LoadXml(sXMLDefiniciones)
                    Dim oPresta = get_OPrestamoObj(sProyecto, "")
                    xRtaTotales = oPresta.registrarModificacionTRXCompra(oProyCompra, xDefiniciones)
                    ErrCode = 0
            End Select


            ' A process name other than VENTA or COMPRA falls through with xRtaTotales still the
            ' empty document from its declaration and ErrCode as crearTransaccion left it. On
            ' error the response is replaced by a fixed ERROR 10003 document, so ErrCode and
            ' ErrStr are not passed on.
            If ErrCode <> 0 Then
                ' Rollback
                ComandoSql.Transaction.Rollback()
                oGSQL.closeConnection()
                xRtaTotales.LoadXml("<RESPUESTA><ERROR>10003</ERROR></RESPUESTA>")
                xRta = xRtaTotales
            Else
                ' Commit 
                ComandoSql.Transaction.Commit()
                oGSQL.closeConnection()
                xRta = xRtaTotales
            End If

        Catch ex As Exception
            ' An exception after the transaction opened lands here and gets the same ERROR 10003
            ' response. This includes LoadXml of the definitions or of the Trxs fragment.
            ComandoSql.Transaction.Rollback()
            oGSQL.closeConnection()
            xRtaTotales.LoadXml("<RESPUESTA><ERROR>10003</ERROR></RESPUESTA>")
            xRta = xRtaTotales
        End Try
        Return xRta
    End Function

    ''' <summary>
    ''' Opens a transaction, deserializes the project and, for PAGO only, updates payment details
    ''' through a new PRSTSM bound to gsIdKatios. ErrCode is set only by crearTransaccion, so the
    ''' commit or rollback decision rests on that value. Any other process name leaves xRtaTotales
    ''' unset, so with ErrCode 0 it commits and returns Nothing.
    ''' </summary>
    Public Function registrarDetalleProyectoUpdate(ByVal isProyecto As String, ByVal isIdProceso As String) As XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim oProyecto As Proyecto
        Dim xProy As New ListaCuentas(gsConexion, gsIdKatios)
        Dim oPrestamo As New PRSTSM
        Dim xRtaTotales As XmlDocument
        Dim ComandoSql As SqlClient.SqlCommand
        Dim ErrCode As Long
        Dim sEjecucion As String
        'Se incializa la transacc
        ComandoSql = oGSQL.crearTransaccion(ErrCode, sEjecucion)

        'se cierra la transacc eracias 2
        If ComandoSql Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()
        Try
            oPrestamo.IdKatios = gsIdKatios
            oProyecto = serializarProyecto(isProyecto, isIdProceso)

            Select Case (isIdProceso)
                Case "PAGO"
                    ' gsConexion is passed rather than ComandoSql, so whether this update joins
                    ' the open transaction depends on registrarProYPagoUpdate.
                    xRtaTotales = oPrestamo.registrarProYPagoUpdate(oProyecto, gsConexion)
            End Select

            If ErrCode <> 0 Then
                ' Rollback
                ComandoSql.Transaction.Rollback()
                oGSQL.closeConnection()
                ' The description is ErrCode and sEjecucion joined without a separator, so 5 and
                ' "timeout" give "5timeout".
                Return oGlobales.ArmarRtaError("10003", ErrCode & sEjecucion)
            Else
                ' Commit 
                ComandoSql.Transaction.Commit()
                oGSQL.closeConnection()
                Return xRtaTotales
            End If

        Catch ex As Exception
            ComandoSql.Transaction.Rollback()
            oGSQL.closeConnection()
            ' Unlike ModificarProyecto, the exception message is returned in the error response.
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the loan's FechaUltimoPago as text when it is strictly later than the detail's
    ''' FPago, or "" when no row matches or the value is NULL. Equal dates count as valid: a last
    ''' payment and an FPago on the same day give "". It opens its own connection, so it reads
    ''' outside any open transaction, with NOLOCK and bound parameters.
    ''' </summary>
    Public Function getIsDatePost_Pago(ByVal oProyPagoDetalle As ProYPagoDetalle) As String
        Dim sQuery, rta As String

        sQuery = "select  FechaUltimoPago " & _
                    "from PrstmsSaldos with(nolock) where IdPrestamo = @IdPrestamo" & _
                    " and FechaUltimoPago > @FPago"
        rta = ""
        Try
            Using oConexion As New SqlClient.SqlConnection(gsConexion)
                Using oComando As New SqlClient.SqlCommand(sQuery, oConexion)
                    oComando.Parameters.AddWithValue("@IdPrestamo", oProyPagoDetalle.IdPrestamo)
                    oComando.Parameters.AddWithValue("@FPago", oProyPagoDetalle.FPago)
                    oConexion.Open()
                    ' ExecuteScalar reads the first column of the first row, so if several rows
                    ' matched, only one date is reported.
                    Dim oValor As Object = oComando.ExecuteScalar()
                    If oValor IsNot Nothing AndAlso Not IsDBNull(oValor) Then
                        rta = Convert.ToString(oValor)
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' A failed query is passed on to the caller, so the date check does not let that
            ' detail through.
            Throw
        End Try

        Return rta

    End Function


    ''' <summary>
    ''' Returns ERROR 0 when no checked detail is dated before its loan's last payment, ERROR 1 with
    ''' the messages and loan ids otherwise, and ERROR -1 on any exception. Details with
    ''' StatusDetalle "1" are not checked.
    ''' </summary>
    Public Function validarFechasAnterioresAlPago(ByVal isProyecto As String) As XmlDocument
        Dim oProy As ProyPagos
        Dim rta As String
        Dim sFechaUltimoPago As String
        Dim xRta As New XmlDocument
        Dim existe As Boolean = False
        Dim idPrestamos As String = ""

        Try
            oProy = serializarProyecto(isProyecto, "PAGO")
            For Each oProyDetalle As ProYPagoDetalle In oProy.Detalle
                If oProyDetalle.StatusDetalle <> "1" Then

                    sFechaUltimoPago = getIsDatePost_Pago(oProyDetalle)
                    If sFechaUltimoPago <> "" Then
                        existe = True
                        ' Each message ends with " %" as a separator and each id with a comma, so
                        ' late loans 10 and 20 give CR "10,20,". rta starts as Nothing, which &
                        ' treats as empty text.
                        rta &= "La fecha del detalle: " & oProyDetalle.Memo & " debe ser mayor o igual a la fecha de último pago: " & sFechaUltimoPago & " %"
                        idPrestamos &= oProyDetalle.IdPrestamo & ","
                    End If
                End If
            Next

            If existe Then
                ' rta and idPrestamos are escaped before they are inserted, so a Memo containing
                ' "<" or "&" is kept as text.
                xRta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(rta) & "</DESCRIPCION><CR>" & System.Security.SecurityElement.Escape(idPrestamos) & "</CR></RESPUESTA>")
            Else
                xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            End If

            Return xRta
        Catch ex As Exception
            ' Exceptions, including those rethrown by getIsDatePost_Pago, end in this fixed
            ' message with no details.
            Dim Errores As New XmlDocument
            Errores.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & "EXCEPCION EN VALIDAR FECHAS ANTERIORES" & "</DESCRIPCION></RESPUESTA>")
            Return Errores
        End Try
    End Function

    ''' <summary>
    ''' Builds a PARAMETROS string from the same two flags ModificarProyecto reads, with the same
    ''' fallback; ACTUALIZA is always TRUE. Example: VParciales on and MProyectos off give
    ''' &lt;PARAMETROS&gt;&lt;VPARCIALES&gt;TRUE&lt;/VPARCIALES&gt;&lt;MPROYECTOS&gt;FALSE&lt;/MPROYECTOS&gt;&lt;ACTUALIZA&gt;TRUE&lt;/ACTUALIZA&gt;&lt;/PARAMETROS&gt;.
    ''' </summary>
    Public Function cargarConfiguracionVenta() As String
        Try
            Dim aplicaVentaParciales As Boolean
            Dim aplicaMProyectos As Boolean
            Dim sParam As String
            Try
                aplicaVentaParciales = True
                aplicaMProyectos = False
                sParam = "SELECT VParciales FROM Katios WHERE IDKATIOS='" & Idkatios & "'"
                aplicaVentaParciales = ejecutarQueryGenerico(sParam, "2", "0")
                sParam = "SELECT MProyectos FROM Katios WHERE IDKATIOS='" & Idkatios & "'"
                aplicaMProyectos = ejecutarQueryGenerico(sParam, "2", "0")
            Catch ex As Exception
                aplicaVentaParciales = True
                aplicaMProyectos = False
            End Try
            Dim xml As String
            xml = "<PARAMETROS>"
            If aplicaVentaParciales Then
                xml = xml & "<VPARCIALES>TRUE</VPARCIALES>"
            Else
                xml = xml & "<VPARCIALES>FALSE</VPARCIALES>"
            End If
            If aplicaMProyectos Then
                xml = xml & "<MPROYECTOS>TRUE</MPROYECTOS>"
            Else
                xml = xml & "<MPROYECTOS>FALSE</MPROYECTOS>"
            End If
            xml = xml & "<ACTUALIZA>TRUE</ACTUALIZA>"
            xml = xml & "</PARAMETROS>"
            Return xml
        Catch ex As Exception
            ' Reached only if building the string itself fails, since the flag reads have their
            ' own fallback.
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Opens a transaction and, for AJUSTE, bulk-loads the detail rows given in sDetalles as a
    ''' RESPUESTA/row document. The ERROR code inside xRtaCmd is not checked, so when
    ''' crearTransaccion left ErrCode at 0 a failed bulk load still commits and its ERROR 1000
    ''' document is returned. Any other process name returns an empty document.
    ''' </summary>
    Public Function registrarDetalleProyectoBulk(ByVal isProyecto As String, ByVal isIdProceso As String, ByVal isCuentaDestino As String, ByVal sDetalles As String) As XmlDocument
        Dim oProyecto As Proyecto
        Dim oGSQL As New GSQL(gsConexion)
        Dim xDetalle As New XmlDocument
        Dim xRtaCmd As New XmlDocument

        Dim ComandoSql As SqlClient.SqlCommand
        Dim ErrCode As Long
        Dim sEjecucion As String
        'Se incializa la transacc
        ComandoSql = oGSQL.crearTransaccion(ErrCode, sEjecucion)
        'se cierra la transacc eracias 2
        If ComandoSql Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance()

        'Txs Get Definiciones
        Try
            oProyecto = serializarProyecto(isProyecto, isIdProceso)

            xDetalle.LoadXml(sDetalles)
            Select Case (isIdProceso)
                Case "AJUSTE"
                    ' oProyecto is narrowed to ProyAjustes here; a project of another kind throws
                    ' and is answered with ERROR 10003.
                    xRtaCmd = cargarBulkDetalleAjustes(oProyecto, xDetalle)
            End Select

            If ErrCode <> 0 Then
                ' Rollback
                ComandoSql.Transaction.Rollback()
                oGSQL.closeConnection()
                Return oGlobales.ArmarRtaError("10003", ErrCode & sEjecucion)
            Else
                ' Commit 
                ComandoSql.Transaction.Commit()
                oGSQL.closeConnection()
                Return xRtaCmd
            End If

        Catch ex As Exception
            ComandoSql.Transaction.Rollback()
            oGSQL.closeConnection()
            Return oGlobales.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills a DataTable from each RESPUESTA/row of xDetalle, copying Ctivo, CodCtivo and Proyecto
    ''' from the project and the ids from the row, then writes it to ProyAjustesDetalle with
    ''' SqlBulkCopy. The bulk copy is built from a connection string, so it opens its own connection
    ''' and its insert is not part of the caller's GSQL transaction. FireTriggers makes insert
    ''' triggers run, which bulk copy skips by default.
    ''' </summary>
    Private Function cargarBulkDetalleAjustes(ByVal oProyAjuste As ProyAjustes, ByVal xDetalle As XmlDocument) As XmlDocument
        we7Trace.GetInstance.escribir(TraceNivel.DESTRUCTOR_, "cargarBulkDetalleAjustes", "Inicio BulkCopy Proyecto =" & oProyAjuste.Ctivo)
        Dim dt As New DataTable

        Dim oAjuste As ProyAjustesDetalle
        Dim xResult As New XmlDocument
        Dim oDestinationConnection As New SqlClient.SqlBulkCopy(Conexion, SqlClient.SqlBulkCopyOptions.FireTriggers)
        Dim cr As XmlNode


        Try
            With dt.Columns
                ' Column order must match the value order in cargarBulKCopyDetalleProyectoDR and
                ' the ordinal mappings below. Values are converted to these types when each row is
                ' added.
                .AddRange(New DataColumn() {New DataColumn("IdKatios", GetType(String)), _
                                            New DataColumn("Ctivo", GetType(String)), _
                                            New DataColumn("CodCtivo", GetType(Decimal)), _
                                            New DataColumn("IdPrestamo", GetType(Decimal)), _
                                            New DataColumn("Proyecto", GetType(String)), _
                                            New DataColumn("Memo", GetType(String)), _
                                            New DataColumn("StatusDetalle", GetType(Integer)), _
                                            New DataColumn("DescripcionStatus", GetType(String)), _
                                            New DataColumn("IdDiario", GetType(Decimal)), _
                                            New DataColumn("IdDiarioTRX", GetType(String))})
            End With


            For Each cr In xDetalle.SelectNodes("RESPUESTA/row")
                oAjuste = New ProyAjustesDetalle
                oAjuste.Ctivo = oProyAjuste.Ctivo
                oAjuste.CodCtivo = oProyAjuste.CodCtivo
                oAjuste.Proyecto = oProyAjuste.Proyecto
                ' A row without IDPRESTAMO or IDDIARIO makes Attributes return Nothing, and
                ' reading Value throws, so the whole batch ends with ERROR 1000.
                oAjuste.IdPrestamo = cr.Attributes("IDPRESTAMO").Value
                ' IDDIARIO fills the IdDiarioTRX column; the IdDiario column stays null.
                oAjuste.IdDiarioTRX = cr.Attributes("IDDIARIO").Value
                ' A row that fails to convert (for example, a non-numeric IDPRESTAMO for the
                ' Decimal column) stops the batch, so no row is written and ERROR 1000 is returned.
                If Not cargarBulKCopyDetalleProyectoDR(oAjuste, dt) Then Throw New Exception("Error al agregar IdPrestamo = " & oAjuste.IdPrestamo)
            Next


            ' Each source ordinal n goes to destination ordinal n+1, so destination column 0 gets
            ' no value from the batch and must be filled by the table itself. For example, source
            ' 3 (IdPrestamo) lands in destination 4.
            oDestinationConnection.ColumnMappings.Clear()
            oDestinationConnection.ColumnMappings.Add(0, 1)
            oDestinationConnection.ColumnMappings.Add(1, 2)
            oDestinationConnection.ColumnMappings.Add(2, 3)
            oDestinationConnection.ColumnMappings.Add(3, 4)
            oDestinationConnection.ColumnMappings.Add(4, 5)
            oDestinationConnection.ColumnMappings.Add(5, 6)
            oDestinationConnection.ColumnMappings.Add(6, 7)
            oDestinationConnection.ColumnMappings.Add(7, 8)
            oDestinationConnection.ColumnMappings.Add(8, 9)
            oDestinationConnection.ColumnMappings.Add(9, 10)
            oDestinationConnection.DestinationTableName = "ProyAjustesDetalle"

            ' When xDetalle has no rows, an empty table is written and ERROR 0 is still returned.
            oDestinationConnection.WriteToServer(dt)

            xResult.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")

        Catch ex As Exception
            xResult.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
        Finally
            ' Close runs on both success and failure, releasing the bulk copy's own connection.
            oDestinationConnection.Close()
        End Try
        Return xResult
    End Function

    ''' <summary>
    ''' Appends one DataRow for the detail and reports failure as False instead of throwing, so
    ''' cargarBulkDetalleAjustes decides how to fail. IdKatios comes from gsIdKatios, not from the
    ''' detail. The entries passed as Nothing (Memo, StatusDetalle, DescripcionStatus, IdDiario)
    ''' take the column default, DBNull since none is set.
    ''' </summary>
    Public Function cargarBulKCopyDetalleProyectoDR(ByRef oProyAjustesDetalle As ProyAjustesDetalle, ByRef dt As DataTable) As Boolean
        Dim bStatus As Boolean = True
        we7Trace.GetInstance.escribir(TraceNivel.DESTRUCTOR_, "cargarBulKCopyDetalleProyecto", "Inicio BulkCopy IdPrestamo =" & oProyAjustesDetalle.IdPrestamo)


        Try
            With dt.Rows
                ' Adding converts each value to its column type, so IdPrestamo "12A" for the
                ' Decimal column throws here and is caught below.
                .Add(New Object() {gsIdKatios, oProyAjustesDetalle.Ctivo, oProyAjustesDetalle.CodCtivo, oProyAjustesDetalle.IdPrestamo, oProyAjustesDetalle.Proyecto, Nothing, Nothing, Nothing, Nothing, oProyAjustesDetalle.IdDiarioTRX})
            End With
        Catch ex As Exception
            we7Trace.GetInstance.escribir(TraceNivel.DESTRUCTOR_, "cargarBulKCopyDetalleProyecto", "Error al agregar IdPrestamo = " & oProyAjustesDetalle.IdPrestamo & " Mensaje = " & ex.Message)
            bStatus = False
        End Try

        we7Trace.GetInstance.escribir(TraceNivel.DESTRUCTOR_, "cargarBulKCopyDetalleProyecto", "Fin BulkCopy IdPrestamo =" & oProyAjustesDetalle.IdPrestamo)

        Return bStatus
    End Function

End Class
