' Holds the sale-adjustment and adjustment-project routines of this partial class. The routines
' cover a stored-procedure call that links a journal entry to a sale, lookups of a loan's active
' sale project and of later adjustments, a sale simulation, and the batch processor for adjustment
' projects. The batch path runs from the public procesarProyectoAjustes to the private overload.
' The private overload moves the project through the PROC state transition and then OKPRO or
' ERPRO. For each loan it rebuilds the current movements without the adjusted journal entry,
' re-simulates the loan, and turns the simulation's DETALLES into a TRXS document with
' CONTABILIDAD nodes using the helpers at the end, then submits it. Most queries and the stored
' procedure are scoped by the class-level gsIdKatios, and per-loan results go to
' updateStatusAjuste while progress goes to the optional ProcesosEA.
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Web

Imports System.Net.Sockets

Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Management

Imports PrisaDex
Imports PrisaDex.Constantes
Imports Trace

Partial Public Class FRNKatios

#Region "Ajustes de Venta"

    ''' <summary>
    ''' Actualiza la transaccion del diario con el idputnado de la tabla de ventas
    ''' </summary>
    ''' <param name="idPrestamo">Id del préstamo a actualizar</param>
    ''' <param name="isIdDiario">Id del diario de la transaccion</param>
    ''' <param name="oCmdEjecutar">Objeto que ejecutara el SP, necesita ya un connection y transaction</param>
    ''' <remarks></remarks>
    Public Function updateVentaxFondoIdDiario(ByVal idPrestamo As String, ByVal isIdDiario As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, gsConexion As String, sIdProyecto As String) As Object


        Try
            Dim oParameter As New SqlClient.SqlParameter
            Dim sError As String
            Dim iFilasAfectadas As Long
            ' GSQL only runs the command; the connection and transaction already set on
            ' oCmdEjecutar are what the update executes in.
            Dim odata As New GSQL(gsConexion)


            With oCmdEjecutar
                .CommandType = Data.CommandType.StoredProcedure
                ' Clearing first means parameters left on this command object from an earlier use
                ' are not sent along to SP_UPD_DIARIOVXF.
                .Parameters.Clear()
                'Le enviamos el Store de la tabla VentasDiario (Duplicado)
                .CommandText = "SP_UPD_DIARIOVXF"

                ' The tenant key comes from the class-level gsIdKatios, not from an argument.
                oParameter = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                oParameter.Value = gsIdKatios

                oParameter = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.Decimal)
                ' String arguments are assigned to Decimal parameters, so a non-numeric id fails
                ' only when the command executes, and that failure ends up as the returned
                ' message.
                oParameter.Value = isIdDiario

                oParameter = oCmdEjecutar.Parameters.Add("@IDPRESTAMO", SqlDbType.Decimal)
                oParameter.Value = idPrestamo

                oParameter = oCmdEjecutar.Parameters.Add("@IDPROYECTO", SqlDbType.Decimal)
                oParameter.Value = sIdProyecto
                ' The error text of the call, or the message of any exception caught here, is
                ' returned to the caller.
                odata.sql_EjecutaSPQuery(oCmdEjecutar, iFilasAfectadas, sError)
                Return sError

            End With
        Catch ex As Exception
            ' Both exits return a String even though the declared type is Object.
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Finds the sale project that holds the loan's next installment. It reads CPagadasF from
    ''' PrstmsSaldos, adds one, and looks for a VentaDetalle row with that Cuota whose VentaXFondo
    ''' is ACTIVO. For example, CPagadasF 7 searches Cuota '8'.
    ''' </summary>
    Function Venta_GetProyectoVentaCP(IdPrestamo As String) As String
        Dim sql As String
        Dim loValor As Decimal
        Dim lsValor As String
        Dim lsError As String
        Dim lsTable As String
        Dim liRecords As Long
        Dim sProyecto_ultima As String
        ' The database comes from getEmpresaBDat rather than from a parameter, unlike
        ' updateVentaxFondoIdDiario.
        Dim gsClientName As String = getEmpresaBDat()
        Dim oData As New GSQL(gsClientName)

        ' Single quotes are doubled so the ids stay inside the SQL string literals they are
        ' concatenated into.
        sql = "SELECT CPagadasF FROM PrstmsSaldos with(nolock) WHERE IdPrestamo='" & Replace(IdPrestamo, "'", "''") & "' and IdKatios='" & Replace(gsIdKatios, "'", "''") & "'"
        loValor = oData.sql_SeleccionValor(sql, liRecords, lsError)

        'Buscamos el proyecto del vencimiento + 1
        sql = "select vd.Proyecto from VentaDetalle vd with(nolock) inner join VentaXFondo v with(nolock) on vd.Proyecto=v.Proyecto and vd.IdPrestamo=v.IdPrestamo AND VD.IDKATIOS=V.IDKATIOS "
        ' loValor + 1 is concatenated as text, so a Decimal 7 becomes the literal '8'.
        sql = sql & "where vd.Cuota='" & (loValor + 1) & "' and vd.IdPrestamo='" & Replace(IdPrestamo, "'", "''") & "' and vd.IdKatios='" & Replace(gsIdKatios, "'", "''") & "' and v.Estado='ACTIVO'"
        sProyecto_ultima = oData.sql_SeleccionValor(sql, liRecords, lsError)

        'Si no se encontró un proyecto para la cuota + 1, busca un proyecto activo del préstamo
        If sProyecto_ultima.Trim() = String.Empty Then
            ' TOP 1 without ORDER BY takes whichever active project row SQL Server returns first
            ' for the loan.
            sql = "select top 1 vd.Proyecto from VentaDetalle vd with(nolock) inner join VentaXFondo v with(nolock) on vd.Proyecto=v.Proyecto and vd.IdPrestamo=v.IdPrestamo AND VD.IDKATIOS=V.IDKATIOS "
            sql = sql & "where vd.IdPrestamo='" & Replace(IdPrestamo, "'", "''") & "' and vd.IdKatios='" & Replace(gsIdKatios, "'", "''") & "' and v.Estado='ACTIVO'"
            sProyecto_ultima = oData.sql_SeleccionValor(sql, liRecords, lsError)
        End If

        Return sProyecto_ultima

    End Function

    ''' <summary>
    ''' Lists the loans of a purchase project that already have adjustments dated after the purchase
    ''' date FCompra. Each such loan adds its Ctivo plus '-', so loans 101 and 205 give "101-205-"
    ''' inside DESCRIPCION with ERROR 1. No matches gives ERROR 0.
    ''' </summary>
    Function validarAjustesCompra(ByVal idCompra As String) As XmlDocument
        Dim respuesta As String
        Dim xRta As New XmlDocument
        Dim auxCompra As New ProyCompra
        Dim oPres As PRSTSM
        auxCompra = Me.get_ProYComprasC(idCompra, 0, -1)
        For Each detalle As ProyCompraDetalle In auxCompra.Detalle
            If Me.validarAjustesFuturo(detalle.IdPrestamo, auxCompra.FCompra) > 0 Then
                oPres = Me.get_OPrestamo(detalle.IdPrestamo, tipo:="1")
                respuesta = respuesta & CStr(oPres.Ctivo) & "-"
            End If
        Next
        ' respuesta starts as Nothing, and Visual Basic treats Nothing as equal to String.Empty
        ' here, so a purchase with no flagged loans takes this branch.
        If respuesta = String.Empty Then
            respuesta = "<RESPUESTA><ERROR>0</ERROR></RESPUESTA>"
        Else
            respuesta = "<RESPUESTA><ERROR>1</ERROR><DESCRIPCION> LIBRANZAS CON AJUSTES POSTERIORES " & respuesta & "</DESCRIPCION></RESPUESTA>"
        End If
        xRta.LoadXml(respuesta)
        Return xRta
    End Function

    ''' <summary>
    ''' Counts AjusteVenta rows for the loan dated strictly after fecha. Only the date part of fecha
    ''' reaches the query, so the comparison is against midnight of that day.
    ''' </summary>
    Function validarAjustesFuturo(ByVal idprestamo As String, ByVal fecha As Date) As Decimal
        Dim sql As String
        Dim lsError As String
        Dim lsTable As String
        Dim liRecords As Long
        Dim gsClientName As String = getEmpresaBDat()
        Dim oData As New GSQL(gsClientName)
        Dim res As Decimal

        sql = "select count(idprestamo) from AjusteVenta where Fecha>'" & Format(fecha, "yyyy/MM/dd") & "' and idprestamo='" & Replace(idprestamo, "'", "''") & "'"
        res = oData.sql_SeleccionValor(sql, liRecords, lsError)

        Return res
    End Function

    ''' <summary>
    ''' Builds a PRSTSM for the loan under the current user context and turns the project XML into a
    ''' ProyVentas. It then returns that loan's sale simulation. DirectCast throws
    ''' InvalidCastException if serializarProyecto yields a different Proyecto subtype for "VENTA".
    ''' </summary>
    Public Function SimularVenta(ByVal xProyecto As String, ByVal xPrestamo As String) As XmlDocument
        Dim s As String

        Dim xTRX As New XmlDocument
        Dim xRta As New XmlDocument
        Dim mensaje As String = String.Empty

        Dim oPres As New PRSTSM(gsIdKatios, TDocUsuarioActual, gsUsuarioActual, gsURLBase, xPrestamo, False, True, "", "", "", Nothing, False, "")
        Dim Proy As PrisaDex.Proyecto = Me.serializarProyecto(xProyecto, "VENTA")
        Dim proyVenta As ProyVentas = DirectCast(Proy, ProyVentas)

        Return oPres.ventaSimulacion(proyVenta)
    End Function

#Region "Ajustes de Proyectos"

    ''' <summary>
    ''' Funcion para el procesamiento de XML de ajustes
    ''' </summary>
    ''' <param name="idProyAjuste"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function procesarProyectoAjustes(ByVal idProyAjuste As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "ENTRO")
        Dim oProy As New ProyAjustes
        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicio Obtener proyecto de ajustes numero " & idProyAjuste)
        ' The loaded ProyAjustes carries the Detalle list, Estado and EstadoP that the private
        ' overload works from.
        oProy = Me.get_ProYAjusteC(idProyAjuste, 0, -1, 0)
        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Fin Obtener proyecto de ajustes numero " & idProyAjuste)
        Dim xRta As New XmlDocument
        Dim respuesta As New XmlDocument
        Dim resProyecto As New XmlDocument
        Dim serproyecto As XmlSerializer
        serproyecto = New XmlSerializer(GetType(ProyAjustes))

        'Serializo el proyecto en un MemoryStream y lo cargo en el XML
        With resProyecto
            Using stream As New MemoryStream()
                serproyecto.Serialize(stream, oProy)
                stream.Flush()
                stream.Seek(0, SeekOrigin.Begin)
                resProyecto.Load(stream)
            End Using
        End With
        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicio Procesamiento de proyecto de ajustes numero " & idProyAjuste)
        ' Passing the ProyAjustes object, not the id string, selects the private overload of the
        ' same name that does the actual processing.
        respuesta = procesarProyectoAjustes(oProy, oProceso)
        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Fin Procesamiento de proyecto de ajustes numero " & idProyAjuste)
        Return respuesta
    End Function

    ''' <summary>
    ''' Funcion para el procesamiento de XML de ajustes
    ''' </summary>
    ''' <param name="oProyAjustes">Objeto con la info del proyecto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function procesarProyectoAjustes(ByVal oProyAjustes As ProyAjustes, ByVal oProceso As ProcesosEA) As XmlDocument
        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Entro")
        Dim oPres As New PRSTSM
        Dim sMensaje As String
        Dim xPrestamo As New XmlDocument
        Dim xTRXS0 As New XmlDocument

        Dim oProyEADest As XmlDocument

        Dim oProyEAX As XmlDocument
        Dim xCampos As XmlDocument
        Dim iContador As Decimal = 0

        Dim bRta As Boolean
        Dim bRtaTransaccion As Boolean = True
        Dim xCuenta As New XmlDocument
        ' Used only as the divisor for progress; with an empty Detail list the loop body never
        ' runs, so no division by zero happens.
        Dim iTotalEventos As Decimal = oProyAjustes.Detalle.Count

        Dim bError As Boolean = False
        Dim sError As String = String.Empty

        ' buscarEstadosDestino writes the destination code, description and this flag through its
        ' ByRef arguments; False means no transition exists for the action.
        Dim bCambioEstado As Boolean = True
        Dim sEstadoDestinoCod As String = String.Empty
        Dim sEstadoDestinoDes As String = String.Empty

        Try
            'Funcion que retorna el XML con las caracteristicas de la empresa en los proyectos
            oProyEADest = empresa_ProcesosV2("AJUSTE")
            ' With no PROC transition from the current Estado/EstadoP, the thrown exception lands
            ' in the outer Catch, which then tries the ERPRO transition.
            buscarEstadosDestino(oProyEADest, oProyAjustes.Estado, oProyAjustes.EstadoP, "PROC", sEstadoDestinoCod, sEstadoDestinoDes, bCambioEstado)
            If bCambioEstado = False Then
                Throw New Exception("El estado con acción (PROC), con estados Origen: [" & oProyAjustes.EstadoP & " - " & oProyAjustes.Estado & "] a estado Destino [" & sEstadoDestinoCod & " - " & sEstadoDestinoDes & "]")
            Else
                Me.cambiarEstadoAjustes(oProyAjustes, sEstadoDestinoCod, sEstadoDestinoDes, "0")
            End If

            we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicia recorrido de " & oProyAjustes.Detalle.Count & " créditos")
            For Each oDetalleAjuste As ProyAjustesDetalle In oProyAjustes.Detalle
                Try
                    ' Reset for every loan so that a failed TRX build on one loan does not block
                    ' simulation of the next.
                    bRtaTransaccion = True

                    we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Crédito IDPRESTAMO= " & oDetalleAjuste.IdPrestamo)
                    we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Transaccion a Eliminar IDDIARIO= " & oDetalleAjuste.IdDiarioTRX)

                    we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicia Traer crédito ")
                    oPres = get_OPrestamo(CStr(oDetalleAjuste.IdPrestamo), "1")
                    we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Finaliza Traer crédito ")
                    If Not oPres Is Nothing Then
                        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Crédito CTIVO= " & oPres.Ctivo)
                        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicia Traer movimientos del crédito ")
                        Dim xMovsActuales As XmlDocument = getMovimientosActuales(CStr(oDetalleAjuste.IdPrestamo), "1")
                        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Fin Traer movimientos del crédito ")
                        ' If the journal entry to adjust is not among the loan's current
                        ' movements, the loan is only traced. It gets no status update and does
                        ' not set bError.
                        If Not xMovsActuales.SelectSingleNode("RESPUESTA/row[@IDDIARIO='" & oDetalleAjuste.IdDiarioTRX & "']") Is Nothing Then
                            'Encontró el movimiento a ajustar en la BD
                            we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Encontró el movimiento con IDDIARIO= " & oDetalleAjuste.IdDiarioTRX)
                            Dim nNodoTRX As XmlNode
                            Dim aNodoTRX As XmlAttribute
                            Dim xContabilidad As XmlDocument
                            Dim xContabilidadR As XmlDocument

                            ' Both documents are reused across loans; LoadXml replaces their whole
                            ' content, so nothing from the previous loan carries over.
                            xTRXS0.LoadXml("<TRXS/>")
                            xPrestamo.LoadXml(oPres.TraerPlanXML(False).OuterXml)
                            we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicia armar xml para simulación")
                            'Armar los TRXs con los movimientos actuales, sin el movimiento a ajustar
                            For Each xMovimiento As XmlNode In xMovsActuales.SelectNodes("RESPUESTA/row")
                                ' Leaving out the adjusted entry makes the re-simulation behave as
                                ' if that journal entry had never been posted. Both sides are
                                ' trimmed before comparing.
                                If Not CStr(xMovimiento.Attributes("IDDIARIO").Value.Trim()) = CStr(oDetalleAjuste.IdDiarioTRX.Trim()) Then
                                    ' A movement missing any of the five attributes aborts the
                                    ' whole loan: status ERR, bError set, and Exit For stops
                                    ' building its TRX list.
                                    If Not xMovimiento.Attributes("Tipo") Is Nothing AndAlso Not xMovimiento.Attributes("Fecha") Is Nothing AndAlso Not xMovimiento.Attributes("Valor") Is Nothing AndAlso Not xMovimiento.Attributes("Referencia") Is Nothing AndAlso Not xMovimiento.Attributes("IDDIARIO") Is Nothing Then
                                        nNodoTRX = xTRXS0.CreateElement("TRX")

                                        aNodoTRX = xTRXS0.CreateAttribute("TIPO")
                                        aNodoTRX.Value = xMovimiento.Attributes("Tipo").Value
                                        nNodoTRX.Attributes.Append(aNodoTRX)

                                        aNodoTRX = xTRXS0.CreateAttribute("FECHA")
                                        aNodoTRX.Value = xMovimiento.Attributes("Fecha").Value
                                        nNodoTRX.Attributes.Append(aNodoTRX)

                                        aNodoTRX = xTRXS0.CreateAttribute("Valor")
                                        aNodoTRX.Value = xMovimiento.Attributes("Valor").Value
                                        nNodoTRX.Attributes.Append(aNodoTRX)

                                        aNodoTRX = xTRXS0.CreateAttribute("REFERENCIA")
                                        ' Only NOMINA is mapped, to TERCEROS; for any other
                                        ' reference the REFERENCIA attribute is appended with an
                                        ' empty value.
                                        If xMovimiento.Attributes("Referencia").Value = "NOMINA" Then
                                            aNodoTRX.Value = "TERCEROS"
                                        End If
                                        nNodoTRX.Attributes.Append(aNodoTRX)

                                        aNodoTRX = xTRXS0.CreateAttribute("DIARIO")
                                        aNodoTRX.Value = xMovimiento.Attributes("IDDIARIO").Value
                                        nNodoTRX.Attributes.Append(aNodoTRX)

                                        ' A failure copying CONCEPTOS is swallowed, and the TRX is
                                        ' still added without its concepts.
                                        Try
                                            If Not xMovimiento.SelectSingleNode("CONCEPTOS") Is Nothing Then nNodoTRX.AppendChild(xTRXS0.ImportNode(xMovimiento.SelectSingleNode("CONCEPTOS").Clone, True))
                                        Catch ex As Exception

                                        End Try

                                        ' nNodoTRX was created by xTRXS0, so ImportNode makes a
                                        ' deep copy in the same document and that copy is
                                        ' appended.
                                        xTRXS0.DocumentElement.AppendChild(xTRXS0.ImportNode(nNodoTRX, True))
                                    Else
                                        updateStatusAjuste(oDetalleAjuste.IdPrestamo, oDetalleAjuste.ID, 2, "ERR", "Ajuste crédito " & oPres.Ctivo, oDetalleAjuste.Proyecto)
                                        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Error al armar xml para crédito")
                                        bRtaTransaccion = False

                                        bError = True
                                        sError = sError & ", Error al traer movimientos crédito " & oPres.Ctivo
                                        Exit For
                                    End If
                                End If
                            Next
                            we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Fin armar xml para simulación")

                            If bRtaTransaccion = True Then
                                'Despues de armar el XML ordenar los TRX por FECHA de simulación
                                xTRXS0 = ordenarPorFecha(xTRXS0, "TRXS", "TRXS/TRX", "FECHA")
                                ' Adds CVALORCUOTA with the text "False" to the plan before
                                ' simulating.
                                crearNodoCambiarValorCuota(xPrestamo, False)

                                we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicia simulación de crédito")
                                xCuenta = simular(xPrestamo.OuterXml, "", xTRXS0.OuterXml)
                                we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Fin simulación de crédito")

                                ' homologarEstructura must run first because the two following
                                ' calls append into the root element of the TRXS document it
                                ' returns. The first appends the concept detail of the removed
                                ' journal entry, and the second appends the CONTABILIDAD block
                                ' built from the same simulation.
                                xContabilidadR = homologarEstructura(xCuenta)
                                appendXMLContabilidad(oDetalleAjuste.IdDiarioTRX, xContabilidadR)
                                appendXMLContabilidadCuenta(xCuenta, xContabilidadR)

                                we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Inicia procesamiento de Ajuste")
                                Dim xProc As XmlDocument = Me.procesarAjusteCreditoTRX(Date.Now, "Ajuste crédito " & oPres.Ctivo, "SIMULACION", xContabilidadR, xPrestamo)
                                we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Finaliza procesamiento de Ajuste")
                                ' Success needs an ERROR node whose text is numerically zero. A
                                ' missing node counts as failure, and non-numeric text makes CDbl
                                ' throw into the per-loan Catch.
                                If Not xProc.SelectSingleNode("RESPUESTA/ERROR") Is Nothing AndAlso CDbl(xProc.SelectSingleNode("RESPUESTA/ERROR").InnerText) = 0 Then
                                    'OK
                                    we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Procesamiento de Ajuste Éxitoso")
                                    ' Status 1/OK on success, 2/ERR on every failure path of a
                                    ' loan.
                                    updateStatusAjuste(oDetalleAjuste.IdPrestamo, oDetalleAjuste.ID, 1, "OK", "Ajuste crédito " & oPres.Ctivo, oDetalleAjuste.Proyecto)
                                Else
                                    'Error
                                    updateStatusAjuste(oDetalleAjuste.IdPrestamo, oDetalleAjuste.ID, 2, "ERR", "Ajuste crédito " & oPres.Ctivo, oDetalleAjuste.Proyecto)
                                    sError = sError & ", Error al procesar ajustes crédito " & oPres.Ctivo
                                    bError = True
                                    we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Error en procesamiento de Ajuste crédito = " & oPres.Ctivo)
                                End If
                            Else
                                we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Debido a que no armo correctamente el XML para simular no generó ajuste crédito = " & oPres.Ctivo)
                            End If
                        Else
                            we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "No encontró el movimiento con IDDIARIO= " & oDetalleAjuste.IdDiarioTRX)
                        End If
                    Else
                        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Crédito No existe")
                    End If
                Catch ex As Exception
                    ' Per-loan exceptions are contained here, so one bad loan marks itself ERR and
                    ' the loop moves on to the next detail.
                    updateStatusAjuste(oDetalleAjuste.IdPrestamo, oDetalleAjuste.ID, 2, "ERR", "Ajuste crédito " & oPres.Ctivo, oDetalleAjuste.Proyecto)
                    we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Error en crédito " & oPres.Ctivo & " Error = " & ex.Message)
                    sError = sError & ", Error al procesar ajustes crédito " & oPres.Ctivo
                    bError = True
                End Try

                ' Counted for every detail whatever its outcome. With 3 of 4 done, Avance is 75.
                ' Convert.ToInt32 rounds halves to even, so 1 of 8 gives 12.5 and then 12.
                iContador += 1

                If Not oProceso Is Nothing Then
                    oProceso.Avance = Convert.ToInt32((iContador / iTotalEventos) * 100)

                    updateProceso(oProceso)
                End If
            Next
            ' Forces 100 even if the last division rounded lower; it is persisted by the
            ' updateProceso call after the state change.
            If Not oProceso Is Nothing Then oProceso.Avance = 100

            ' A single failed loan is enough to send the whole project to ERPRO, even when other
            ' loans were adjusted successfully.
            If bError = True Then
                buscarEstadosDestino(oProyEADest, oProyAjustes.Estado, oProyAjustes.EstadoP, "ERPRO", sEstadoDestinoCod, sEstadoDestinoDes, bCambioEstado)
                If bCambioEstado = False Then
                    Throw New Exception("El estado con acción (ERPRO), con estados Origen: [" & oProyAjustes.EstadoP & " - " & oProyAjustes.Estado & "] a estado Destino [" & sEstadoDestinoCod & " - " & sEstadoDestinoDes & "]")
                Else
                    Me.cambiarEstadoAjustes(oProyAjustes, sEstadoDestinoCod, sEstadoDestinoDes, "0")
                End If
                If Not oProceso Is Nothing Then
                    oProceso.Estado = "ERROR"
                    oProceso.ErrDesc = sError
                End If
            Else
                ' OKPRO is reached only when every detail finished without setting bError; loans
                ' skipped because the credit or the entry was not found do not count as errors.
                buscarEstadosDestino(oProyEADest, oProyAjustes.Estado, oProyAjustes.EstadoP, "OKPRO", sEstadoDestinoCod, sEstadoDestinoDes, bCambioEstado)
                If bCambioEstado = False Then
                    Throw New Exception("El estado con acción (OKPRO), con estados Origen: [" & oProyAjustes.EstadoP & " - " & oProyAjustes.Estado & "] a estado Destino [" & sEstadoDestinoCod & " - " & sEstadoDestinoDes & "]")
                Else
                    Me.cambiarEstadoAjustes(oProyAjustes, sEstadoDestinoCod, sEstadoDestinoDes, "0")
                End If
                If Not oProceso Is Nothing Then oProceso.Estado = "TERMINADO"

            End If
            If Not oProceso Is Nothing Then updateProceso(oProceso)

            we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Finaliza recorrido de " & oProyAjustes.Detalle.Count & " créditos")

        Catch ex As Exception
            ' If no ERPRO transition exists, a new exception leaves the method from inside this
            ' Catch and no RESPUESTA document is returned.
            buscarEstadosDestino(oProyEADest, oProyAjustes.Estado, oProyAjustes.EstadoP, "ERPRO", sEstadoDestinoCod, sEstadoDestinoDes, bCambioEstado)
            If bCambioEstado = False Then
                Throw New Exception("El estado con acción (ERPRO), con estados Origen: [" & oProyAjustes.EstadoP & " - " & oProyAjustes.Estado & "] a estado Destino [" & sEstadoDestinoCod & " - " & sEstadoDestinoDes & "]")
            Else
                Me.cambiarEstadoAjustes(oProyAjustes, sEstadoDestinoCod, sEstadoDestinoDes, "0")
            End If
            we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Error =" & ex.Message)
            bError = True
            sError = ex.Message
            If Not oProceso Is Nothing Then
                oProceso.Estado = "ERROR"
                oProceso.ErrDesc = ex.Message
                updateProceso(oProceso)
            End If
        End Try
        we7Trace.GetInstance.escribir(TTrace.TraceInfo, "procesarProyectoAjustes", "Salio")
        Dim xRta As New XmlDocument
        ' sError is set through InnerText so its text is escaped. Built from per-loan errors it
        ' starts with ", ", for example ", Error al procesar ajustes crédito 101".
        xRta.LoadXml("<RESPUESTA><ERROR>" & If(bError, "1", "0") & "</ERROR><DESCRIPCION/></RESPUESTA>")
        xRta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText = sError
        Return xRta
    End Function

#End Region


#End Region

#Region "Nuevas funciones"
    ''' <summary>
    ''' Appends the concept detail of the given journal entry as a child of xRta's root. Any
    ''' failure, such as a missing root, is swallowed and leaves xRta as it was.
    ''' </summary>
    Public Sub appendXMLContabilidad(ByVal sIdiario As String, ByRef xRta As XmlDocument)
        Try

            Dim xDetalle As New XmlDocument
            xDetalle = get_ConceptosDetalleXIDDiario(sIdiario)


            xRta.DocumentElement.AppendChild(xRta.ImportNode(xDetalle.DocumentElement, True))

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Converts simulation DETALLES/DETALLE rows into TRX rows with a debit and a credit column.
    ''' ACCION 'DB' with NOMBRE 'Caja' and VALOR '100' gives NombreCuenta='Caja' DB='100' CR='0'.
    ''' Any other ACCION is treated as a credit. Rows missing ACCION, NOMBRE or VALOR are skipped,
    ''' and any failure returns an empty TRXS document.
    ''' </summary>
    Public Function homologarEstructura(ByRef xRta As XmlDocument) As XmlDocument
        Dim xRespuesta As New XmlDocument
        Dim respuesta As String
        Try
            respuesta = String.Empty
            respuesta = "<TRXS>"

            For Each xEl As XmlNode In xRta.SelectNodes("DETALLES/DETALLE")
                If Not xEl.Attributes("ACCION") Is Nothing AndAlso Not xEl.Attributes("NOMBRE") Is Nothing AndAlso Not xEl.Attributes("VALOR") Is Nothing Then
                    If xEl.Attributes("ACCION").Value.Trim = "DB" Then
                        ' Values are escaped because they are concatenated into single-quoted
                        ' attribute text that LoadXml parses afterwards.
                        respuesta = respuesta & "<TRX NombreCuenta='" & System.Security.SecurityElement.Escape(xEl.Attributes("NOMBRE").Value) & "' DB='" & System.Security.SecurityElement.Escape(xEl.Attributes("VALOR").Value) & "' CR='0'  />"
                    Else
                        respuesta = respuesta & "<TRX NombreCuenta='" & System.Security.SecurityElement.Escape(xEl.Attributes("NOMBRE").Value) & "' CR='" & System.Security.SecurityElement.Escape(xEl.Attributes("VALOR").Value) & "' DB='0'  />"

                    End If
                End If

            Next

            respuesta = respuesta & "</TRXS>"
            xRespuesta.LoadXml(respuesta)

        Catch ex As Exception
            xRespuesta.LoadXml("<TRXS/>")
        End Try
        Return xRespuesta
    End Function

    ''' <summary>
    ''' Builds a CONTABILIDAD block with one CUENTA per complete DETALLE row and appends it under
    ''' xRespuesta's root. A credit of 50 gives VALOR='50' CREDITO='50' DEBITO='0'. On failure only
    ''' the local xXml is reset, so xRespuesta is left unchanged.
    ''' </summary>
    Public Sub appendXMLContabilidadCuenta(ByVal xRta As XmlDocument, ByRef xRespuesta As XmlDocument)
        Dim xXml As New XmlDocument
        Try

            Dim respuesta As String
            respuesta = String.Empty
            respuesta = "<CONTABILIDAD>"

            For Each xEl As XmlNode In xRta.SelectNodes("DETALLES/DETALLE")
                If Not xEl.Attributes("ACCION") Is Nothing AndAlso Not xEl.Attributes("NOMBRE") Is Nothing AndAlso Not xEl.Attributes("VALOR") Is Nothing Then
                    If xEl.Attributes("ACCION").Value.Trim = "DB" Then
                        respuesta = respuesta & "<CUENTA NOMBRE='" & System.Security.SecurityElement.Escape(xEl.Attributes("NOMBRE").Value) & "' VALOR='" & xEl.Attributes("VALOR").Value & "' DEBITO='" & xEl.Attributes("VALOR").Value & "' CREDITO='0'  />"
                    Else
                        respuesta = respuesta & "<CUENTA NOMBRE='" & System.Security.SecurityElement.Escape(xEl.Attributes("NOMBRE").Value) & "' VALOR='" & xEl.Attributes("VALOR").Value & "' CREDITO='" & xEl.Attributes("VALOR").Value & "' DEBITO='0'  />"

                    End If
                End If

            Next

            respuesta = respuesta & "</CONTABILIDAD>"
            xXml.LoadXml(respuesta)
            xRespuesta.DocumentElement.AppendChild(xRespuesta.ImportNode(xXml.DocumentElement, True))

        Catch ex As Exception
            xXml.LoadXml("<CONTABILIDAD/>")
        End Try
    End Sub

    ''' <summary>
    ''' Appends a CVALORCUOTA element holding the Boolean's text, "True" or "False", to the plan
    ''' root. It does nothing when the document has no root and swallows any error.
    ''' </summary>
    Public Sub crearNodoCambiarValorCuota(ByRef xPrestamo As XmlDocument, bCambiaValor As Boolean)
        Try
            If Not xPrestamo.DocumentElement Is Nothing Then
                Dim nValorCuota As XmlNode = xPrestamo.CreateElement("CVALORCUOTA")
                nValorCuota.InnerText = bCambiaValor

                ' The node was created by xPrestamo itself, so ImportNode produces a copy in the
                ' same document and that copy is what gets appended.
                xPrestamo.DocumentElement.AppendChild(xPrestamo.ImportNode(nValorCuota, True))
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
