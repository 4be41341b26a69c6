' Runs two batch jobs over a project's loan list: each posts a header journal entry, then one
' entry per loan, and reports the outcome as a RESPUESTA XML document with an ERROR code and a
' DESCRIPCION. The accrual path, procesarCausar, reuses or creates the header and marks the
' projects as in process. It then calculates each pending loan from its loan XML plus its first
' installment, records a status per loan, and finally flags the projects OKPRO or ERPRO. The
' purchase path, procesarCompraV2, opens a database transaction per loan and commits it only when
' both the purchase processing and the accounting report ERROR 0. When a process record is
' supplied, both paths push progress percentages to it.
Imports PrisaDex
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Math
Imports ElraZo
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Web.UI

Partial Public Class FRNKatios

#Region "P R O Y E C T O S"

#Region "PROYECTOS CAUSAR"

    ''' <summary>
    ''' Accrues every pending loan of a project against one header journal entry. A loan failure is
    ''' recorded on that loan and counted, but the loop goes on, so one bad loan never stops the
    ''' others. The returned ERROR is 0 only when there were no failures and every loan is either
    ''' freshly processed or was already done.
    ''' </summary>
    Public Function procesarCausar(ioProyectoCausar As ProyCausar, sProyectoSerializado As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument

        'Parametros que voy a utilizar, despues paso a un objeto
        Dim resultadoCalculos As New XmlDocument
        Dim resultadoCuota As Integer = 1
        Dim CantidadDetalle As Integer = 0
        ' Denominator for the progress percentage. When it is 0 the loop body never runs, so the
        ' division below is never reached.
        Dim PrestamoTotales As Integer = ioProyectoCausar.Detalle.Count
        Dim CantidadDetalleError As Integer = 0
        Dim porcentajeAvance As Integer = 0
        Dim StatusHistorial As String = "P"
        Dim IdDiario As String = "0"
        Dim loCmd As SqlCommand

        Dim resultado As New XmlDocument

        Dim oProyectoCausarDetalle As New ProyCausarDetalle

#Region "CREAR LA CABECERA DEL DIARIOS"

        'CODIGO PARA SACAR EL ID DEL DIARIO PRINCIPAL
        If ioProyectoCausar.Detalle.Count > 0 Then
            ' Set to "H" whenever there is at least one loan. This path then only assigns it and
            ' never reads it back.
            StatusHistorial = "H"
            ' A nonzero IdDiario means a header already exists from an earlier run, so that run's
            ' header is reused instead of creating a second one. Either way, the projects are then
            ' marked PROC.
            If ioProyectoCausar.IdDiario = 0 Then
                resultado = crearTransaccionDiario("0514", ioProyectoCausar.ValorCuota, TDocUsuarioActual & "-" & UsuarioActual, ioProyectoCausar.Nombre, "6901", String.Empty, String.Empty, loCmd, "P", "0", "0", "", "", "", "", "", "")
                ' The header's IdDiario attribute must be present. If it is missing, the exception
                ' leaves the function before any project state has changed.
                If resultado.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion principal de causar")
                End If
                IdDiario = resultado.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                'GUARDAR EN LA TABLA HISTORYADAPTER EL IDDIARIO DEL PROCESO PRINCIPAL DEL PROYECTO
                updateStatusProyectoProceso("PROYCAUSAR", IdDiario, ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, ioProyectoCausar.Proyecto)
            Else
                IdDiario = ioProyectoCausar.IdDiario
            End If
            'ACTUALIZAR EL ESTATUS DE LOS PROYECTOS COLOCARLO COMO EN PROCESO
            cambiarEstadoProyectos("PROYCAUSAR", IdDiario, "PROC")
        End If

        ' CDETINI counts loans that succeeded or were already processed, and CDETFIN is the total.
        ' The final block compares the two counts.
        Dim CDETINI As Integer = 0
        Dim CDETFIN As Integer = ioProyectoCausar.Detalle.Count

#End Region

        '--------------------------------------CODIGO REALIZADO PARA EL PROCESAMIENTO MASIVO-----------------------------------------
        For Each oDetalleItem As ProyCausarDetalle In ioProyectoCausar.Detalle
            'Por cada uno verifico si ya anteriormente no fue procesado el DetalleRubro
            Try

                'EVALUAR QUE VENGA SOLO LOS QUE SE VAN A PROCESAR
                If oDetalleItem.StatusDetalle = 2 OrElse oDetalleItem.StatusDetalle = 0 OrElse oDetalleItem.StatusDetalle = 3 Then
                    'PROCESAR
                    resultadoCuota = 1
                    resultadoCalculos = New XmlDocument
                    Dim OBJDETALLEXML As New XmlDocument

                    oProyectoCausarDetalle = New ProyCausarDetalle

                    '1) OBJETO detalle_disponible OBTENER EL DETALLE DEL PROYECTO
                    OBJDETALLEXML = get_OPrestamoXML(oDetalleItem.IdPrestamo, "1", "1", False, "", True)

                    ' Takes the first detail that get_ProYCausarC returns for this project and
                    ' loan. That detail carries the interest value and the installment XML.
                    oProyectoCausarDetalle = get_ProYCausarC(oDetalleItem.Proyecto, 1, oDetalleItem.IdPrestamo).Detalle(0)

                    Dim objDoc As New XmlDocument
                    objDoc.LoadXml(oProyectoCausarDetalle.XmlCuota)

                    If objDoc.SelectNodes("//Cuota").Count > 0 Then

                        Dim objCuota As XmlNode
                        objCuota = objDoc.SelectNodes("//Cuota").Item(0)

                        ' ImportNode deep-copies the first Cuota node into the loan document,
                        ' since a node cannot be appended across documents. procesarCausacionMes
                        ' therefore sees the loan and its first installment together.
                        OBJDETALLEXML.DocumentElement.AppendChild(OBJDETALLEXML.DocumentElement.OwnerDocument.ImportNode(objCuota, True))
                    End If
                    '2) PROCESAR
                    resultadoCalculos = procesarCausacionMes(OBJDETALLEXML.OuterXml, oProyectoCausarDetalle.ValorInteres, IdDiario)

                    Dim resultadoFinal As New XmlDocument
                    'VERIFICAR
                    If resultadoCalculos.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing AndAlso resultadoCalculos.SelectSingleNode("RESPUESTA/IDDIARIO") IsNot Nothing Then 'NO APRECE UN ERROR
                        ' The text is compared with the number 0, so "0" matches. Then
                        ' resultadoCuota becomes 0 and resultadoCuotaFinal is 0 too, which sends
                        ' the loan to the success branch.
                        If resultadoCalculos.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then
                            resultadoCuota = CInt(CDec(resultadoCalculos.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                            Dim resultadoCuotaFinal As Integer = 0
                            If (resultadoCuotaFinal = 0) AndAlso (resultadoCuota = 0) Then
                                CDETINI += 1
                                'proceso de validar total prestamos
                                updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", resultadoCalculos.SelectSingleNode("RESPUESTA/IDDIARIO").InnerText, ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oProyectoCausarDetalle.Proyecto, oProyectoCausarDetalle.IdPrestamo, 1, "OK - PROCESO", "")
                            Else
                                CantidadDetalleError += 1
                                If resultadoCalculos.SelectSingleNode("/RESPUESTA/DESCRIPCION") IsNot Nothing Then
                                    updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", "0", ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oProyectoCausarDetalle.Proyecto, oProyectoCausarDetalle.IdPrestamo, 2, resultadoCalculos.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText.Trim(), "")
                                Else
                                    updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", "0", ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oProyectoCausarDetalle.Proyecto, oProyectoCausarDetalle.IdPrestamo, 2, "Error calculando contabilidad", "")
                                End If
                                resultadoFinal.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & resultadoCuota & "</DESCRIPCION></RESPUESTA>")
                            End If
                        Else
                            CantidadDetalleError += 1
                            If resultadoCalculos.SelectSingleNode("/RESPUESTA/DESCRIPCION") IsNot Nothing Then
                                updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", "0", ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oProyectoCausarDetalle.Proyecto, oProyectoCausarDetalle.IdPrestamo, 2, resultadoCalculos.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText.Trim(), "")
                            Else
                                updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", "0", ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oProyectoCausarDetalle.Proyecto, oProyectoCausarDetalle.IdPrestamo, 2, "Error al procesar la causacion", "")
                            End If

                            resultadoFinal.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & resultadoCuota & "</DESCRIPCION></RESPUESTA>")
                        End If
                    Else
                        If resultadoCalculos.SelectSingleNode("/RESPUESTA/DESCRIPCION") IsNot Nothing Then
                            updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", "0", ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oProyectoCausarDetalle.Proyecto, oProyectoCausarDetalle.IdPrestamo, 2, resultadoCalculos.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText.Trim(), "")
                        Else
                            updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", "0", ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oProyectoCausarDetalle.Proyecto, oProyectoCausarDetalle.IdPrestamo, 2, "Error al procesar la causacion", "")
                        End If
                        resultadoFinal.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & resultadoCuota & "</DESCRIPCION></RESPUESTA>")
                    End If
                Else
                    'PROYECTO DETALLE YA FUE PROCESADO
                    CDETINI += 1
                End If


                If oProceso IsNot Nothing Then
                    CantidadDetalle = CantidadDetalle + 1
                    ' Math.Round uses banker's rounding. For example, 1 of 8 loans gives 12.5,
                    ' which rounds to 12, while 3 of 8 gives 37.5, which rounds to 38. The last
                    ' loan always gives 100.
                    porcentajeAvance = Round((CantidadDetalle / PrestamoTotales) * 100)
                    oProceso.Avance = porcentajeAvance
                    updateProceso(oProceso)
                End If
            Catch ex As Exception
                If oProceso IsNot Nothing Then
                    ' Progress also advances for a loan that threw, so the percentage still
                    ' reaches 100 when some loans fail.
                    CantidadDetalle = CantidadDetalle + 1
                    porcentajeAvance = Round((CantidadDetalle / PrestamoTotales) * 100)
                    oProceso.Avance = porcentajeAvance
                    updateProceso(oProceso)
                End If
                CantidadDetalleError = CantidadDetalleError + 1
                ' The identifiers come from oDetalleItem rather than oProyectoCausarDetalle,
                ' because the exception may come before or from the detail lookup, leaving that
                ' object empty or stale.
                updateStatusProyectoDetalleProceso("PROYCAUSARDETALLE", "0", ioProyectoCausar.Ctivo, ioProyectoCausar.CodCtivo, oDetalleItem.Proyecto, oDetalleItem.IdPrestamo, 2, "Error procesando detalle causar", "")
            End Try
        Next

        'VERIFICO SI METODO ANTERIOR TODO SE HA EJECUTADO CORRECTAMENTE
        Try

            Dim DocFinal As XmlDocument = New XmlDocument
            ' With an empty detail list, both counters are 0 and no errors occur. The projects are
            ' then set to OKPRO with IdDiario "0", and ERROR 0 is returned.
            If CantidadDetalleError = 0 Then
                If CDETINI = CDETFIN Then
                    'ACTUALIZAR EL ESTATUS DE LOS PROYECTOS COLOCARLO COMO APROBADOS
                    cambiarEstadoProyectos("PROYCAUSAR", IdDiario, "OKPRO")

                    DocFinal.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TODO EL DETALLE DEL PROYECTO SE HA EJECUTADO EXITOSAMENTE</DESCRIPCION></RESPUESTA>")
                    Return DocFinal
                Else 'ERRORES
                    If oProceso IsNot Nothing Then
                        ' On failure, progress is forced to 100 and Estado to ERROR before the
                        ' projects are set to ERPRO.
                        oProceso.Avance = 100
                        oProceso.Estado = "ERROR"
                        updateProceso(oProceso)
                    End If
                    '----------CODIGO PARA DETENER LOS SUBPROYECTOS--------------
                    'ACTUALIZAR EL ESTATUS DE LOS PROYECTOS COLOCARLO COMO POR APROBAR PORQUE TUVO ERROR
                    cambiarEstadoProyectos("PROYCAUSAR", IdDiario, "ERPRO")

                    DocFinal.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                    Return DocFinal
                End If
            Else
                If oProceso IsNot Nothing Then
                    oProceso.Avance = 100
                    oProceso.Estado = "ERROR"
                    updateProceso(oProceso)
                End If
                '----------CODIGO PARA DETENER LOS SUBPROYECTOS--------------
                'ACTUALIZAR EL ESTATUS DE LOS PROYECTOS COLOCARLO COMO POR APROBAR PORQUE TUVO ERROR
                cambiarEstadoProyectos("PROYCAUSAR", IdDiario, "ERPRO")

                DocFinal.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                Return DocFinal
            End If

        Catch ex As Exception
            'ERROR
            If oProceso IsNot Nothing Then
                ' Any exception while updating the final states becomes ERROR 10003 instead of
                ' propagating. The per-loan statuses already written stay as they are.
                oProceso.Avance = 100
                oProceso.Estado = "ERROR"
                updateProceso(oProceso)
            End If
            Dim DocFinalError As XmlDocument = New XmlDocument
            DocFinalError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return DocFinalError
        End Try

    End Function
#End Region

#Region "V2 PROYECTO COMPRA"
    ''' <summary>
    ''' Purchases every loan of a project, each in its own database transaction. Loans committed
    ''' before a later failure stay committed. The result depends on the last loan processed: its
    ''' purchase answer is returned when its accounting succeeded, otherwise an ERROR 10003
    ''' document.
    ''' </summary>
    Public Function procesarCompraV2(ioProyectoCompra As ProyCompra, sProyectoSerializado As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument

        'Parametros que voy a utilizar, despues paso a un objeto
        Dim resultadoPRSTM As New XmlDocument
        Dim resultadoCuota As Integer = 1
        Dim CantidadDetalle As Integer = 0
        Dim PrestamoTotales As Integer = ioProyectoCompra.Detalle.Count
        Dim porcentajeAvance As Integer = 0
        Dim StatusHistorial As String = "P"
        Dim IdDiario As String = "0"
        Dim loCmd As SqlCommand
        Dim lsMensajeTrx As String

        Dim resultado As New XmlDocument

        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oProyectoCompraDetalle As New ProyCompraDetalle
        Dim ObjPrestamoSTM As PRSTSM
        Dim lsPrestamo As String
        Dim Ctivo As String
        Dim CodCtivo As String

        Dim lsGrupoGiro As String
        Dim loDtsPPal As New XmlDocument
        Dim xnGrupoPPal As XmlNode
        Dim loDoc As New XmlDocument

#Region "CREAR LA CABECERA DEL DIARIOS"

        'CODIGO PARA SACAR EL ID DEL DIARIO PRINCIPAL
        If ioProyectoCompra.Detalle.Count > 0 Then
            StatusHistorial = "H"
            ' A new header entry is always created here, for the full ValorCompra and the
            ' destination account, with no reuse of an earlier IdDiario.
            resultado = crearTransaccionDiario("0508", ioProyectoCompra.ValorCompra, TDocUsuarioActual & "-" & UsuarioActual, ioProyectoCompra.Nombre, ioProyectoCompra.IdCuentaDestino, String.Empty, String.Empty, loCmd, "P", "0", "0", "", "", "", "", "", "")
            If resultado.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion principal de la venta")
            End If
            IdDiario = resultado.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
        End If

#End Region

        For Each oDetalleItem As ProyCompraDetalle In ioProyectoCompra.Detalle

            ' Each loan gets a fresh command bound to a new transaction. If none can be opened,
            ' the connection is closed and Nothing is returned, skipping all later loans and the
            ' final stage.
            loCmd = oGSQL.crearTransaccion(resultadoCuota, lsMensajeTrx)
            If loCmd Is Nothing Then
                oGSQL.closeConnection()
                Return Nothing
            End If

            Try
            ' Reset at the start of each loan. After the loop it holds only the last loan's
            ' outcome, and it stays 1 when that loan failed before the accounting step.
            resultadoCuota = 1
            resultadoPRSTM = New XmlDocument
            oProyectoCompraDetalle = New ProyCompraDetalle

            'Aca se tiene la instancia del prestamo que se va a procesar su cuota
            ObjPrestamoSTM = get_OPrestamoObj(oDetalleItem.IdPrestamo, "")

            'para sacar el detalle del prestamo
            oProyectoCompraDetalle = get_ProYComprasC(oDetalleItem.Ctivo, 1, oDetalleItem.IdPrestamo).Detalle.Item(0)

            'OBTENER LISTA DE ENTIDADES
            loDoc = empresa_DProductosxFondo(ObjPrestamoSTM.Producto)
            ' Takes the first row of the product's fund configuration, which must exist. A missing
            ' row makes the next line throw, rolling back this loan.
            xnGrupoPPal = loDoc.SelectSingleNode("/RESPUESTA/row")

            'Creo transaccion en el diario
            loDtsPPal.LoadXml(xnGrupoPPal.SelectSingleNode("//TrxsPPal").InnerXml)
            If loDtsPPal.SelectSingleNode("//TRX[@TRX='COMPRA']") Is Nothing Then Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            If loDtsPPal.SelectSingleNode("//TRX[@TRX='COMPRA' and @IDTRX]") Is Nothing Then Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")

            ' The IDTRX attribute of the COMPRA entry is the journal transaction code for this
            ' loan's entry. Both lines above ensure it exists, and the line below rejects a blank
            ' one.
            lsGrupoGiro = loDtsPPal.SelectSingleNode("//TRX[@TRX='COMPRA']").Attributes.GetNamedItem("IDTRX").Value.Trim
            If lsGrupoGiro.Trim.Equals(String.Empty) Then Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")

            ' The loan entry is posted on loCmd, so it belongs to this loan's transaction. It uses
            ' StatusHistorial "H" and the header IdDiario as parent, for the loan's own VCompra
            ' amount.
            resultado = crearTransaccionDiario(lsGrupoGiro, oDetalleItem.VCompra, ObjPrestamoSTM.TDoc.Trim & "-" & ObjPrestamoSTM.NDoc.Trim, "COMPRA CREDITO No " & ObjPrestamoSTM.Ctivo, ioProyectoCompra.IdCuentaDestino, String.Empty, String.Empty, loCmd, StatusHistorial, IdDiario, "0", "", "", "", "", "", "")
            ' A missing ERROR node or any value other than "0" ends up in the catch below, which
            ' rolls the transaction back.
            If Not resultado.SelectSingleNode("//ERROR").InnerText = "0" Then Throw New Exception("Error creando transaccion en el diario")

            If resultado.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then Throw New Exception("Error al crear la transaccion")
            If resultado.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
            If resultado.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
            ' The new entry's IdDiario is the link between the purchase processing and the
            ' accounting below. The accounting step receives it converted with CDbl.
            lsPrestamo = resultado.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            CodCtivo = resultado.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            Ctivo = resultado.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

            Dim resultadoCalculos As New XmlDocument

            ' resultadoCalculos is passed in here and then handed on to calcularContabilidad. The
            ' two steps share it.
            resultadoPRSTM = ObjPrestamoSTM.procesarCompraPRSTMSV2(oProyectoCompraDetalle, ioProyectoCompra, Me.gsConexion, Me.gsUsuarioActual, Me.IPOrigen, lsPrestamo, loCmd, resultadoCalculos)

            Dim xmlResultadoCalculoContable As New XmlDocument
            Dim soloCalVal As New XmlDocument
            Dim resultadoFinal As New XmlDocument

            'SI EL PRESTAMO SE PROCESO CORRECTAMENTE
            If resultadoPRSTM.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing Then
                If resultadoPRSTM.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then 'NO APRECE UN ERROR
                    'RESULTADO DE PROCESAR LA CONTABILIDAD
                    soloCalVal = ObjPrestamoSTM.calcularContabilidad(ioProyectoCompra.FCompra, ObjPrestamoSTM.TDoc.Trim & "-" & ObjPrestamoSTM.NDoc.Trim, "Proceso de Compra No." & ioProyectoCompra.CodCtivo, resultadoCalculos, ioProyectoCompra.ValorCompra, "0", String.Empty, "6002", Nothing, Me.gsConexion, CDbl(lsPrestamo))
                    ' CDec then CInt turns text such as "0" into 0. Non-numeric text throws and
                    ' leads to a rollback.
                    resultadoCuota = CInt(CDec(soloCalVal.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                    Dim resultadoCuotaFinal As Integer = 0
                    If (resultadoCuotaFinal = 0) AndAlso (resultadoCuota = 0) Then
                        'ACEPTO LOS COMAMDOS QUE ME HAN MANDADO
                        If loCmd.Transaction IsNot Nothing Then loCmd.Transaction.Commit()
                        If loCmd.Connection.State = ConnectionState.Open Then loCmd.Connection.Close()
                    Else
                        'RLLBACK DE LA(S) TRANSAIONES
                        If loCmd.Transaction IsNot Nothing Then loCmd.Transaction.Rollback()
                        If loCmd.Connection.State = ConnectionState.Open Then loCmd.Connection.Close()
                        soloCalVal.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & resultadoCuota & "</DESCRIPCION></RESPUESTA>")
                    End If
                Else
                    If loCmd.Transaction IsNot Nothing Then loCmd.Transaction.Rollback()
                    If loCmd.Connection.State = ConnectionState.Open Then loCmd.Connection.Close()
                    soloCalVal.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & resultadoCuota & "</DESCRIPCION></RESPUESTA>")
                End If
            Else
                If loCmd.Transaction IsNot Nothing Then loCmd.Transaction.Rollback()
                If loCmd.Connection.State = ConnectionState.Open Then loCmd.Connection.Close()
                soloCalVal.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & resultadoCuota & "</DESCRIPCION></RESPUESTA>")
            End If
            Catch ex As Exception
                ' Undoes this loan's transaction, then rethrows so the caller sees the original
                ' exception. The final stage does not run.
                deshacerTransaccion(loCmd)
                Throw
            End Try

            ' Progress advances after every loan that did not throw, including rolled-back ones.
            ' For example, 2 of 4 loans gives 50.
            If oProceso IsNot Nothing Then
                CantidadDetalle = CantidadDetalle + 1
                porcentajeAvance = Round((CantidadDetalle / PrestamoTotales) * 100)
                oProceso.Avance = porcentajeAvance
                updateProceso(oProceso)
            End If

        Next

        ' An exception thrown while building or posting a loan rolls back that loan's transaction
        ' and leaves procesarCompraV2 at once, and loans committed before it stay committed.
        Try
            'GUARDAR EN EL HISTORIO DE PROCESO VENTA
            If resultadoCuota = 0 Then
                Dim resProyecto As New XmlDocument()
                resProyecto = get_TprocesosxPrestamo(ioProyectoCompra.Ctivo, "COMPRA")
                ' The current SubEstado and Estado of the COMPRA process are saved as the previous
                ' states. Only then are the object's states set to Aprobada and Terminado and the
                ' object handed to caja_AdministrativoProyectos.
                ioProyectoCompra.EstadoA = resProyecto.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                ioProyectoCompra.EstadoPA = resProyecto.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                ioProyectoCompra.Estado = "Aprobada"
                ioProyectoCompra.EstadoP = "Terminado"
                Dim resultadoCDAdmin As New XmlDocument
                Dim Categorias As XmlDocument
                Categorias = New XmlDocument()
                Categorias.LoadXml("<CATEGORIAS/>")

                'REALIZO LA AUTORIZACION DE EGRESO ADMINISTARTIVOS
                resultadoCDAdmin = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", Categorias, 0, "6901", gsIdKatios, "AEPV", 0D, "0504", ioProyectoCompra.Ctivo, ioProyectoCompra, "COMPRA", "", "", "", "")

                If Not oProceso Is Nothing Then
                    'GENERAR PLANTILLA DE VALIDACION RESULTADO
                    Dim xmlParamProperty As New XmlDocument
                    ' If pathBase is missing, ToString throws, and the catch below turns that into
                    ' ERROR 10003.
                    Dim vpath As String = ConfigurationManager.AppSettings("pathBase").ToString
                    xmlParamProperty.LoadXml("<DATOS><PROYECTO>" & ioProyectoCompra.Proyecto & "</PROYECTO><TIPO1>3</TIPO1></DATOS>")

                    ' The timestamp keeps each run's file name distinct. loComp has no extension,
                    ' which is why ".csv" is added when the name is stored on the process.
                    Dim loComp As String = vpath & "/Docs/PlantillaDC/MigracionVenta_" & Format(Now, "yyyyMMddHHmmsss")

                    ' Builds the validation output for this project from SP_GETVALIDACIONPROYECTO
                    ' into loComp. This happens only when a process record exists, since the file
                    ' name is stored on it.
                    ejecutarStoredGen("SP_GETVALIDACIONPROYECTO", xmlParamProperty, loComp, oProceso, 0)

                    oProceso.Archivo = loComp & ".csv"
                    updateProceso(oProceso)

                    Return resultadoPRSTM
                End If

                ' Without a process record no validation file is produced. The last loan's
                ' purchase answer is returned directly.
                Return resultadoPRSTM

            Else

                Dim DocFinalError As XmlDocument = New XmlDocument
                DocFinalError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                Return DocFinalError
            End If
        Catch ex As Exception
            ' An exception here turns into the same ERROR 10003 document as a failed last loan, so
            ' the caller cannot tell the two apart.
            Dim DocFinalError As XmlDocument = New XmlDocument
            DocFinalError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return DocFinalError
        End Try
    End Function
#End Region

#End Region

End Class
