' Posts purchase projects: each detail line of a ProyCompra is recorded as a loan purchase inside
' its own SQL transaction, under a principal journal entry, and project and detail statuses are
' written back as work proceeds. procesarCompraV3 and procesarCompra follow the same path. They
' may create a parent journal entry, then for each detail open a transaction with
' GSQL.crearTransaccion, create a child entry with crearTransaccionDiario, and let the PRSTSM loan
' object post the purchase before committing or rolling back and closing the connection. An
' optional ProcesosEA receives progress percentages through updateProceso. procesarCompraFondeador
' posts one funder purchase for a single loan and applies its accounting in one transaction.
' Locally built replies use RESPUESTA/ERROR/DESCRIPCION, where ERROR 0 means success, and Nothing
' is returned when no transaction can be opened.
Imports System.Data.SqlClient
Imports PrisaDex
Imports System.Configuration
Imports System.Xml
Imports ElraZo
Partial Public Class FRNKatios


    ''' <summary>
    ''' Returns ERROR 0 only when no detail failed and every detail either succeeded or was skipped
    ''' for its status; otherwise it returns 10003 and sets the project to ERPRO. An exception while
    ''' creating the principal entry is not caught here and reaches the caller.
    ''' </summary>
    Public Function procesarCompraV3(ByVal ioProyectoCompra As ProyCompra, ByVal sProyectoSerializado As String, Optional ByVal oProceso As ProcesosEA = Nothing) As Xml.XmlDocument
        Dim TrxCX As SqlCommand
        Dim sError, idTrx As String
        Dim oComandoProceso As ProyCompraDetalle
        Dim objGsql As GSQL
        ' Counts failed details. Any non-zero value forces the ERPRO outcome in the final block.
        Dim Error_Renamed As Integer = 0
        Dim rta As New Xml.XmlDocument
        ' total is passed to crearTransaccion and later reused to hold the accounting error code
        ' from calcularContabilidad. count is the denominator for the progress percentage.
        Dim count, total, tipoError As Integer
        Dim RtaLiq As Xml.XmlDocument
        Dim doc_TPrestamos As Xml.XmlDocument
        Dim xmlDocATRXP As Xml.XmlDocument
        Dim nodeTrx As Xml.XmlNode

        total = 1
        count = ioProyectoCompra.Detalle.Count 'contador de avance

        Dim contT As Integer = 0
        Dim avance As Integer = 0

        ' The loop only runs when Detalle is non-empty, and tipoTrx becomes "H" in exactly that
        ' case, so every child entry in this method is created with "H".
        Dim tipoTrx As String = "P" 'tipo provisional o Historica
        ' Stays "0" when Detalle is empty, and that "0" is what the final cambiarEstadoProyectos
        ' call then receives.
        Dim idDiarioP As String = "0" 'id del diario de la principal
        RtaLiq = New Xml.XmlDocument

        objGsql = New GSQL(gsConexion)
        oComandoProceso = New ProyCompraDetalle 'Objeto que se envia para crear evento en contabilidad para dar ok al proceso
        doc_TPrestamos = New Xml.XmlDocument
        xmlDocATRXP = New Xml.XmlDocument

        ' A principal entry is created only when the project has no IdDiario yet, so a rerun of a
        ' project that already carries one reuses it instead of creating a second parent.
        If ioProyectoCompra.Detalle.Count > 0 Then
            tipoTrx = "H"

            If ioProyectoCompra.IdDiario = 0 Then
                ' The principal entry uses transaction code "0508" for the whole ValorCompra,
                ' referenced by the current user's document. It is created before any per-detail
                ' transaction exists.
                RtaLiq = crearTransaccionDiario("0508", ioProyectoCompra.ValorCompra,
                TDocUsuarioActual + "-" + UsuarioActual, ioProyectoCompra.Nombre, ioProyectoCompra.IdCuentaDestino, String.Empty, String.Empty, TrxCX, "P", "0", "0", "", "", "", "", "", "")
                ' A reply without an IdDiario attribute aborts the whole run before the project is
                ' moved to PROC.
                If RtaLiq.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion principal de la venta")
                End If
                idDiarioP = RtaLiq.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                ' Stores the new principal id on the project, so the next run takes the Else
                ' branch.
                updateStatusProyectoProceso("PROYCOMPRA", idDiarioP, ioProyectoCompra.Ctivo, ioProyectoCompra.CodCtivo, ioProyectoCompra.Proyecto)

            Else
                idDiarioP = ioProyectoCompra.IdDiario
            End If

            ' The project is marked PROC before any detail runs. The final block moves it to OKPRO
            ' or ERPRO, unless the method returns Nothing first.
            cambiarEstadoProyectos("PROYCOMPRA", idDiarioP, "PROC") 'cambioEstado
        End If

        'procesar cada una de las compras
        Dim ok As Integer = 0
        ' Compared with ok at the end. Details skipped because of their status are counted in ok,
        ' so they do not block success.
        Dim totalDetalle As Integer = ioProyectoCompra.Detalle.Count
        Dim NDoc As String

        ' Each detail gets its own transaction. A failure rolls back only that detail, and details
        ' already committed stay committed.
        For Each oCompra As ProyCompraDetalle In ioProyectoCompra.Detalle

            Try
                ' Only statuses 0, 2 and 3 are processed. A successful detail is set to status 1
                ' below, so a rerun counts it as ok without posting it again.
                If oCompra.StatusDetalle = 2 OrElse oCompra.StatusDetalle = 0 OrElse oCompra.StatusDetalle = 3 Then

                    ' If no transaction can be opened, the method returns Nothing at once. Later
                    ' details are never reached and the project stays in PROC.
                    TrxCX = objGsql.crearTransaccion(total, idTrx)
                    If TrxCX Is Nothing Then
                        objGsql.closeConnection()
                        Return Nothing
                    Else
                        total = 1
                        rta = New Xml.XmlDocument
                        oComandoProceso = New ProyCompraDetalle

                        'Se Obtiene el Prestamo para procesar la transaccion.
                        Dim oPres As PRSTSM = get_OPrestamoObj(oCompra.IdPrestamo, "")
                        'Se Obtiene los datos del prestamo
                        oComandoProceso = get_ProYComprasC(oCompra.Proyecto, 1, oCompra.IdPrestamo).Detalle.Item(0)

                        'Se consulta la configuracion de la Transaccion 
                        doc_TPrestamos = empresa_DProductosxFondo(oPres.Producto)
                        ' The product configuration must contain RESPUESTA/row with a TrxsPPal
                        ' node. If either is missing, a null reference is raised and the Catch
                        ' marks the detail as failed.
                        nodeTrx = doc_TPrestamos.SelectSingleNode("/RESPUESTA/row")
                        ' The text inside TrxsPPal is parsed as its own document. xmlDocATRXP is
                        ' shared across iterations, and LoadXml replaces its content each time.
                        xmlDocATRXP.LoadXml(nodeTrx.SelectSingleNode("//TrxsPPal").InnerXml)
                        If xmlDocATRXP.SelectSingleNode("//TRX[@TRX='COMPRA']") Is Nothing Then
                            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                        End If
                        If xmlDocATRXP.SelectSingleNode("//TRX[@TRX='COMPRA' and @IDTRX]") Is Nothing Then
                            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                        End If
                        ' The IDTRX of the COMPRA entry becomes the journal transaction code for
                        ' this detail's child entry.
                        Dim tipo_trx_p As String = xmlDocATRXP.SelectSingleNode("//TRX[@TRX='COMPRA']").Attributes.GetNamedItem("IDTRX").Value.Trim()
                        If tipo_trx_p.Trim().Equals(String.Empty) Then
                            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                        End If

                        'validar que exista prestamo el rechazado no cuenta para la compra no puede tener mas de una 
                        Dim Verificacion_venta As String
                        ' Counts ACTIVO rows in VENTAXFONDO for this loan, the current Idkatios
                        ' and the project's funder document type and number. Single quotes are
                        ' doubled before concatenation. A purchase needs at least one active sale.
                        Verificacion_venta = "SELECT COUNT(IDPRESTAMO) " &
                                             "FROM VENTAXFONDO WITH(NOLOCK) " &
                                             "WHERE IDPRESTAMO='" & oPres.IdPrestamo.Replace("'", "''") & "' AND IDKATIOS='" & Idkatios.Replace("'", "''") &
                                             "' AND TDocF = '" & ioProyectoCompra.TDocFondeador.Replace("'", "''") & "' AND NDocF = '" & ioProyectoCompra.NDocFondeador.Replace("'", "''") &
                                             "' AND Estado = 'ACTIVO' "
                        NDoc = CStr(ejecutarQueryGenerico(Verificacion_venta, "2", "0"))
                        ' Zero active sales rejects the detail before any journal entry is created
                        ' for it.
                        If NDoc = 0 Then
                            Error_Renamed += 1
                            If Not TrxCX.Transaction Is Nothing Then
                                TrxCX.Transaction.Rollback()
                            End If

                            If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                                TrxCX.Connection.Close()
                            End If
                            Dim rtaEmpty As New Xml.XmlDocument
                            rtaEmpty.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR, LA COMPRA CONTIENE CREDITOS SIN VENTAS ACTIVAS</DESCRIPCION></RESPUESTA>")
                            updateStatusProyectoDetalleProceso("PROYCOMPRADETALLE", "0", oComandoProceso.Ctivo, oComandoProceso.CodCtivo,
                                                               oComandoProceso.Proyecto, oComandoProceso.IdPrestamo, 2, "La compra contiene creditos con compras activas", "")
                            ' Exit Try jumps past the rest of the Try block, including the
                            ' progress update. For example, with 3 details and one rejected here,
                            ' contT reaches only 2, so Avance stops at 67 until the final block
                            ' sets it to 100.
                            Exit Try
                        End If

                        ' The child entry is built from the configured code, this detail's
                        ' VCompra, the loan holder's document and the loan's Ctivo in the label.
                        ' It is linked to idDiarioP and written inside TrxCX, so it rolls back
                        ' together with the detail.
                        RtaLiq = crearTransaccionDiario(tipo_trx_p, oCompra.VCompra, oPres.TDoc.Trim + "-" + oPres.NDoc.Trim, "COMPRA CREDITO No " + CStr(oPres.Ctivo), CStr(oCompra.IdPrestamo), String.Empty, String.Empty, TrxCX, tipoTrx, idDiarioP, "0", "", "", "", "", "", "")
                        ' A reply with no ERROR node raises a null reference here, which the Catch
                        ' handles as a failed detail.
                        If RtaLiq.SelectSingleNode("//ERROR").InnerText <> "0" Then
                            Throw New Exception("Error creando transaccion en el diario")
                        End If
                        If RtaLiq.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                            Throw New Exception("Error al crear la transaccion")
                        End If
                        If RtaLiq.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                            Throw New Exception("Error al crear la transaccion")
                        End If
                        If RtaLiq.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                            Throw New Exception("Error al crear la transaccion")
                        End If
                        ' idTrxxP is the child journal id. It is handed to the loan posting and
                        ' the accounting step, and it is stored on the detail when the detail
                        ' succeeds.
                        Dim idTrxxP As String = RtaLiq.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                        Dim CodCtivoP As String = RtaLiq.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                        Dim CtivoP As String = RtaLiq.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

                        'Se procesa la compra

                        Dim XDocXRtaP As New XmlDocument
                        ' XDocXRtaP is passed in empty and then given to calcularContabilidad, so
                        ' the accounting step depends on what this call puts into it.
                        rta = oPres.procesarCompraPRSTMSV2(oComandoProceso, ioProyectoCompra, gsConexion, gsUsuarioActual, IPOrigen, idTrxxP, TrxCX, XDocXRtaP)

                        Dim dv As New Xml.XmlDocument()
                        Dim rtaAux As New Xml.XmlDocument
                        Dim rtaDiario As New Xml.XmlDocument

                        ' There are three outcomes. ERROR 0 goes on to accounting, a non-zero
                        ' ERROR fails the detail, and a missing ERROR rolls back without
                        ' incrementing Error_Renamed. That last case still ends in ERPRO, because
                        ' ok is not incremented either and the final ok = totalDetalle test fails.
                        If Not rta.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                            If CDbl(rta.SelectSingleNode("/RESPUESTA/ERROR").InnerText) = 0 Then
                                ' Accounting uses the project's FCompra date, the code "6002" and
                                ' the project's ValorCompra rather than this detail's VCompra,
                                ' tied to the child journal id.
                                rtaAux = oPres.calcularContabilidad(ioProyectoCompra.FCompra, oPres.TDoc.Trim + "-" + oPres.NDoc.Trim,
                                                                        "Proceso de Compra No." & ioProyectoCompra.CodCtivo,
                                                                        XDocXRtaP,
                                                                        ioProyectoCompra.ValorCompra, "0",
                                                                        String.Empty, "6002", Nothing, gsConexion,
                                                                        CDbl(idTrxxP))
                                ' total takes the accounting ERROR value through CDec. Since
                                ' tipoError is always 0 here, total alone decides between commit
                                ' and rollback.
                                total = Convert.ToInt32(CDec(rtaAux.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                                tipoError = 0

                                If tipoError = 0 AndAlso total = 0 Then
                                    ok += 1
                                    If Not TrxCX.Transaction Is Nothing Then
                                        ' This is the only place in this method where a detail's
                                        ' transaction is committed. The connection is closed right
                                        ' after the commit.
                                        TrxCX.Transaction.Commit()
                                    End If


                                    If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                                        TrxCX.Connection.Close()
                                    End If

                                    ' Status 1 with the child journal id. Status 1 falls outside
                                    ' 0, 2 and 3, so later runs skip this detail.
                                    updateStatusProyectoDetalleProceso("PROYCOMPRADETALLE", idTrxxP, oComandoProceso.Ctivo, oComandoProceso.CodCtivo,
                                                                   oComandoProceso.Proyecto, oComandoProceso.IdPrestamo, 1, "OK - PROCESO", "")
                                Else
                                    Error_Renamed += 1

                                    ' The rollback undoes both the child journal entry and the
                                    ' loan posting for this detail.
                                    If Not TrxCX.Transaction Is Nothing Then
                                        TrxCX.Transaction.Rollback()
                                    End If

                                    If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                                        TrxCX.Connection.Close()
                                    End If

                                    updateStatusProyectoDetalleProceso("PROYCOMPRADETALLE", "0", oComandoProceso.Ctivo, oComandoProceso.CodCtivo,
                                                                   oComandoProceso.Proyecto, oComandoProceso.IdPrestamo, 2, "Error calculando contabilidad", "")
                                    rtaAux.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & total & "</DESCRIPCION></RESPUESTA>")
                                End If

                            Else
                                Error_Renamed += 1

                                If Not TrxCX.Transaction Is Nothing Then
                                    TrxCX.Transaction.Rollback()
                                End If

                                If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                                    TrxCX.Connection.Close()
                                End If

                                updateStatusProyectoDetalleProceso("PROYCOMPRADETALLE", "0", oComandoProceso.Ctivo, oComandoProceso.CodCtivo,
                                                                   oComandoProceso.Proyecto, oComandoProceso.IdPrestamo, 2, "Error al procesar la compra", "")
                                rtaAux.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & total & "</DESCRIPCION></RESPUESTA>")
                            End If
                        Else

                            ' Reached when the loan posting reply has no ERROR node at all.
                            If Not TrxCX.Transaction Is Nothing Then
                                TrxCX.Transaction.Rollback()
                            End If


                            If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                                TrxCX.Connection.Close()
                            End If
                            updateStatusProyectoDetalleProceso("PROYCOMPRADETALLE", "0", oComandoProceso.Ctivo, oComandoProceso.CodCtivo,
                                                               oComandoProceso.Proyecto, oComandoProceso.IdPrestamo, 2, "Error al procesar la compra", "")
                            rtaAux.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & total & "</DESCRIPCION></RESPUESTA>")
                        End If


                    End If
                Else
                    ' A detail whose status is not 0, 2 or 3 counts as done without any database
                    ' work.
                    ok += 1
                End If

                If Not oProceso Is Nothing Then
                    contT += 1

                    ' The percentage is rounded by CInt. For example, 2 of 3 details gives 66.67,
                    ' which becomes 67.
                    avance = CInt(contT / count * 100)
                    oProceso.Avance = avance
                    updateProceso(oProceso)
                End If
            Catch ex As Exception
                ' Exceptions also advance progress, so a failing detail does not hold back the
                ' percentage.
                If Not oProceso Is Nothing Then
                    contT += 1

                    avance = CInt(contT / count * 100)
                    oProceso.Avance = avance
                    updateProceso(oProceso)
                End If

                Error_Renamed += 1

                ' Rolls back whatever transaction TrxCX holds at this point.
                If Not TrxCX.Transaction Is Nothing Then
                    TrxCX.Transaction.Rollback()
                End If


                If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                    TrxCX.Connection.Close()
                End If

                ' Uses oCompra's fields because the exception may happen before oComandoProceso is
                ' loaded for this detail.
                updateStatusProyectoDetalleProceso("PROYCOMPRADETALLE", "0", oCompra.Ctivo, oCompra.CodCtivo,
                                                   oCompra.Proyecto, oCompra.IdPrestamo, 2, "Error procesando detalle compra", "")
            End Try

        Next

        ' Success needs both no counted errors and ok equal to the number of details. With an
        ' empty Detalle both hold (0 = 0), so the project goes to OKPRO with idDiarioP "0".
        Try
            ''Esta secion solo se procesa cuando se inicia el proyecto desde el detalle
            Dim rtaD As New Xml.XmlDocument
            If Error_Renamed = 0 Then
                If ok = totalDetalle Then

                    'cambiarEstado
                    cambiarEstadoProyectos("PROYCOMPRA", idDiarioP, "OKPRO")
                    If Not oProceso Is Nothing Then
                        Dim oResult As New Xml.XmlDocument
                        oProceso.Avance = 100

                        ' If the pathBase setting is missing, the outer Catch returns "ERROR AL
                        ' ACTUALIZAR EL ESTADO" and marks the process ERROR, even though the
                        ' project was already set to OKPRO.
                        Dim pathBase = System.Configuration.ConfigurationManager.AppSettings("pathBase").ToString
                        ' Parameters for SP_GETVALIDACIONPROYECTO: the project name and TIPO1 "3".
                        oResult.LoadXml("<DATOS>" +
                                        "<PROYECTO>" + ioProyectoCompra.Proyecto + "</PROYECTO>" +
                                        "<TIPO1>" + "3" + "</TIPO1>" +
                                        "</DATOS>")

                        ' The output base name is stamped with the current time. Archivo records
                        ' the same path with ".csv" appended.
                        Dim stpath As String = pathBase + "/Docs/PlantillaDC/" + "MigracionVenta" + "_" + Format(Now(), "yyyyMMddHHmmsss")
                        ejecutarStoredGen("SP_GETVALIDACIONPROYECTO", oResult, stpath, oProceso, 0)
                        oProceso.Archivo = stpath + ".csv"

                        oProceso.Estado = "TERMINADO"
                        updateProceso(oProceso)
                    End If

                    rtaD.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>TODO EL DETALLE DEL PROYECTO SE HA EJECUTADO EXITOSAMENTE</DESCRIPCION></RESPUESTA>")
                    Return rtaD
                Else
                    ' This branch is reached with no counted errors when some detail's posting
                    ' reply had no ERROR node.
                    If Not oProceso Is Nothing Then
                        oProceso.Avance = 100
                        oProceso.Estado = "ERROR"
                        updateProceso(oProceso)
                    End If
                    cambiarEstadoProyectos("PROYCOMPRA", idDiarioP, "ERPRO")
                    rtaD.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                    Return rtaD

                End If

            Else
                If Not oProceso Is Nothing Then
                    oProceso.Avance = 100
                    oProceso.Estado = "ERROR"
                    updateProceso(oProceso)
                End If
                cambiarEstadoProyectos("PROYCOMPRA", idDiarioP, "ERPRO")
                rtaD.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>OCURRIO ALGUN ERROR PROCESANDO EL DETALLE DEL PROYECTO</DESCRIPCION></RESPUESTA>")
                Return rtaD

            End If
        Catch ex As Exception
            ' Any exception in the final status handling yields a 10003 reply, although some
            ' statuses may already have been written.
            If Not oProceso Is Nothing Then
                oProceso.Avance = 100
                oProceso.Estado = "ERROR"
                updateProceso(oProceso)
            End If
            Dim rtaD As New Xml.XmlDocument
            rtaD.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return rtaD
        End Try
    End Function


    ''' <summary>
    ''' A sequential variant: it stops at the first detail whose posting reply reports an error, and
    ''' exceptions inside a detail propagate to the caller after rollback. The final reply mirrors
    ''' the last detail processed.
    ''' </summary>
    Public Function procesarCompra(ByVal ioProyectoCompra As ProyCompra, ByVal sProyectoSerializado As String, Optional ByVal oProceso As ProcesosEA = Nothing) As Xml.XmlDocument
        Dim TrxCX As SqlCommand
        Dim sError, idTrx As String
        Dim total As Integer
        Dim oComandoProceso As ProyCompraDetalle
        Dim objGsql As GSQL
        Dim rta As New Xml.XmlDocument
        Dim idDiario As String
        Dim contT As Integer = 0
        Dim avance As Integer = 0

        total = 1
        'cargamos el valor del contador
        Dim count As Integer = ioProyectoCompra.Detalle.Count 'contador de avance
        Dim tipoTrx As String = "P"
        Dim idDiarioP As String = "0"
        Dim objRtaDV As New Xml.XmlDocument

        objGsql = New GSQL(gsConexion)
        oComandoProceso = New ProyCompraDetalle
        ' A parent entry exists only with more than one detail. A project with one detail keeps
        ' type "P" and parent "0", so its "0046" entry stands alone.
        If ioProyectoCompra.Detalle.Count > 1 Then
            tipoTrx = "H"
            ' The parent uses code "0047" for the whole ValorCompra. A missing IdDiario throws
            ' before any detail is touched.
            objRtaDV = crearTransaccionDiario("0047", ioProyectoCompra.ValorCompra,
                TDocUsuarioActual + "-" + UsuarioActual, ioProyectoCompra.Nombre, ioProyectoCompra.IdCuentaDestino, String.Empty, String.Empty, TrxCX, "P", "0", "0", "", "", "", "", "", "")
            If objRtaDV.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion principal de la venta")
            End If
            idDiarioP = objRtaDV.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
        End If

        'procesar cada una de las compras
        For Each oCompra As ProyCompraDetalle In ioProyectoCompra.Detalle


            ' A failure to open a transaction returns Nothing, and the final status update is
            ' skipped.
            TrxCX = objGsql.crearTransaccion(total, idTrx)
            If TrxCX Is Nothing Then
                objGsql.closeConnection()
                Return Nothing
            Else
                total = 1
                rta = New Xml.XmlDocument
                oComandoProceso = New ProyCompraDetalle

                Try
                'Se Obtiene el Prestamo para procesar la transaccion.
                Dim oPres As PRSTSM = get_OPrestamoObj(oCompra.IdPrestamo, "")
                'Se Obtiene los datos del prestamo
                oComandoProceso = get_ProYComprasC(oCompra.Ctivo, 1, oCompra.IdPrestamo).Detalle.Item(0)

                ' The child uses code "0046" for this detail's VCompra, labelled with the loan's
                ' Ctivo and pointing at the project's destination account.
                objRtaDV = crearTransaccionDiario("0046", oCompra.VCompra,
                    TDocUsuarioActual + "-" + UsuarioActual, "Compra Crédito N° " + CStr(oPres.Ctivo), ioProyectoCompra.IdCuentaDestino, String.Empty, String.Empty, TrxCX, tipoTrx, idDiarioP, "0", "", "", "", "", "", "")
                If objRtaDV.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion principal de la venta")
                Else
                    idDiario = objRtaDV.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                End If
                'Se procesa la compra
                rta = oPres.procesarCompraPRSTMS(oComandoProceso, ioProyectoCompra, gsConexion, gsUsuarioActual, IPOrigen, idDiario, TrxCX)
                Catch ex As Exception
                    ' After rollback the exception is rethrown, so remaining details are not
                    ' processed and the final block never runs.
                    deshacerTransaccion(TrxCX)
                    Throw
                End Try

                ' A reply with no ERROR node is committed the same way as ERROR "0".
                If rta.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing OrElse rta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                    If Not TrxCX.Transaction Is Nothing Then
                        TrxCX.Transaction.Commit()
                    End If
                Else
                    ' Estado changes only on the object. Nothing later in this method calls
                    ' updateProceso on this path.
                    If Not oProceso Is Nothing Then
                    If Not rta.SelectSingleNode("/RESPUESTA/DESCRIPCION") Is Nothing Then
                        oProceso.Estado = "Error procesar Compra" + rta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText
                    Else
                        oProceso.Estado = "Error procesar Compra"
                    End If
                    End If

                    If Not TrxCX.Transaction Is Nothing Then
                        TrxCX.Transaction.Rollback()
                    End If


                    If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                        TrxCX.Connection.Close()
                    End If

                    ' Leaves the loop, so later details are not attempted. Details committed
                    ' earlier stay committed.
                    Exit For
                End If

                If TrxCX.Connection.State = System.Data.ConnectionState.Open Then
                    TrxCX.Connection.Close()
                End If

                ' Progress advances only for committed details, because a failed detail has
                ' already left the loop.
                If Not oProceso Is Nothing Then
                    contT += 1

                    avance = CInt(contT / count * 100)
                    oProceso.Avance = avance
                    updateProceso(oProceso)
                End If


            End If

        Next

        Try
            ' Only the last rta decides, and after a failure that is the failing reply. A reply
            ' without ERROR was committed in the loop but leads to the error reply here. An empty
            ' Detalle also ends here.
            If Not rta.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing AndAlso rta.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then
                Dim rtaEstado As New Xml.XmlDocument
                ' Copies the current Estado and SubEstado of the project's COMPRA process into
                ' EstadoPA and EstadoA before the new states are set.
                rtaEstado = get_TprocesosxPrestamo(ioProyectoCompra.Proyecto, "COMPRA")
                ioProyectoCompra.EstadoA = rtaEstado.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                ioProyectoCompra.EstadoPA = rtaEstado.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                ioProyectoCompra.Estado = "Aprobada"
                ioProyectoCompra.EstadoP = "Terminado"
                Dim resultado As New Xml.XmlDocument
                Dim objrtaCatxml As New Xml.XmlDocument
                objrtaCatxml.LoadXml("<CATEGORIAS/>")
                ' Receives the project after its states are set, with codes "6901", "AEPV" and
                ' "0504" and the project's Ctivo.
                resultado = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", objrtaCatxml, 0, "6901", gsIdKatios, "AEPV", 0, "0504", ioProyectoCompra.Ctivo, ioProyectoCompra, "COMPRA", "", "", "", "")
                ' Returns the last detail's posting reply, not a summary of the run.
                Return rta
            Else
                Dim rtaAct As New Xml.XmlDocument
                rtaAct.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                Return rtaAct
            End If
        Catch ex As Exception
            Dim rtaD As New Xml.XmlDocument
            rtaD.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return rtaD
        End Try
    End Function

    ''' <summary>
    ''' Posts a funder purchase for one loan in a single transaction. isParametros must be XML whose
    ''' root holds an ATRIBUTO with ID VLR and a Pagos node.
    ''' </summary>
    Public Function procesarCompraFondeador(ByVal xmlTrx As String, ByVal idPrestamo As String, isParametros As String) As Xml.XmlDocument
        Dim oTrx As SqlCommand = Nothing
        Try
            Dim rta As New Xml.XmlDocument
            Dim xmlParametros As New Xml.XmlDocument
            Dim objGsql As New GSQL(gsConexion)
            Dim idTrx As String
            Dim total As Long = 0
            Dim obj As Globales = Globales.GetInstance()

            ' total starts at 0 and is passed to the transaction, loan and accounting calls. Its
            ' value is checked after AplicarContabilidadTotal.
            oTrx = objGsql.crearTransaccion(total, idTrx)

            If oTrx Is Nothing Then
                objGsql.closeConnection()
                Return Nothing
            End If

            'Se prepara informacion para realizar instrucciones de contabilidad
            Dim rtaXML As New Xml.XmlDocument
            Dim xmlPrestamo As New Xml.XmlDocument
            xmlParametros.LoadXml(isParametros)
            Dim oPrestamo As PRSTSM = get_OPrestamoObj(idPrestamo, "")
            ' The loan returns an XML string whose root has a TRX child. That child is used just
            ' below.
            Dim XmlRta As String = oPrestamo.procesarCompraFondeador(gsConexion, xmlTrx, oTrx, total, xmlParametros)

            rtaXML.LoadXml(XmlRta)
            Dim xmltrxC As New XmlDocument
            ' TRX is copied into its own document for AplicarContabilidadTotal and then removed
            ' from the reply. Pagos from the parameters is appended, so the reply passed to
            ' accounting carries the payments but not TRX.
            xmltrxC.LoadXml(rtaXML.DocumentElement.SelectSingleNode("TRX").OuterXml)

            rtaXML.DocumentElement.AppendChild(rtaXML.ImportNode(xmlParametros.DocumentElement.SelectSingleNode("Pagos"), True))
            rtaXML.DocumentElement.RemoveChild(rtaXML.DocumentElement.SelectSingleNode("TRX"))
            ' The amount comes from the VLR attribute converted with CDec, and the reference is
            ' the loan holder's document.
            Dim xRespuesta As XmlDocument = AplicarContabilidadTotal(xmltrxC, "COMPRA FONDEADOR " + idPrestamo, rtaXML, oTrx, total,
                                                                     CDec(xmlParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText),
                                                                     oPrestamo.Descripcion.Trim, 0, String.Empty, String.Empty, "0", oPrestamo.IdPrestamo, oPrestamo.TDoc.Trim + "-" + oPrestamo.NDoc.Trim())
            'XML de respuestas de la contabilidad
            If total <> 0 Then
                ' A non-zero total rolls back. The returned text is CStr(total) followed directly
                ' by idTrx with no separator, so total 7 gives "7" followed by idTrx.
                oTrx.Transaction.Rollback()
                objGsql.closeConnection()
                Return obj.ArmarRtaError("10003", CStr(total) & idTrx)
            End If

            ' Commits and returns code "00000" with "0" followed by idTrx.
            oTrx.Transaction.Commit()
            objGsql.closeConnection()
            Return obj.ArmarRtaError("00000", CStr(total) & idTrx)

        Catch ex As Exception
            ' Any exception, including malformed isParametros or a missing VLR, goes through
            ' deshacerTransaccion. The method then returns a fixed 10003 reply that carries no
            ' exception detail.
            deshacerTransaccion(oTrx)
            Dim rtaerror As New Xml.XmlDocument
            rtaerror.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error Al procesar</DESCRIPCION></RESPUESTA>")

            Return rtaerror
        End Try

    End Function

End Class
