#Region "Imports"

Imports System.Xml
Imports System.Data.SqlClient
Imports System.Configuration
Imports PrisaDex

#End Region

Partial Public Class FRNKatios

    Public Function procesarVenta(ByVal ioProyectoVenta As ProyVentas, ByVal sProyectoSerializado As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        Dim docAcdState As New XmlDocument()
        Dim i As Integer = 1
        Dim errorVenta As Integer = 0
        Dim EstadoP As String
        Dim EstadoPA As String
        Dim cmd As SqlCommand
        Dim error_t As String
        Dim contador As Integer = 0
        Dim total As Integer = ioProyectoVenta.Detalle.Count
        Dim avance As Integer = 0
        Dim oProyectoVentas As New ProyVentas
        Dim gsql As New GSQL(gsConexion)
        Dim docCtivos As New XmlDocument
        Dim docTRXPPAL As New XmlDocument
        Dim docTrx As New XmlDocument()
        Dim oRNProceso As RNProceso
        oRNProceso = New RNProceso(gsIdKatios, TDocUsuarioActual, gsUsuarioActual)
        Dim tipoDoc As String = "P"
        Dim idDiario As String = "0"

        If ioProyectoVenta.Detalle.Count > 1 Then
            tipoDoc = "H"
            If Not oProceso Is Nothing Then
                TDocUsuarioActual = oProceso.TDoc
                UsuarioActual = oProceso.NDoc
            End If
            docTrx = crearTransaccionDiario("0507", ioProyectoVenta.ValorNegociado,
                                        ioProyectoVenta.TDocFondeador & "-" & ioProyectoVenta.NDocFondeador,
                                        CType(ioProyectoVenta, Proyecto).Nombre,
                                        ioProyectoVenta.idcuentaDestino, "", "", cmd, "P", "0", "0",
                                            "", TDocUsuarioActual, gsUsuarioActual)
            If docTrx.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion principal de la venta")
            End If

            idDiario = docTrx.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText

        End If

        For Each oProyectoVentaDetalle As ProyVentasDetalle In ioProyectoVenta.Detalle
            '‘‘‘‘‘‘‘‘                            VER SI LA VENTA DEBE SER PARCIAL O TOTAL

            contador = contador + 1

            If Not oProyectoVentaDetalle.Estado Is Nothing AndAlso (oProyectoVentaDetalle.Estado = "ACTIVA") Then

                'crear una transaccion
                cmd = gsql.crearTransaccion(i, error_t)
                If cmd Is Nothing Then
                    gsql.closeConnection()
                    Return Nothing
                Else
                    i = 1
                End If

                oProyectoVentas = get_ProYVentasC(ioProyectoVenta.Proyecto, 1, oProyectoVentaDetalle.IdPrestamo)

                docAcdState = New XmlDocument

                Dim oPrestamo As PRSTSM

                'obtener los vectores del credito
                oPrestamo = get_OPrestamoObj(oProyectoVentaDetalle.IdPrestamo, "")

                oProyectoVentaDetalle = oProyectoVentas.Detalle(0)

                'aplicar la tasa fija
                If ioProyectoVenta.AplicaAjuste = True Then
                    oProyectoVentaDetalle.tasaFija = False
                Else
                    oProyectoVentaDetalle.tasaFija = True
                End If

                'consultar la ctivo
                Dim codTrx As String
                docCtivos = empresa_DProductosxFondo(oPrestamo.Producto)

                Dim nodoFiltrado As XmlNode
                nodoFiltrado = docCtivos.SelectSingleNode("/RESPUESTA/row")

                docTRXPPAL.LoadXml(nodoFiltrado.SelectSingleNode("//TrxsPPal").InnerXml)

                Try
                If docTRXPPAL.SelectSingleNode("//TRX[@TRX='VENTA']") Is Nothing Then
                    Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                End If

                If docTRXPPAL.SelectSingleNode("//TRX[@TRX='VENTA' and @IDTRX]") Is Nothing Then
                    Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                End If

                codTrx = docTRXPPAL.SelectSingleNode("//TRX[@TRX='VENTA']").Attributes.GetNamedItem("IDTRX").Value.Trim

                If codTrx.Trim.Equals(String.Empty) Then
                    Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                End If

                docTrx = crearTransaccionDiario(codTrx, oProyectoVentaDetalle.VNegociadoV,
                                            oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim,
                                             "VENTA CREDITO " & oPrestamo.Descripcion,
                                            oPrestamo.IdPrestamo, "", ioProyectoVenta.FCompra, cmd, tipoDoc, idDiario)

                If docTrx.SelectSingleNode("//ERROR").InnerText <> "0" Then
                    Throw New Exception("Error creando transaccion en el diario")
                End If

                If docTrx.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion")
                End If

                If docTrx.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion")
                End If

                If docTrx.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion")
                End If
                Catch
                    deshacerTransaccion(cmd)
                    Throw
                End Try


                Dim keyTrx As String = docTrx.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                Dim Actividad As String = docTrx.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                Dim DActividad As String = docTrx.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

                'Ejecutar desembolso sólo si existe dispersión 
                If oPrestamo.IdEstado.ToUpper.Trim = "CREADO" Then
                    Dim oDspS As New XmlDocument()
                    FRNCmd = cmd
                    oDspS = prestamos_Desembolso(TDocUsuarioActual, gsUsuarioActual, URLBase,
                                                 oPrestamo.IdPrestamo, oPrestamo.CapitalInicial, Now, "Desembolso" & oPrestamo.Descripcion,
                                                 "", "H", keyTrx, "", False, Nothing, "")
                    If Not oDspS.SelectSingleNode("//ERROR") Is Nothing Then
                        i = oDspS.SelectSingleNode("//ERROR").InnerText
                        If i <> 0 Then
                            '--si existio un error se deshace la transaccion
                            If Not cmd.Transaction Is Nothing Then
                                cmd.Transaction.Rollback()
                            End If
                            If cmd.Connection.State = ConnectionState.Open Then
                                cmd.Connection.Close()
                            End If

                            ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                            ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")

                            docAcdState.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & i & "</DESCRIPCION></RESPUESTA>")
                            GoTo siguienteTrx
                        End If
                    End If

                    '--laVcum
                    If Not oDspS.SelectSingleNode("//LACUM") Is Nothing Then
                        i = oDspS.SelectSingleNode("//LACUM").InnerText
                        If i <> 0 Then
                            '--si existio un error se deshace la transaccion
                            If Not cmd.Transaction Is Nothing Then
                                cmd.Transaction.Rollback()
                            End If
                            If cmd.Connection.State = ConnectionState.Open Then
                                cmd.Connection.Close()
                            End If

                            ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                            ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")

                            docAcdState.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & i & "</DESCRIPCION></RESPUESTA>")
                            GoTo siguienteTrx
                        End If

                    End If

                    Try
                        If Not oDspS.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario") Is Nothing Then
                            ioProyectoVenta.IdSeguimiento = oDspS.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                        End If
                    Catch ex As Exception
                        i = 1
                        If Not cmd.Transaction Is Nothing Then
                            cmd.Transaction.Rollback()
                        End If
                        If cmd.Connection.State = ConnectionState.Open Then
                            cmd.Connection.Close()
                        End If

                        ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                        ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")

                        docAcdState.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & i & "</DESCRIPCION></RESPUESTA>")
                        GoTo siguienteTrx
                    End Try


                End If

                'validar que no existan creditos en venta activa en otras ventas
                Dim docRprductos As New XmlDocument
                Dim cantAct As String = ejecutarQueryGenerico("SELECT COUNT(IDPRESTAMO) FROM VENTAXFONDO WHERE IDPRESTAMO='" & oPrestamo.IdPrestamo & "' AND IDKATIOS='" & Idkatios & "' AND ESTADO='ACTIVO'", "2")
                If cantAct > 0 Then
                    If Not cmd.Transaction Is Nothing Then
                        cmd.Transaction.Rollback()
                    End If
                    If cmd.Connection.State = ConnectionState.Open Then
                        cmd.Connection.Close()
                    End If

                    Dim docError As New XmlDocument
                    docError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR, LA VENTA CONTIENE CREDITOS CON VENTAS ACTIVAS</DESCRIPCION></RESPUESTA>")
                    ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                    ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                    Return docError
                End If

                docAcdState = oPrestamo.procesarVentaPRSTMSV2(oProyectoVentaDetalle, ioProyectoVenta, gsConexion, gsUsuarioActual, IPOrigen, cmd, keyTrx, docRprductos, tipoDoc, idDiario)

                Dim docDiario As New XmlDocument
                Dim docMVNC As New XmlDocument
                Dim docAcdStateV As New XmlDocument

                If Not docAcdState.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                    If docAcdState.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then
                        docMVNC = oPrestamo.calcularContabilidad(ioProyectoVenta.FCompra,
                                                                oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim,
                                                            "Proceso de  Venta No." & CType(ioProyectoVenta, Proyecto).Ctivo,
                                                            docRprductos, oProyectoVentaDetalle.VNegociadoV,
                                                           oPrestamo.IdPrestamo, "", "6002", Nothing, gsConexion, keyTrx)
                        i = Convert.ToInt32(CDec(docMVNC.SelectSingleNode("RESPUESTA/ERROR").InnerText))

                        'aplica directo a la tabla detale de la venta
                        Dim dvalor As Integer = 0
                        If dvalor = 0 AndAlso i = 0 Then
                            If Not docMVNC.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario") Is Nothing Then
                                updateVentaxFondoIdDiario(oPrestamo.IdPrestamo, docMVNC.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText, cmd, gsConexion, ioProyectoVenta.Proyecto)
                            End If

                            updEstadoTRX(cmd, Idkatios, oPrestamo.IdPrestamo, i, error_t)
                            If Not cmd.Transaction Is Nothing Then
                                cmd.Transaction.Commit()
                            End If
                            If cmd.Connection.State = ConnectionState.Open Then
                                cmd.Connection.Close()
                            End If
                            Dim docTprocesos As New XmlDocument
                            docTprocesos = get_TprocesosxPrestamo(oPrestamo.IdPrestamo)

                            If Not docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") Is Nothing Then
                                EstadoP = docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                            End If

                            If Not docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") Is Nothing Then
                                EstadoPA = docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                            End If
                            Dim EstadoS, SubEstadoS, razon As String
                            Dim retorno As Integer = 0
                            EstadoS = "ACTIVO"
                            SubEstadoS = "Venta"
                            razon = ""
                            Dim idDiarioVenta As String = docAcdState.SelectSingleNode("RESPUESTA/DIARIO").Attributes("IdDiario").InnerText
                            Dim idPrestamo As String = oPrestamo.IdPrestamo
                            retorno = oRNProceso.cambiarEstado(gsIdKatios, "TRAMITE", idPrestamo, EstadoS, SubEstadoS, EstadoP, EstadoPA, razon, TDocUsuarioActual, gsUsuarioActual, idDiarioVenta)

                            If retorno <> 0 Then
                                Dim docError As New XmlDocument
                                docError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                                ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                                ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                                Return docError
                            Else
                                i = 0

                            End If

                        Else

                            If Not cmd.Transaction Is Nothing Then
                                cmd.Transaction.Rollback()
                            End If
                            If cmd.Connection.State = ConnectionState.Open Then
                                cmd.Connection.Close()
                            End If
                            docMVNC.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & i & "</DESCRIPCION></RESPUESTA>")
                        End If
                    Else
                        i = 1
                        If Not cmd.Transaction Is Nothing Then
                            cmd.Transaction.Rollback()
                        End If
                        If cmd.Connection.State = ConnectionState.Open Then
                            cmd.Connection.Close()
                        End If
                        docMVNC.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & i & "</DESCRIPCION></RESPUESTA>")
                        ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                        ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                    End If
                Else
                    If Not cmd.Transaction Is Nothing Then
                        cmd.Transaction.Rollback()
                    End If
                    If cmd.Connection.State = ConnectionState.Open Then
                        cmd.Connection.Close()
                    End If
                    docMVNC.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & i & "</DESCRIPCION></RESPUESTA>")
                    ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                    ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                End If

                If Not oProceso Is Nothing Then
                    avance = (contador / total) * 100
                    oProceso.Avance = avance
                    updateProceso(oProceso)
                End If

            End If

siguienteTrx:
            If i <> 0 AndAlso Not cmd Is Nothing Then errorVenta = i
        Next

        Try
            If i = 0 AndAlso errorVenta = 0 Then

                Dim docTprocesos As New XmlDocument

                docTprocesos = get_TprocesosxPrestamo(ioProyectoVenta.Proyecto, "Venta")

                If Not docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") Is Nothing Then
                    CType(ioProyectoVenta, Proyecto).EstadoA = docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                Else
                    docAcdState.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado de la venta</DESCRIPCION></RESPUESTA>")
                    Return docAcdState
                End If

                If Not docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") Is Nothing Then
                    CType(ioProyectoVenta, Proyecto).EstadoPA = docTprocesos.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                End If
                Dim docDestino As New XmlDocument
                docDestino = empresa_ProcesosV2("VENTA")
                'revisar los procesos activos
                If docDestino.InnerXml = "" OrElse docDestino.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & CType(ioProyectoVenta, Proyecto).EstadoA & "']/DESTINO[@Accion='PRVT']") Is Nothing Then
                    docAcdState.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado de la venta</DESCRIPCION></RESPUESTA>")
                    Return docAcdState
                Else
                    CType(ioProyectoVenta, Proyecto).Estado = docDestino.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & CType(ioProyectoVenta, Proyecto).EstadoA & "']/DESTINO[@Accion='PRVT']").Attributes.GetNamedItem("SubEstadoDes").Value
                    CType(ioProyectoVenta, Proyecto).EstadoP = docDestino.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & CType(ioProyectoVenta, Proyecto).EstadoA & "']/DESTINO[@Accion='PRVT']").Attributes.GetNamedItem("EstDestino").Value
                End If

                Dim docRsp As New XmlDocument
                Dim categorias As XmlDocument = New XmlDocument()
                categorias.LoadXml("<CATEGORIAS/>")
                docRsp = Me.caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", categorias, 0, "6901", gsIdKatios, "AEPV", 0, "0504", ioProyectoVenta.Proyecto, ioProyectoVenta, "VENTA")


                Dim docXml = New XmlDocument
                'exportar el documento

                If Not oProceso Is Nothing Then
                    Dim pathBase = System.Configuration.ConfigurationManager.AppSettings("pathBase").ToString()
                    docXml.LoadXml("<DATOS><PROYECTO>" & ioProyectoVenta.Proyecto & "</PROYECTO><TIPO1>2</TIPO1></DATOS>")
                    Dim Archivo = pathBase & "/Docs/PlantillaDC/MigracionVenta_" & Format(Now, "yyyyMMddHHmmsss")
                    'crear archivo
                    ejecutarStoredGen("SP_GETVALIDACIONPROYECTO", docXml, Archivo, oProceso)
                    oProceso.Archivo = Archivo & ".csv"
                    updateProceso(oProceso)
                    Return docAcdState
                End If
                Return docAcdState

            Else

                Dim docError As New XmlDocument
                docError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                'borrar valores del detalle de la venta
                ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
                Return docError

            End If


        Catch ex As Exception
            Dim docError As New XmlDocument
            docError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            'borrar valores del detalle de la venta
            ejecutarQueryGenerico("DELETE VENTAXFONDO WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
            ejecutarQueryGenerico("DELETE VENTADETALLE WHERE PROYECTO=" & oProyectoVentas.Proyecto & " AND IDKATIOS='" & Idkatios & "'", "1", "0")
            Return docError
        End Try


    End Function


End Class
