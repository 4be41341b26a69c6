' Runs a loan sale project through the database and returns the reply as XML, and does the same
' for a resale. For a sale, each ACTIVA loan gets its own command and transaction from GSQL. The
' steps are a diary entry, a disbursement while the loan is still CREADO, the per-loan sale and
' its accounting, then a commit and a loan state change. When the project has more than one detail
' row, the per-loan entries hang under one principal diary entry and use state H. Failures roll
' back the current loan and call eliminarVentaProyecto. After the loop, a success moves the
' project through the VENTA workflow and runs the administrative project step; resale does the
' same per loan without a shared transaction and sets fixed project states.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Configuration
Imports PrisaDex
Partial Public Class FRNKatios

    ''' <summary>
    ''' Deletes the project's rows from VENTAXFONDO first, then VENTADETALLE, both filtered by the
    ''' current Idkatios. Both DELETEs run on a fresh connection with no transaction around them, so
    ''' each commits on its own even when called right after a loan's rollback.
    ''' </summary>
    Private Sub eliminarVentaProyecto(ByVal oProyecto As Object)
        Using oConexion As New SqlConnection(gsConexion)
            oConexion.Open()
            ' Table names come only from this fixed array; the key values are passed as
            ' parameters.
            For Each sTabla As String In New String() {"VENTAXFONDO", "VENTADETALLE"}
                Using oCmd As New SqlCommand("DELETE " & sTabla & " WHERE PROYECTO=@PROYECTO AND IDKATIOS=@IDKATIOS", oConexion)
                    oCmd.Parameters.AddWithValue("@PROYECTO", oProyecto)
                    oCmd.Parameters.AddWithValue("@IDKATIOS", Idkatios)
                    oCmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Counts VENTAXFONDO rows for the loan under the current Idkatios whose ESTADO is 'ACTIVO'. It
    ''' opens its own connection, so it runs outside the per-loan transaction held by the caller's
    ''' command. COUNT always yields a number, so zero means no active sale.
    ''' </summary>
    Private Function contarVentasActivas(ByVal oIdPrestamo As Object) As Integer
        Using oConexion As New SqlConnection(gsConexion)
            Using oCmd As New SqlCommand("SELECT COUNT(IDPRESTAMO) FROM VENTAXFONDO WHERE IDPRESTAMO=@IDPRESTAMO AND IDKATIOS=@IDKATIOS AND ESTADO='ACTIVO'", oConexion)
                oCmd.Parameters.AddWithValue("@IDPRESTAMO", oIdPrestamo)
                oCmd.Parameters.AddWithValue("@IDKATIOS", Idkatios)
                oConexion.Open()
                Return CInt(oCmd.ExecuteScalar())
            End Using
        End Using
    End Function

#Region "Ventas"
    ''' <summary>
    ''' Returns Nothing when GSQL gives no command, because Exit Function leaves the implicit result
    ''' unset. Returns XML error 10003 when a loan already has an active sale, a state change fails,
    ''' or the closing stage throws, and 1004 when the project's workflow state is missing.
    ''' Otherwise it returns the last processed loan's reply. When oProceso is given, it supplies
    ''' the acting user and receives progress and the validation file path.
    ''' </summary>
    Public Function procesarVentaV2(ByVal ioProyectoVenta As ProyVentas, sProyectoSerializado As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        Dim iDocRet As New XmlDocument
        Dim sSubEstado, sEstado, sIdTrx, sEstadoP As String
        Dim idTransaccionVenta, codCtivoVenta, Ctivo, sIdTrxpprincipal, sqlquery As String
        Dim Cmd As SqlClient.SqlCommand
        Dim instPRSTMSV2 As PRSTSM
        ' Passed to crearTransaccion and reset to 1 once a command exists, then overwritten by the
        ' disbursement ERROR and LACUM codes and by the accounting ERROR code.
        Dim stepProceso As Integer = 1
        ' Set whenever a failure has deleted the project's sale rows; once True it stays True, so
        ' a later successful loan cannot make the closing stage run.
        Dim bVentaEliminada As Boolean = False
        ' Counts every detail row, active or not, so the progress percentage below uses all rows
        ' as its denominator.
        Dim totalPrestamos As Integer = ioProyectoVenta.Detalle.Count
        Dim nPrestamosvendidos As Integer = 0
        Dim NroprestamosProcesadas As Integer = 0
        Dim iProyectoVentaCompleto As New ProyVentas
        Dim iGSQL As New GSQL(gsConexion)
        Dim iDocFTRxP, iDocParam, iDocTrx As New XmlDocument
        Dim iDocRet2 As XmlDocument
        Dim rnProc As New RNProceso(gsIdLorrinix, TDocUsuarioActual, gsUsuarioActual)
        ' State P with parent "0" is what a project with a single detail row uses.
        sEstado = "P"
        sIdTrxpprincipal = "0"
        ' The row count includes inactive rows, so two rows with one ACTIVA still take this branch
        ' and get a principal entry.
        If ioProyectoVenta.Detalle.Count > 1 Then
            sEstado = "H"
            If oProceso IsNot Nothing Then
                TDocUsuarioActual = oProceso.TDoc
                UsuarioActual = oProceso.NDoc
            End If
            ' The principal entry uses transaction code 0507 and the project's ValorNegociado.
            ' Only the presence of IdDiario is checked, not an ERROR node; Cmd has not been
            ' assigned yet at this point.
            iDocTrx = crearTransaccionDiario("0507", ioProyectoVenta.ValorNegociado, ioProyectoVenta.TDocFondeador & "-" & ioProyectoVenta.NDocFondeador, ioProyectoVenta.Nombre, ioProyectoVenta.idcuentaDestino, "", "", Cmd, "P", "0", "0", "", TDocUsuarioActual, gsUsuarioActual, "", "", "")
            If iDocTrx.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion principal de la venta")
            Else
                sIdTrxpprincipal = iDocTrx.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            End If
        End If
        For Each oPrestamoVenta As ProyVentasDetalle In ioProyectoVenta.Detalle
            ' Incremented for every row, including skipped ones, before the ACTIVA test.
            nPrestamosvendidos = nPrestamosvendidos + 1
            If oPrestamoVenta.Estado IsNot Nothing AndAlso oPrestamoVenta.Estado = "ACTIVA" Then
                ' Each active loan gets a new command from GSQL, and the code below commits or
                ' rolls back its transaction per loan. Loans committed in earlier iterations stay
                ' committed when a later one fails.
                Cmd = iGSQL.crearTransaccion(stepProceso, sqlquery)

                ' Closes the GSQL connection and returns Nothing, leaving loans committed in
                ' earlier iterations as they are.
                If Cmd Is Nothing Then
                    iGSQL.closeConnection()
                    Exit Function
                Else
                    stepProceso = 1
                End If

                ' Reloads the project detail for this loan, and three lines down the loop variable
                ' is replaced by its first row. Later steps, such as VNegociadoV, therefore read
                ' the reloaded values rather than the caller's object.
                iProyectoVentaCompleto = get_ProYVentasC(ioProyectoVenta.Proyecto, 1, oPrestamoVenta.IdPrestamo)
                iDocRet = New XmlDocument
                instPRSTMSV2 = get_OPrestamoObj(oPrestamoVenta.IdPrestamo, "")
                oPrestamoVenta = iProyectoVentaCompleto.Detalle(0)
                ' tasaFija is the string opposite of AplicaAjuste: a project that applies
                ' adjustment gets "False".
                If ioProyectoVenta.AplicaAjuste Then
                    oPrestamoVenta.tasaFija = "False"
                Else
                    oPrestamoVenta.tasaFija = "True"
                End If

                ' The product must carry a TrxsPPal entry with TRX='VENTA' and a non-blank IDTRX.
                ' Exceptions thrown inside the loop reach the caller without the sale rows being
                ' deleted; those thrown below first roll back this loan's transaction.
                Try
                iDocFTRxP = empresa_DProductosxFondo(instPRSTMSV2.Producto)
                Dim nodeIdTransaccion As XmlNode
                nodeIdTransaccion = iDocFTRxP.SelectSingleNode("/RESPUESTA/row")
                ' A missing row or TrxsPPal node raises NullReferenceException here, which the
                ' Catch below turns into a rollback and rethrow.
                iDocParam.LoadXml(nodeIdTransaccion.SelectSingleNode("//TrxsPPal").InnerXml)
                If iDocParam.SelectSingleNode("//TRX[@TRX='VENTA']") Is Nothing Then
                    Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                ElseIf iDocParam.SelectSingleNode("//TRX[@TRX='VENTA' and @IDTRX]") Is Nothing Then
                    Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                Else
                    ' IDTRX is trimmed, so an attribute holding only spaces is rejected by the
                    ' empty check.
                    sIdTrx = iDocParam.SelectSingleNode("//TRX[@TRX='VENTA']").Attributes.GetNamedItem("IDTRX").Value.Trim()

                    If sIdTrx.Trim().Equals(String.Empty) Then
                        Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                    End If

                End If
                ' The loan's diary entry uses the configured IDTRX, the reloaded VNegociadoV and
                ' the borrower as "TDoc-NDoc". It runs on Cmd with sEstado, and the principal id
                ' as parent.
                iDocTrx = crearTransaccionDiario(sIdTrx, oPrestamoVenta.VNegociadoV, instPRSTMSV2.TDoc.Trim & "-" & instPRSTMSV2.NDoc.Trim, "VENTA CREDITO " & instPRSTMSV2.Descripcion, instPRSTMSV2.IdPrestamo, "", ioProyectoVenta.FCompra, Cmd, sEstado, sIdTrxpprincipal, "0", "", "", "", "", "", "")


                ' A reply without an ERROR node throws NullReferenceException here and is handled
                ' the same as an explicit error.
                If iDocTrx.SelectSingleNode("//ERROR").InnerText <> "0" Then
                    Throw New Exception("Error creando transaccion en el diario")
                Else
                    If iDocTrx.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    ElseIf iDocTrx.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    ElseIf iDocTrx.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion")
                    Else
                        ' idTransaccionVenta becomes the parent id for the disbursement, the
                        ' per-loan sale and its accounting.
                        idTransaccionVenta = iDocTrx.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                        codCtivoVenta = iDocTrx.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                        Ctivo = iDocTrx.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
                    End If
                End If
                Catch
                    deshacerTransaccion(Cmd)
                    Throw
                End Try


                ' Loans still in CREADO are disbursed before being sold. FRNCmd is pointed at this
                ' loan's command first, and the disbursement is posted with state H under
                ' idTransaccionVenta.
                If instPRSTMSV2.IdEstado.ToUpper.Trim = "CREADO" Then
                    iDocRet2 = New XmlDocument()
                    FRNCmd = Cmd

                    iDocRet2 = prestamos_Desembolso(TDocUsuarioActual, gsUsuarioActual, URLBase, instPRSTMSV2.IdPrestamo, instPRSTMSV2.CapitalInicial, Date.Now, "Desembolso" & instPRSTMSV2.Descripcion, "", "H", idTransaccionVenta, "", False, Date.MinValue, "")
                    ' A nonzero ERROR or LACUM code, or a reply without TRANSACCION, rolls back
                    ' this loan, deletes the project's sale rows and skips to the next loan.
                    ' Continue For also skips the progress update. Later loans still run, but
                    ' bVentaEliminada keeps the closing stage from running.
                    If Not iDocRet2.SelectSingleNode("//ERROR") Is Nothing Then
                        stepProceso = CInt(iDocRet2.SelectSingleNode("//ERROR").InnerText)
                        If stepProceso <> 0 Then
                            bVentaEliminada = True
                            If Not Cmd.Transaction Is Nothing Then
                                Cmd.Transaction.Rollback()
                            End If
                            If Cmd.Connection.State = ConnectionState.Open Then
                                Cmd.Connection.Close()
                            End If

                            eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
                            ' Example: a disbursement ERROR of 7 leaves
                            ' <ERROR>10004</ERROR><DESCRIPCION>7</DESCRIPCION> in iDocRet.
                            iDocRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & stepProceso & "</DESCRIPCION></RESPUESTA>")
                            Continue For
                        End If
                    End If

                    If Not iDocRet2.SelectSingleNode("//LACUM") Is Nothing Then
                        stepProceso = CInt(iDocRet2.SelectSingleNode("//LACUM").InnerText)
                        If stepProceso <> 0 Then
                            bVentaEliminada = True
                            If Not Cmd.Transaction Is Nothing Then
                                Cmd.Transaction.Rollback()
                            End If
                            If Cmd.Connection.State = ConnectionState.Open Then
                                Cmd.Connection.Close()
                            End If

                            eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
                            iDocRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & stepProceso & "</DESCRIPCION></RESPUESTA>")
                            Continue For
                        End If
                    End If

                    Try
                        ' Without TRANSACCION, SelectSingleNode returns Nothing and .Attributes
                        ' throws, which the Catch treats as a failed disbursement with code 1.
                        ' With TRANSACCION but no IdDiario, IdSeguimiento is left unchanged.
                        If Not iDocRet2.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario") Is Nothing Then
                            ioProyectoVenta.IdSeguimiento = iDocRet2.DocumentElement.SelectSingleNode("TRANSACCION").Attributes.GetNamedItem("IdDiario").Value
                        End If
                    Catch ex As Exception
                        stepProceso = 1
                        bVentaEliminada = True
                        If Not Cmd.Transaction Is Nothing Then
                            Cmd.Transaction.Rollback()
                        End If
                        If Cmd.Connection.State = ConnectionState.Open Then
                            Cmd.Connection.Close()
                        End If

                        eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
                        iDocRet.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & stepProceso & "</DESCRIPCION></RESPUESTA>")
                        Continue For
                    End Try

                End If

                Dim iDocRet2A As New XmlDocument

                ' Any active sale aborts the whole project: this loan's diary entry and
                ' disbursement are rolled back, the sale rows are deleted and 10003 is returned at
                ' once. Earlier loans stay committed.
                Dim NroVentasActivos As String = CStr(contarVentasActivas(instPRSTMSV2.IdPrestamo))
                If CDbl(NroVentasActivos) > 0 Then

                    If Not Cmd.Transaction Is Nothing Then
                        Cmd.Transaction.Rollback()
                    End If
                    If Cmd.Connection.State = ConnectionState.Open Then
                        Cmd.Connection.Close()
                    End If
                    Dim nodeError As New XmlDocument
                    nodeError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR, LA VENTA CONTIENE CREDITOS CON VENTAS ACTIVAS</DESCRIPCION></RESPUESTA>")

                    eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)

                    Return nodeError

                End If
                ' iDocRet2A starts empty and is passed to procesarVentaPRSTMSV2 and then to
                ' calcularContabilidad. The sale call also gets the same Cmd, diary id, state and
                ' principal id.
                iDocRet = instPRSTMSV2.procesarVentaPRSTMSV2(oPrestamoVenta, ioProyectoVenta, gsConexion, gsUsuarioActual, IPOrigen, Cmd, idTransaccionVenta, iDocRet2A, sEstado, sIdTrxpprincipal)
                Dim iDocRetCv, iDocRetcontables, iDocRetT As New XmlDocument
                If Not iDocRet.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then
                    If CDbl(iDocRet.SelectSingleNode("/RESPUESTA/ERROR").InnerText) = 0 Then

                        ' Accounting is posted with code 6002 under idTransaccionVenta converted
                        ' to Double.
                        iDocRetcontables = instPRSTMSV2.calcularContabilidad(ioProyectoVenta.FCompra, instPRSTMSV2.TDoc.Trim & "-" & instPRSTMSV2.NDoc.Trim, "Proceso de  Venta No." & ioProyectoVenta.Ctivo, iDocRet2A, oPrestamoVenta.VNegociadoV, instPRSTMSV2.IdPrestamo, "", "6002", Nothing, gsConexion, CDbl(idTransaccionVenta))

                        ' CDec before CInt accepts decimal text. CInt then rounds, so "0.4"
                        ' becomes 0 and counts as success.
                        stepProceso = CInt(CDec(iDocRetcontables.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                        Dim nErrorVenta As Integer = 0
                        ' nErrorVenta is always 0 here, so only stepProceso decides.
                        If nErrorVenta = 0 AndAlso stepProceso = 0 Then

                            If Not iDocRetcontables.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario") Is Nothing Then
                                ' The accounting IdDiario goes to updateVentaxFondoIdDiario on
                                ' Cmd, before the commit below.
                                updateVentaxFondoIdDiario(instPRSTMSV2.IdPrestamo, iDocRetcontables.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").InnerText, Cmd, gsConexion, ioProyectoVenta.Proyecto)
                            End If

                            updEstadoTRX(Cmd, Idkatios, instPRSTMSV2.IdPrestamo, stepProceso, sqlquery)

                            If Cmd.Transaction IsNot Nothing Then
                                ' The commit happens before the loan's state change, so a failed
                                ' cambiarEstado cannot undo this loan's sale; it only deletes the
                                ' project's sale rows.
                                Cmd.Transaction.Commit()
                            End If

                            If Cmd.Connection.State = ConnectionState.Open Then
                                Cmd.Connection.Close()
                            End If


                            ' Aquí se cambia de estado al prestamo

                            Dim idocRetorno2 As New XmlDocument

                            ' sEstadoP and sSubEstado are declared outside the loop. When an
                            ' attribute is missing, the value from the previous loan (Nothing for
                            ' the first) is passed on.
                            idocRetorno2 = get_TprocesosxPrestamo(instPRSTMSV2.IdPrestamo, "")

                            If idocRetorno2.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") IsNot Nothing Then
                                sEstadoP = idocRetorno2.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                            End If
                            If idocRetorno2.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") IsNot Nothing Then
                                sSubEstado = idocRetorno2.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                            End If

                            Dim estadoRes As String = "ACTIVO"
                            Dim accionRes As String = "Venta"
                            Dim msgX As String = ""
                            Dim retornoEstado As Integer = 0

                            Dim idDiarioModificar As String

                            ' The state change references the DIARIO IdDiario from the per-loan
                            ' sale reply; a reply without DIARIO throws here, outside any handler
                            ' in the loop.
                            idDiarioModificar = iDocRet.SelectSingleNode("RESPUESTA/DIARIO").Attributes("IdDiario").InnerText

                            Dim idPrestamoEstado As String = instPRSTMSV2.IdPrestamo

                            ' Moves the loan in the TRAMITE process with action Venta toward
                            ' ACTIVO, starting from the state just read.
                            retornoEstado = rnProc.cambiarEstado(gsIdLorrinix, "TRAMITE", idPrestamoEstado, estadoRes, accionRes, sEstadoP, sSubEstado, msgX, TDocUsuarioActual, gsUsuarioActual, idDiarioModificar, False, False, False, "", "", Nothing, "")

                            If retornoEstado <> 0 Then
                                Dim iErrorRetornar As New XmlDocument
                                iErrorRetornar.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")

                                eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
                                Return iErrorRetornar
                            End If

                            ' Marks success for this loan; the closing check only sees the value
                            ' left by the last ACTIVA loan.
                            stepProceso = 0

                        Else
                            ' On an accounting failure the loan is rolled back, but the sale rows
                            ' are not deleted and bVentaEliminada is unchanged. A nonzero
                            ' stepProceso still blocks the closing stage if this was the last
                            ' active loan. The 10004 document is built in iDocRetcontables and not
                            ' returned.
                            If Not Cmd.Transaction Is Nothing Then
                                Cmd.Transaction.Rollback()
                            End If

                            If Cmd.Connection.State = ConnectionState.Open Then
                                Cmd.Connection.Close()
                            End If

                            iDocRetcontables.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & stepProceso & "</DESCRIPCION></RESPUESTA>")
                        End If
                    Else
                        ' The per-loan sale returned a nonzero ERROR. DESCRIPCION carries
                        ' stepProceso, which is 1 unless a CREADO disbursement set it to 0.
                        If Not Cmd.Transaction Is Nothing Then
                            Cmd.Transaction.Rollback()
                        End If
                        If Cmd.Connection.State = ConnectionState.Open Then
                            Cmd.Connection.Close()
                        End If

                        iDocRetcontables.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & stepProceso & "</DESCRIPCION></RESPUESTA>")
                        eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
                        bVentaEliminada = True
                    End If
                Else
                    ' A sale reply with no /RESPUESTA/ERROR node is handled like a sale error.
                    If Not Cmd.Transaction Is Nothing Then
                        Cmd.Transaction.Rollback()
                    End If

                    If Cmd.Connection.State = ConnectionState.Open Then
                        Cmd.Connection.Close()
                    End If

                    iDocRetcontables.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & stepProceso & "</DESCRIPCION></RESPUESTA>")
                    eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
                    bVentaEliminada = True
                End If

                If oProceso IsNot Nothing Then
                    ' Example: with 3 rows, after the first, 1/3*100 = 33.33 rounds to 33; after
                    ' the second, 66.67 rounds to 67. A skipped row reports nothing but is counted
                    ' by the next processed loan.
                    NroprestamosProcesadas = CInt((nPrestamosvendidos / totalPrestamos) * 100)
                    oProceso.Avance = NroprestamosProcesadas
                    updateProceso(oProceso)
                End If

            End If

        Next

        ' stepProceso only reflects the last active loan processed; bVentaEliminada records
        ' whether an earlier failure removed the project's sale rows.
        Try
            ' If no row was ACTIVA, stepProceso is still 1 and the error branch runs.
            If stepProceso = 0 AndAlso Not bVentaEliminada Then
                Dim iDocRetorno3 As New XmlDocument

                ' The project's own process state is read with the "Venta" filter. SubEstado is
                ' required; Estado is optional.
                iDocRetorno3 = get_TprocesosxPrestamo(ioProyectoVenta.Proyecto, "Venta")

                If iDocRetorno3.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") IsNot Nothing Then
                    ioProyectoVenta.EstadoA = iDocRetorno3.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                Else
                    iDocRet.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado de la venta</DESCRIPCION></RESPUESTA>")
                    Return iDocRet
                End If

                If iDocRetorno3.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") IsNot Nothing Then
                    ioProyectoVenta.EstadoPA = iDocRetorno3.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                End If

                Dim iDocRetornar1 As New XmlDocument

                iDocRetornar1 = empresa_ProcesosV2("VENTA")

                ' Looks up the VENTA workflow for a transition from the current SubEstado with
                ' action PRVT; its SubEstadoDes and EstDestino become the project's Estado and
                ' EstadoP. A miss returns 1004 without deleting sale rows.
                If iDocRetornar1.InnerXml <> "" AndAlso iDocRetornar1.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & ioProyectoVenta.EstadoA & "']/DESTINO[@Accion='PRVT']") IsNot Nothing Then
                    ioProyectoVenta.Estado = iDocRetornar1.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & ioProyectoVenta.EstadoA & "']/DESTINO[@Accion='PRVT']").Attributes.GetNamedItem("SubEstadoDes").Value
                    ioProyectoVenta.EstadoP = iDocRetornar1.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & ioProyectoVenta.EstadoA & "']/DESTINO[@Accion='PRVT']").Attributes.GetNamedItem("EstDestino").Value
                Else
                    iDocRet.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado de la venta</DESCRIPCION></RESPUESTA>")
                    Return iDocRet

                End If

                Dim iDocRet3x As New XmlDocument

                Dim iDocParmCanastas As New XmlDocument

                iDocParmCanastas.LoadXml("<CATEGORIAS/>")

                ' Runs the administrative project step with an empty CATEGORIAS list and the
                ' updated ioProyectoVenta; its reply is not checked.
                iDocRet3x = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", iDocParmCanastas, 0, "6901", gsIdLorrinix, "AEPV", 0, "0504", ioProyectoVenta.Proyecto, ioProyectoVenta, "VENTA", "", "", "", "")

                Dim iDocRetornar2 As New XmlDocument

                ' Only a tracked process produces the validation file. The file path is Directorio
                ' plus ".csv". The last loan's reply is returned with or without oProceso.
                If Not oProceso Is Nothing Then
                    ' A missing pathBase setting throws on ToString and lands in the Catch below,
                    ' which deletes the sale rows and returns 10003.
                    Dim pathBase As String = ConfigurationManager.AppSettings("pathBase").ToString
                    iDocRetornar2.LoadXml("<DATOS><PROYECTO>" & ioProyectoVenta.Proyecto & "</PROYECTO><TIPO1>2</TIPO1></DATOS>")

                    Dim Directorio As String = pathBase & "/Docs/PlantillaDC/" & "MigracionVenta_" & Format(Now, "yyyyMMddHHmmsss")

                    ' The stored procedure receives the project number and TIPO1=2 as XML input,
                    ' plus the file name without extension.
                    ejecutarStoredGen("SP_GETVALIDACIONPROYECTO", iDocRetornar2, Directorio, oProceso, 0)
                    oProceso.Archivo = Directorio & ".csv"
                    updateProceso(oProceso)

                End If
                Return iDocRet

            Else
                Dim iDocRetornar As New XmlDocument
                iDocRetornar.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
                Return iDocRetornar
            End If
        Catch ex As Exception
            Dim iDocRetornar As New XmlDocument
            iDocRetornar.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            eliminarVentaProyecto(iProyectoVentaCompleto.Proyecto)
            Return iDocRetornar
        End Try

    End Function


    ''' <summary>
    ''' Applies procesarReVentaPRSTMS to every detail row, with no Estado filter and no shared
    ''' transaction. A failed loan is skipped, and the first failed state change returns 10003 at
    ''' once. stepProceso is reset for each row, so only the last row decides the project update.
    ''' The last row's reply is returned, or an empty XmlDocument when Detalle is empty.
    ''' </summary>
    Function procesarReVenta(ByVal ioProyectoVenta As ProyVentas, ByVal sProyectoSerializado As String) As XmlDocument

        Dim sEstadoAnt As String
        Dim stepProceso As Integer = 1
        Dim iDocret As New XmlDocument
        For Each oPrestamoVenta As ProyVentasDetalle In ioProyectoVenta.Detalle
            stepProceso = 1
            iDocret = New XmlDocument

            Dim instPRSTMSV2 As PRSTSM
            instPRSTMSV2 = get_OPrestamoObj(oPrestamoVenta.IdPrestamo, "")

            iDocret = instPRSTMSV2.procesarReVentaPRSTMS(oPrestamoVenta, ioProyectoVenta, gsConexion, gsUsuarioActual, IPOrigen)
            If Not iDocret.SelectSingleNode("RESPUESTA/ERROR") Is Nothing AndAlso CDbl(iDocret.SelectSingleNode("RESPUESTA/ERROR").InnerText) = 0 Then
                Dim iDocRetorno2 As New XmlDocument

                iDocRetorno2 = get_TprocesosxPrestamo(instPRSTMSV2.IdPrestamo, "")
                Dim rnProc As New RNProceso(gsIdLorrinix, TDocUsuarioActual, gsUsuarioActual)
                ' Both attributes are required; a reply without them throws and the exception
                ' reaches the caller.
                Dim sEstadoNuevo As String = iDocRetorno2.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                Dim sSubEstadoNuevo As String = iDocRetorno2.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText

                Dim estadoRes As String = "ACTIVO"
                Dim accionRes As String = "ReVenta"
                Dim msgX As String = ""
                Dim retornoEstado As Integer = 0

                Dim idPrestamoEstado As String = instPRSTMSV2.IdPrestamo
                ' sEstadoAnt is never assigned, so this argument is Nothing.
                retornoEstado = rnProc.cambiarEstado(gsIdLorrinix, "TRAMITE", idPrestamoEstado, estadoRes, accionRes, sEstadoNuevo, sSubEstadoNuevo, msgX, TDocUsuarioActual, gsUsuarioActual, sEstadoAnt, False, False, False, "", "", Nothing, "")

                If retornoEstado <> 0 Then
                    Dim iDocr As New XmlDocument

                    iDocr.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                    Return iDocr
                End If

                stepProceso = 0
            End If

        Next

        If stepProceso = 0 Then

            Dim iDocena As New XmlDocument
            ' The project state is looked up by Ctivo, and the new states are fixed strings rather
            ' than a workflow lookup.
            iDocena = get_TprocesosxPrestamo(ioProyectoVenta.Ctivo, "")
            ioProyectoVenta.EstadoA = iDocena.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
            ioProyectoVenta.EstadoPA = iDocena.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText

            ioProyectoVenta.Estado = "Procesar"
            ioProyectoVenta.EstadoP = "Activo"

            Dim iDocRetornx As New XmlDocument
            Dim iDocParmCanastas As New XmlDocument

            iDocParmCanastas.LoadXml("<CATEGORIAS/>")

            ' Ctivo fills the argument where the sale passes Proyecto.
            iDocRetornx = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", iDocParmCanastas, 0, "6901", gsIdLorrinix, "AEPV", 0, "0504", ioProyectoVenta.Ctivo, ioProyectoVenta, "VENTA", "", "", "", "")

        End If
        Return iDocret

    End Function


#End Region
End Class
