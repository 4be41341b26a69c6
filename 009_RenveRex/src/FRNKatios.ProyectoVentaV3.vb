' Runs a loan-sale project, selling each active detail in its own SQL transaction and rolling the
' outcome of every detail into one XML answer and a project state. The project first gets a parent
' diary entry, created with type "0507" when IdDiario is 0, and is marked PROC. Each detail then
' gets a child diary entry, an optional disbursement, a check against active VENTAXFONDO sales,
' the sale through the loan object and an accounting entry, and its transaction is then committed
' or rolled back. Errors in a detail are counted rather than thrown, so the loop keeps going. At
' the end the project becomes OKPRO or ERPRO, and the optional process record is closed at 100
' percent.
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns a RESPUESTA document. Its ERROR is 0 only when no detail failed and every detail was
    ''' counted as processed, and 10003 otherwise. The method returns Nothing when a detail's
    ''' transaction cannot be opened. When oProceso is given, its TDoc and NDoc become the acting
    ''' user, and its Avance, Estado and Archivo fields follow the loop. An exception while creating
    ''' the parent diary entry is raised before any Try, so it reaches the caller.
    ''' </summary>
    Public Function procesarVentaV3(ByVal ioProyectoVenta As PrisaDex.ProyVentas, ByVal sProyectoSerializado As String, Optional ByVal oProceso As PrisaDex.ProcesosEA = Nothing) As XmlDocument 'String
        Dim oRsp As New XmlDocument
        ' iLinea carries the numeric result codes of the calls below, where 0 means success. It is
        ' also passed to crearTransaccion and is reset to 1 after each transaction opens.
        Dim iLinea As Integer = 1
        ' iErrores counts failed details. Any value above zero sends the project to ERPRO at the
        ' end, even if other details committed.
        Dim iErrores As Integer = 0
        ' iCuantos is the divisor for progress. With an empty Detail list the loop body never
        ' runs, so this division is never reached.
        Dim iCuantos As Integer = ioProyectoVenta.Detalle.Count
        Dim iEstado As Integer = 0
        Dim iAvance As Integer = 0
        Dim oProyectoVenta As New PrisaDex.ProyVentas
        Dim vCmd As SqlCommand
        Dim msNumTran As String
        ' oGSQL is built once on gsConexion and opens a new command and transaction for every
        ' detail. Its closeConnection is called only on the path where no command comes back.
        Dim oGSQL As New GSQL(gsConexion)
        Dim xEMpresas As New XmlDocument
        Dim xmlDocTrxsPPal As New XmlDocument
        Dim rTransvnta As New XmlDocument
        Dim rTransDesembolso As XmlDocument
        Dim rCruceCxVCtivo As XmlDocument
        Dim oRNProceso As New RNProceso(gsIdKatios, TDocUsuarioActual, gsUsuarioActual)
        ' Tipo stays "P" only when the project has no details. Otherwise it becomes "H", and every
        ' detail's diary entry and sale are tagged with it.
        Dim Tipo As String = "P"
        ' IdDiarioVenta parents every detail's diary entry. With no details it stays "0", and that
        ' "0" is still passed to cambiarEstadoProyectos at the end.
        Dim IdDiarioVenta As String = "0"
        Dim msActualizacion As String
        Trace.we7Trace.GetInstance().setsNTrace("Procesar_Venta")
        'Obteniendo Configuracion Ventas para No permitir Ventas Parciales
        'Cuando VParciales es filter = ""
        'Cuando MProyectos se filtra que sea Automatico
        Dim bVParciales As Boolean
        Dim bMProyectos As Boolean
        Dim msQueryVentas As String
        ' With an empty Detail list none of this setup runs and the loop does nothing. iErrores is
        ' then 0 and iCountProcesados equals iCountDetalles at 0, so the closing block takes the
        ' OKPRO branch.
        If ioProyectoVenta.Detalle.Count > 0 Then
            Tipo = "H"
            If Not oProceso Is Nothing Then
                Me.TDocUsuarioActual = oProceso.TDoc
                Me.UsuarioActual = oProceso.NDoc
            End If
            ' An IdDiario of 0 means the project has no parent diary entry yet. A nonzero IdDiario
            ' is reused, so running the same project again does not create a second parent entry.
            If ioProyectoVenta.IdDiario = 0 Then
                ' Crear Transaccion Principal de Diario
                rTransvnta = crearTransaccionDiario("0507",
                                                    ioProyectoVenta.ValorNegociado,
                                                    ioProyectoVenta.TDocFondeador + "-" + ioProyectoVenta.NDocFondeador,
                                                    ioProyectoVenta.Nombre,
                                                    "6901", String.Empty, String.Empty, vCmd, "P", "0", "0", "", Me.TDocUsuarioActual, Me.gsUsuarioActual, "", "", "")
                ' A response without an IdDiario attribute on TRANSACCION means the parent entry
                ' was not created. This throw sits outside any Try, so the method ends before the
                ' project is marked PROC.
                If rTransvnta.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion principal de la venta")
                Else
                    IdDiarioVenta = rTransvnta.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                    ' The new parent id goes to updateStatusProyectoProceso together with the
                    ' project's Ctivo, CodCtivo and Proyecto keys, ahead of the PROC state change.
                    updateStatusProyectoProceso("PROYVENTA", IdDiarioVenta, ioProyectoVenta.Ctivo, ioProyectoVenta.CodCtivo, ioProyectoVenta.Proyecto)
                End If 'If rTransvnta.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing
            Else
                IdDiarioVenta = ioProyectoVenta.IdDiario
            End If 'Numero de Diario

            ' PROC marks the project as in progress. The closing block replaces it with OKPRO or
            ' ERPRO, but not when the method returns early from inside the loop.
            cambiarEstadoProyectos("PROYVENTA", IdDiarioVenta, "PROC")
        End If

        ' iCountProcesados counts details that committed plus details skipped by the status or
        ' ACTIVA filters. Matching iCountDetalles is the second condition for OKPRO.
        Dim iCountProcesados As Integer = 0
        Dim iCountDetalles As Integer = ioProyectoVenta.Detalle.Count

        Try
            'Consultar parametros de Ventas
            bVParciales = True
            bMProyectos = False

            'Bloque para Consultar y validar la Configuracion de Ventas Mezclada o Separadas (No Permitir Colocaciones Parciales)
            msQueryVentas = "SELECT VParciales FROM Katios WHERE IDKATIOS='" + Replace(Me.Idkatios, "'", "''") + "'"
            ' The query result is converted to Boolean on assignment. If either query or
            ' conversion throws, the Catch restores both defaults, which also discards a value
            ' already read.
            bVParciales = Me.ejecutarQueryGenerico(msQueryVentas, "2", "0")

            'Obteniendo Configuracion Ventas VentasXProyecto o Mezcladas
            msQueryVentas = "SELECT MProyectos FROM Katios WHERE IDKATIOS='" + Replace(Me.Idkatios, "'", "''") + "'"
            bMProyectos = Me.ejecutarQueryGenerico(msQueryVentas, "2", "0")

        Catch ex As Exception
            bVParciales = True
            bMProyectos = False
        End Try


        ' Each detail runs inside its own Try, so a failure is counted and the loop moves on to
        ' the next detail. Only a failed transaction open or the excluding configuration stops the
        ' loop, through a Return.
        For Each cVenta As PrisaDex.ProyVentasDetalle In ioProyectoVenta.Detalle
            Try
                If Not oProceso Is Nothing Then
                    ' Progress is taken before the counter moves, so with 4 details the reports
                    ' are 0, 25, 50 and 75, and 100 is set only at the end. The / operator divides
                    ' as Double and the result is rounded into an Integer, so with 3 details the
                    ' second report is 33 and the third is 67.
                    iAvance = (iEstado / iCuantos) * 100
                    oProceso.Avance = iAvance
                    updateProceso(oProceso)
                    iEstado += 1
                End If 'Array de avance de proceso
                ' Only details with StatusDetalle 0, 2 or 3 are worked. Any other status,
                ' including the 1 written on success, is counted as processed without touching the
                ' database.
                If cVenta.StatusDetalle = 2 OrElse cVenta.StatusDetalle = 0 OrElse cVenta.StatusDetalle = 3 Then

                    ' A detail whose Estado is Nothing or anything other than ACTIVA is also
                    ' counted as processed and left untouched.
                    If Not cVenta.Estado Is Nothing AndAlso cVenta.Estado = "ACTIVA" Then
                        ' Each detail gets its own command and transaction. Every exit path below
                        ' must commit or roll back and close its connection, because the next
                        ' detail replaces vCmd.
                        vCmd = oGSQL.crearTransaccion(iLinea, msActualizacion)
                        If vCmd Is Nothing Then
                            oGSQL.closeConnection()
                            ' Returning Nothing here skips the closing block, so the project stays
                            ' in PROC and the process record keeps its partial progress.
                            Return Nothing
                        End If 'If vCmd Is Nothing Then

                        iLinea = 1
                        ' The detail is reloaded for this one loan, and its first row then
                        ' replaces cVenta. The reprice values and the keys used in every later
                        ' status update therefore come from the stored record, not from the
                        ' caller's copy.
                        oProyectoVenta = get_ProYVentasC(ioProyectoVenta.Proyecto, 1, cVenta.IdPrestamo)
                        oRsp = New XmlDocument

                        Dim oPrestamo As PRSTSM = get_OPrestamoObj(cVenta.IdPrestamo, "")

                        'Pasar a la Transaccion los Datos de Reprecio de la venta
                        cVenta = oProyectoVenta.Detalle(0)

                        'Tomar en cuenta la decision del usuario para saber si se aplicaran los ajustes
                        If ioProyectoVenta.AplicaAjuste Then
                            ' tasaFija is stored as text and is the inverse of AplicaAjuste:
                            ' applying adjustments means "False".
                            cVenta.tasaFija = "False"
                        Else
                            cVenta.tasaFija = "True"
                        End If

                        '==================Obtener datos contables de configuracion para los creditos
                        'Consultando Configuracion Contable de Creditos
                        Dim stringTipoCaptacion As String

                        ' The sale transaction type is configured per product. The first
                        ' RESPUESTA/row of the product's configuration holds a TrxsPPal fragment,
                        ' which is parsed again for every detail and replaces the previous
                        ' content.
                        xEMpresas = Me.empresa_DProductosxFondo(oPrestamo.Producto)
                        Dim nodoEmpresa As XmlNode = xEMpresas.SelectSingleNode("/RESPUESTA/row")
                        xmlDocTrxsPPal.LoadXml(nodoEmpresa.SelectSingleNode("//TrxsPPal").InnerXml)

                        ' Together these checks require a TRX element with TRX='VENTA' and a
                        ' non-blank IDTRX. Any failure throws into the detail Catch, which rolls
                        ' back and marks the detail with status 2.
                        If xmlDocTrxsPPal.SelectSingleNode("//TRX[@TRX='VENTA']") Is Nothing Then
                            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                        End If

                        If xmlDocTrxsPPal.SelectSingleNode("//TRX[@TRX='VENTA' and @IDTRX]") Is Nothing Then
                            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                        End If

                        ' If several TRX elements carry VENTA, the first one in document order
                        ' supplies the IDTRX.
                        stringTipoCaptacion = xmlDocTrxsPPal.SelectSingleNode("//TRX[@TRX='VENTA']").Attributes.GetNamedItem("IDTRX").Value.Trim

                        If stringTipoCaptacion.Trim.Equals(String.Empty) Then
                            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                        End If

                        ' The child diary entry is for the negotiated sale value. It is tagged
                        ' with Tipo, parented by IdDiarioVenta and given this detail's command
                        ' vCmd.
                        rTransvnta = crearTransaccionDiario(stringTipoCaptacion, cVenta.VNegociadoV, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, "VENTA CREDITO " & oPrestamo.Descripcion, oPrestamo.IdPrestamo, String.Empty, ioProyectoVenta.FCompra, vCmd, Tipo, IdDiarioVenta, "0", "", "", "", "", "", "")
                        ' If the response has no ERROR node, reading InnerText throws and the
                        ' detail Catch handles it. Any value other than "0" is an explicit
                        ' failure.
                        If Not rTransvnta.SelectSingleNode("//ERROR").InnerText = "0" Then
                            Throw New Exception("Error creando transaccion en el diario")
                        Else
                            If rTransvnta.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                                Throw New Exception("Error al crear la transaccion")
                            Else
                                If rTransvnta.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                                    Throw New Exception("Error al crear la transaccion")
                                Else
                                    If rTransvnta.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                                        Throw New Exception("Error al crear la transaccion")
                                    End If
                                End If
                                ' msNumTran is the child diary id. It is passed to the
                                ' disbursement, the sale and the accounting call, and it is
                                ' written to the detail's status row on success.
                                msNumTran = rTransvnta.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                                'activos
                                Dim codctivo As String = rTransvnta.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                                Dim ctivo As String = rTransvnta.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
                            End If 'If rTransvnta.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing
                        End If 'If Not rTransvnta.SelectSingleNode("//ERROR").InnerText = "0"

                        ' Desembolso, Hacer el desembolso si esta en Creado
                        If oPrestamo.IdEstado.ToUpper.Trim() = "CREADO" Then
                            rTransDesembolso = New XmlDocument
                            ' FRNCmd is a class field, so from here on it holds the current
                            ' detail's command.
                            FRNCmd = vCmd
                            rTransDesembolso = prestamos_Desembolso(Me.TDocUsuarioActual, Me.gsUsuarioActual, Me.URLBase, oPrestamo.IdPrestamo, oPrestamo.CapitalInicial, Now, "Desembolso" & oPrestamo.Descripcion, "", "H", msNumTran, "", False, Date.MinValue, "")
                            ' The disbursement response can report failure in two ways, a nonzero
                            ' ERROR and a nonzero LACUM. Both are handled the same way: roll back,
                            ' close, mark the detail status 2 and leave the Try.
                            If Not rTransDesembolso.SelectSingleNode("//ERROR") Is Nothing Then
                                ' The text is converted to Integer on assignment. A non-numeric
                                ' value throws and lands in the detail Catch.
                                iLinea = rTransDesembolso.SelectSingleNode("//ERROR").InnerText
                                If iLinea <> 0 Then
                                    iErrores += 1
                                    If Not vCmd.Transaction Is Nothing Then
                                        vCmd.Transaction.Rollback()
                                    End If
                                    If vCmd.Connection.State = ConnectionState.Open Then
                                        vCmd.Connection.Close()
                                    End If
                                    updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error realizando desembolso", "")
                                    ' Error al hacer el desembolso descartar la transaccion
                                    oRsp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iLinea & "</DESCRIPCION></RESPUESTA>")
                                    ' Exit Try leaves the detail's Try block, so the loop
                                    ' continues with the next detail. oRsp holds the 10004 answer,
                                    ' but the method does not return it.
                                    Exit Try
                                End If
                            End If
                            If Not rTransDesembolso.SelectSingleNode("//LACUM") Is Nothing Then
                                iLinea = rTransDesembolso.SelectSingleNode("//LACUM").InnerText
                                If iLinea <> 0 Then
                                    iErrores += 1
                                    If Not vCmd.Transaction Is Nothing Then
                                        vCmd.Transaction.Rollback()
                                    End If
                                    If vCmd.Connection.State = ConnectionState.Open Then
                                        vCmd.Connection.Close()
                                    End If
                                    updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error realizando desembolso", "")
                                    ' Error al hacer el desembolso descartar la transaccion
                                    oRsp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iLinea & "</DESCRIPCION></RESPUESTA>")
                                    Exit Try
                                End If
                            End If

                            Try
                                ' When present, the disbursement's own diary id is copied to the
                                ' project's IdSeguimiento, so after the loop it holds the id of
                                ' the last disbursement. If DocumentElement or TRANSACCION is
                                ' missing, the exception is handled by the local Catch.
                                If Not rTransDesembolso.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario") Is Nothing Then
                                    ioProyectoVenta.IdSeguimiento = rTransDesembolso.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                                End If
                            Catch ex As Exception
                                iLinea = 1
                                iErrores += 1
                                If Not vCmd.Transaction Is Nothing Then
                                    vCmd.Transaction.Rollback()
                                End If
                                If vCmd.Connection.State = ConnectionState.Open Then
                                    vCmd.Connection.Close()
                                End If
                                updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error realizando desembolso", "")
                                ' Error al hacer el desembolso descartar la transaccion
                                oRsp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iLinea & "</DESCRIPCION></RESPUESTA>")
                                ' Continue For moves straight to the next detail. The error has
                                ' already been counted and the detail marked.
                                Continue For
                            End Try

                        End If 'Desembolso

                        Dim InfoActualizacion As New XmlDocument
                        Dim cantidadCreditosTrakeados As String
                        ' The two flags give four cases. Both True is rejected as an excluding
                        ' configuration. VParciales True with MProyectos False skips the check.
                        ' The other two cases count this loan's ACTIVO rows in VENTAXFONDO for
                        ' this Katios.
                        If bVParciales = True AndAlso bMProyectos = True Then
                            iErrores += 1
                            If Not vCmd.Transaction Is Nothing Then
                                vCmd.Transaction.Rollback()
                            End If
                            If vCmd.Connection.State = ConnectionState.Open Then
                                vCmd.Connection.Close()
                            End If
                            Dim oXmlError As New XmlDocument
                            oXmlError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR, LA CONFIGURACION DE VENTAS ES EXCLUYENTE</DESCRIPCION></RESPUESTA>")
                            updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error: La configuracion de ventas es excluyente", "")
                            ' Unlike other failures, this returns at once. Later details are not
                            ' attempted, earlier commits stay, and the project remains in PROC
                            ' because the closing block does not run. Both flags are fixed before
                            ' the loop, so the first detail to get this far ends the method.
                            Return oXmlError
                            'Consultar Creditos Traqueados en VentasxFondo
                        ElseIf bVParciales = True AndAlso bMProyectos = False Then
                            cantidadCreditosTrakeados = "0"
                        ElseIf bVParciales = False AndAlso bMProyectos = True Then
                            'Si la instalacion tiene VentasXProyecto y No Permite Ventas Parciales
                            msQueryVentas = "SELECT COUNT(IDPRESTAMO) FROM VENTAXFONDO WHERE IDPRESTAMO='" + Replace(oPrestamo.IdPrestamo, "'", "''") + "' AND IDKATIOS='" + Replace(Idkatios, "'", "''") + "' AND ESTADO='ACTIVO'"
                            cantidadCreditosTrakeados = Me.ejecutarQueryGenerico(msQueryVentas, "2", "0")
                        ElseIf bVParciales = False AndAlso bMProyectos = False Then
                            'Si la instalacion tiene Venta Mezclada y Permite ventas parciales
                            msQueryVentas = "SELECT COUNT(IDPRESTAMO) FROM VENTAXFONDO WHERE IDPRESTAMO='" + Replace(oPrestamo.IdPrestamo, "'", "''") + "' AND IDKATIOS='" + Replace(Idkatios, "'", "''") + "' AND ESTADO='ACTIVO'"
                            cantidadCreditosTrakeados = Me.ejecutarQueryGenerico(msQueryVentas, "2", "0")
                        End If

                        ' The count comes back as text and is compared as a number. One or more
                        ' active sales for the loan reject only this detail, and the loop
                        ' continues.
                        If cantidadCreditosTrakeados > 0 Then
                            iErrores += 1
                            If Not vCmd.Transaction Is Nothing Then
                                vCmd.Transaction.Rollback()
                            End If
                            If vCmd.Connection.State = ConnectionState.Open Then
                                vCmd.Connection.Close()
                            End If
                            Dim oXmlError As New XmlDocument
                            oXmlError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR, LA VENTA CONTIENE CREDITOS CON VENTAS ACTIVAS</DESCRIPCION></RESPUESTA>")
                            updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error: La venta contiene creditos con ventas activas", "")
                            Exit Try
                        End If

                        ' The sale runs on the same command under the child diary id.
                        ' InfoActualizacion is read afterwards for an IDTRX attribute and is then
                        ' passed to the accounting step.
                        oRsp = oPrestamo.procesarVentaPRSTMSV2(cVenta, ioProyectoVenta, gsConexion, Me.gsUsuarioActual, Me.IPOrigen, vCmd, msNumTran, InfoActualizacion, Tipo, IdDiarioVenta)

                        'si hay creditos prorrogados se ejecutan las diferentes transacciones
                        Dim oXcalProrroga As New XmlDocument  'xml calculo de la prorroga
                        Dim oXcalContable As New XmlDocument  'xml calculo contable de la prorroga
                        Dim oXTrxProrroga As New XmlDocument  'xml transaccion de prorroga xmlreturn1
                        ' A missing ERROR node and a nonzero ERROR both end in a rollback, with
                        ' the detail marked status 2 as "Error al procesar la venta".
                        If Not oRsp.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                            If oRsp.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then
                                ' The accounting transaction type defaults to "6002". It is
                                ' replaced by the IDTRX attribute on the root of InfoActualizacion
                                ' only when every link of that chain exists and the value is not
                                ' blank.
                                Dim sIdTrx As String = "6002"
                                If Not InfoActualizacion Is Nothing AndAlso Not InfoActualizacion.DocumentElement Is Nothing AndAlso Not InfoActualizacion.DocumentElement.Attributes Is Nothing AndAlso Not InfoActualizacion.DocumentElement.Attributes.GetNamedItem("IDTRX") Is Nothing AndAlso Not InfoActualizacion.DocumentElement.Attributes.GetNamedItem("IDTRX").Value.Trim.Equals(String.Empty) Then
                                    sIdTrx = InfoActualizacion.DocumentElement.Attributes.GetNamedItem("IDTRX").Value.Trim
                                End If
                                ' Accounting receives the purchase date, the loan holder as
                                ' TDoc-NDoc, a description with the project's Ctivo, the
                                ' negotiated value, the chosen type and msNumTran.
                                oXcalContable = oPrestamo.calcularContabilidad(ioProyectoVenta.FCompra, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, "Proceso de  Venta No." & ioProyectoVenta.Ctivo, InfoActualizacion, cVenta.VNegociadoV, oPrestamo.IdPrestamo, String.Empty, sIdTrx, Nothing, gsConexion, msNumTran)
                                ' ERROR passes through CDec before ToInt32, so a text such as
                                ' "0.00" still counts as success. A missing node throws into the
                                ' detail Catch.
                                iLinea = System.Convert.ToInt32(CDec(oXcalContable.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                                Dim iErrorVenta As Integer = 0
                                If iErrorVenta = 0 And iLinea = 0 Then
                                    ' When present, the accounting diary id is stored for the loan
                                    ' and project through updateVentaxFondoIdDiario, on the same
                                    ' command.
                                    If Not oXcalContable.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario") Is Nothing Then
                                        ' Primer Crue de cuentas (Por Desembolso)
                                        updateVentaxFondoIdDiario(oPrestamo.IdPrestamo, oXcalContable.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText, vCmd, gsConexion, ioProyectoVenta.Proyecto)
                                    End If 'If Not oXcalContable.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario") Is Nothing
                                    ' iLinea is tested again after updEstadoTRX. A nonzero value
                                    ' at that point is reported as a TRX state failure.
                                    Me.updEstadoTRX(vCmd, Me.Idkatios, oPrestamo.IdPrestamo, iLinea, msActualizacion)
                                    If iLinea = 0 Then
                                        Dim oEstadoPrestamo As New XmlDocument
                                        oEstadoPrestamo = Me.get_TprocesosxPrestamo(oPrestamo.IdPrestamo.Trim, "TRAMITE")

                                        If Not oEstadoPrestamo.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") Is Nothing Then
                                            Dim sEstadoPrestamo As String = oEstadoPrestamo.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                                        End If

                                        If Not oEstadoPrestamo.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") Is Nothing Then
                                            Dim sSubEstado As String = oEstadoPrestamo.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                                        End If

                                        Dim msNuevoEstadoPrestamo As String = "ACTIVO"
                                        Dim msSubEstado As String = "Venta"
                                        Dim msComentarios As String = ""
                                        Dim iTipoEntidad As Int32 = 0
                                        ' The sale response must contain RESPUESTA/DIARIO with an
                                        ' IdDiario attribute. Without it this line throws before
                                        ' the commit, and the detail Catch rolls the detail back.
                                        Dim msNumTranx As String = oRsp.SelectSingleNode("RESPUESTA/DIARIO").Attributes("IdDiario").InnerText
                                        Dim msCuenta As String = oPrestamo.IdPrestamo 'pCuenta 'CDato

                                        ' Actualizar el estado del Prestamo
                                        If iTipoEntidad = 0 Then
                                            iLinea = 0
                                            iCountProcesados += 1
                                            ' The commit is the only success exit for a worked
                                            ' detail. All work done on vCmd for this detail
                                            ' becomes permanent here, and only afterwards is the
                                            ' detail marked status 1 with msNumTran.
                                            If Not vCmd.Transaction Is Nothing Then
                                                vCmd.Transaction.Commit()
                                            End If
                                            If vCmd.Connection.State = ConnectionState.Open Then
                                                vCmd.Connection.Close()
                                            End If
                                            ' This status update runs after the connection is
                                            ' closed and takes no command, so it is not part of
                                            ' the committed transaction.
                                            updateStatusProyectoDetalleProceso("PROYVENTADETALLE", msNumTran, cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 1, "OK - PROCESO", "")
                                        Else 'If iTipoEntidad = 0 Then
                                            iErrores += 1
                                            If Not vCmd.Transaction Is Nothing Then
                                                vCmd.Transaction.Rollback()
                                            End If
                                            If vCmd.Connection.State = ConnectionState.Open Then
                                                vCmd.Connection.Close()
                                            End If
                                            ' Retorno error al mandar la transaccion de tramites desde ventas
                                            rCruceCxVCtivo = New XmlDocument
                                            rCruceCxVCtivo.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                                            updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error actualizando estado TRAMITE", "")
                                            oXcalContable.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>ERROR CAMBIANDO ESTADO TRAMITE</DESCRIPCION></RESPUESTA>")
                                        End If 'If iTipoEntidad = 0 Then
                                    Else ' Actualizar el estado del Credito
                                        iErrores += 1
                                        If Not vCmd.Transaction Is Nothing Then
                                            vCmd.Transaction.Rollback()
                                        End If
                                        If vCmd.Connection.State = ConnectionState.Open Then
                                            vCmd.Connection.Close()
                                        End If
                                        ' Retorno error al mandar la transaccion de tramites desde ventas
                                        rCruceCxVCtivo = New XmlDocument
                                        rCruceCxVCtivo.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                                        updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error actualizando estado TRX", "")
                                        oXcalContable.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iLinea & "</DESCRIPCION></RESPUESTA>")
                                    End If 'iLinea = 0 Then
                                Else
                                    ' A nonzero accounting result rolls back the whole detail,
                                    ' which is marked "Error calculando contabilidad".
                                    iErrores += 1
                                    If Not vCmd.Transaction Is Nothing Then
                                        vCmd.Transaction.Rollback()
                                    End If
                                    If vCmd.Connection.State = ConnectionState.Open Then
                                        vCmd.Connection.Close()
                                    End If
                                    ' Retorno error al mandar la transaccion de tramites desde ventas
                                    rCruceCxVCtivo = New XmlDocument
                                    rCruceCxVCtivo.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                                    updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error calculando contabilidad", "")
                                    oXcalContable.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iLinea & "</DESCRIPCION></RESPUESTA>")
                                End If 'contabilidad
                            Else
                                iErrores += 1
                                If Not vCmd.Transaction Is Nothing Then
                                    vCmd.Transaction.Rollback()
                                End If
                                If vCmd.Connection.State = ConnectionState.Open Then
                                    vCmd.Connection.Close()
                                End If
                                oXcalContable.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iLinea & "</DESCRIPCION></RESPUESTA>")
                                updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error al procesar la venta", "")
                                oXcalContable.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>ERROR PROCESANDO VENTA</DESCRIPCION></RESPUESTA>")
                            End If
                        Else
                            iErrores += 1
                            If Not vCmd.Transaction Is Nothing Then
                                vCmd.Transaction.Rollback()
                            End If
                            If vCmd.Connection.State = ConnectionState.Open Then
                                vCmd.Connection.Close()
                            End If
                            oXcalContable.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iLinea & "</DESCRIPCION></RESPUESTA>")
                            updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error al procesar la venta", "")
                            oXcalContable.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>ERROR PROCESANDO VENTA</DESCRIPCION></RESPUESTA>")
                        End If
                    Else
                        iCountProcesados = iCountProcesados + 1
                    End If 'Estado ACTIVA
                Else
                    iCountProcesados = iCountProcesados + 1
                End If 'If cVenta.Status = 0 OrElse cVenta.Status = 3 OrElse cVenta.Status = 2 Then
            Catch ex As Exception
                'Limpiar Proceso
                If Not oProceso Is Nothing Then
                    ' The counter already advanced at the top of the loop, so a failed detail
                    ' moves progress one step. With 4 details, a failure on the first reports 25
                    ' here, and the second detail also starts at 25.
                    iAvance = (iEstado / iCuantos) * 100
                    oProceso.Avance = iAvance
                    updateProceso(oProceso)
                End If
                iErrores += 1
                ' Any exception in a detail ends here. The detail's transaction is rolled back and
                ' closed and the detail is marked status 2.
                If Not vCmd.Transaction Is Nothing Then
                    vCmd.Transaction.Rollback()
                End If
                If vCmd.Connection.State = ConnectionState.Open Then
                    vCmd.Connection.Close()
                End If
                updateStatusProyectoDetalleProceso("PROYVENTADETALLE", "0", cVenta.Ctivo, cVenta.CodCtivo, cVenta.Proyecto, cVenta.IdPrestamo, 2, "Error procesando detalle venta", "")
            End Try
        Next 'For Each cVenta As PrisaDex.ProyVentasDetalle In ioProyectoVenta.Detalle

        Try
            Dim oValidacionPRYV As New XmlDocument
            ' The project becomes OKPRO only if no detail failed and every detail was counted as
            ' committed or skipped. Both failure branches set ERPRO and return the same 10003
            ' answer.
            If iErrores = 0 Then
                If iCountProcesados = iCountDetalles Then
                    cambiarEstadoProyectos("PROYVENTA", IdDiarioVenta, "OKPRO")
                    If Not oProceso Is Nothing Then
                        Dim msArchivoVenta As String
                        Dim docPath As New XmlDocument
                        oProceso.Avance = 100
                        ' The validation export is written under the pathBase application setting.
                        ' If the setting is missing, this line throws into the Catch below after
                        ' OKPRO has already been set.
                        Dim msPath As String = System.Configuration.ConfigurationManager.AppSettings("pathBase").ToString
                        docPath.LoadXml("<DATOS><PROYECTO>" & ioProyectoVenta.Proyecto & "</PROYECTO><TIPO1>2</TIPO1></DATOS>")
                        msArchivoVenta = msPath & "/Docs/PlantillaDC/MigracionVenta_" & Format(Now, "yyyyMMddHHmmsss")
                        ' SP_GETVALIDACIONPROYECTO receives the project code with TIPO1 2 and the
                        ' file base name. The process record then stores that name with ".csv"
                        ' appended and is closed as TERMINADO.
                        ejecutarStoredGen("SP_GETVALIDACIONPROYECTO", docPath, msArchivoVenta, oProceso, 0)
                        oProceso.Archivo = msArchivoVenta & ".csv"
                        oProceso.Estado = "TERMINADO"
                        updateProceso(oProceso)
                    End If 'If Not oProceso Is Nothing Then
                    oValidacionPRYV.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TODO EL DETALLE DEL PROYECTO SE HA EJECUTADO EXITOSAMENTE</DESCRIPCION></RESPUESTA>")
                    Return oValidacionPRYV
                Else
                    If Not oProceso Is Nothing Then
                        oProceso.Avance = 100
                        oProceso.Estado = "ERROR"
                        updateProceso(oProceso)
                    End If
                    cambiarEstadoProyectos("PROYVENTA", IdDiarioVenta, "ERPRO")
                    oValidacionPRYV.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                    Return oValidacionPRYV
                End If
            Else 'Error en la venta
                If Not oProceso Is Nothing Then
                    oProceso.Avance = 100
                    oProceso.Estado = "ERROR"
                    updateProceso(oProceso)
                End If
                cambiarEstadoProyectos("PROYVENTA", IdDiarioVenta, "ERPRO")
                oValidacionPRYV.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                Return oValidacionPRYV
            End If 'Error en la Venta
        Catch ex As Exception
            ' Any exception in the closing block ends here. The process is closed as ERROR, but
            ' cambiarEstadoProyectos is not called, so the project keeps the last state it was
            ' given.
            If Not oProceso Is Nothing Then
                oProceso.Avance = 100
                oProceso.Estado = "ERROR"
                updateProceso(oProceso)
            End If
            Dim resultError As New XmlDocument
            resultError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return resultError

        End Try 'cambiar estados de venta

    End Function


End Class
