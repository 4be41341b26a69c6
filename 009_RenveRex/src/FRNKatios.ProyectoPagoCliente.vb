' Runs a client payment project from its current state through processing to a final success or
' error state. It first reads the project's state from the process table and takes the payment
' transaction id from the associated entity's XML. When the project has details and no journal
' yet, it creates a parent journal entry and its accounting. It then moves the project to the PROC
' state and processes each eligible detail in its own SQL transaction, recording a status per
' detail and reporting progress. Finally it moves the project to OKPRO or ERPRO; cambiarEstado,
' cambiarEstadoAjustes, updateStatus and updateStatusAjuste persist those state and status
' changes.
Imports System.IO.IsolatedStorage
Imports System.Xml
Imports PrisaDex
Imports Trace
Imports System.Net.Mail
Imports RenveRex.ModuloGeneral
Imports System.Security.Cryptography
Imports OfficeOpenXml
Imports System.Math
Imports PRSTSM
Imports GSQL

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the response of the last detail processed when no detail failed, or a 10003 error
    ''' document otherwise. Returns Nothing if a detail's SQL transaction cannot be opened. With no
    ''' eligible details and no failures it returns the empty document created below.
    ''' </summary>
    Public Function procesarProyectoPagoCliente(ByVal ioProyectoPago As ProyPagos,
                                                ByVal sProyectoSerializado As String,
                                                Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument

        Dim lbAllOK As Boolean
        Dim cmd As SqlClient.SqlCommand
        Dim soEstadoActual, sEstadoActualNew, sSubEstadoActualNew, sIdDiario As String

        Dim oXMLProyectos As New XmlDocument

        Dim linea As Integer = 1

        ' Divisor for the progress percentage. With zero details the loop never runs, so there is
        ' no division by zero.
        Dim cantidadDetalles As Integer = ioProyectoPago.Detalle.Count
        Dim porcentajeReal As Integer = 0
        Dim TipoMov As String = "P"
        ' Stays "0" when there are no details. cambiarEstado treats "0" as "leave IdDiario
        ' unchanged".
        Dim IdDiarioPadre As String = "0"
        Dim oPrestamoObj As PRSTSM
        Dim oProyectoDet As New ProYPagoDetalle
        Dim oXMLDetalle, oXMLDetallexTrx As New XmlDocument

        Dim cont As Integer = 0
        Dim contEr As Integer = 0
        Dim sErrMsg As String

        Dim oXMLRespuesta As New XmlDocument

        Dim SqlError As String
        Dim GSQLCmp As New GSQL(gsConexion)

        Dim oXMLTrx As XmlDocument

        Dim sEstado, sSubEstado, sDestinoEstado, sDestinoSubEstado As String

        Dim XMLEstadoDestino As New XmlDocument
        Dim xmlEx As New XmlDocument
        Dim sIdTrx As String = ""

        Try

            ' SubEstado is copied into Estado and Estado into EstadoP, the same crossed mapping
            ' cambiarEstado uses. A missing node throws here and ends in the Catch block.
            XMLEstadoDestino = get_TprocesosxPrestamo(CType(ioProyectoPago, Proyecto).Ctivo, "PAGO")
            CType(ioProyectoPago, Proyecto).Estado = XMLEstadoDestino.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
            CType(ioProyectoPago, Proyecto).EstadoP = XMLEstadoDestino.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText

            'obtener los estados de la empresa
            xmlEx = empresa_ProcesosV2("PAGO")

            'Obtener la cuenta base de la empresa y el nombre para la BDat
            Dim oDatosKatiosAsociados As New XmlDocument
            oDatosKatiosAsociados = getDatosKatiosAsociados(CType(ioProyectoPago, Proyecto).KAsociada)
            sIdTrx = String.Empty
            Dim xmlTRx As New XmlDocument

            ' Both the Trxs and TrxsPPal attributes must be present, although only TrxsPPal is
            ' read. Any ERROR node in the reply leaves sIdTrx empty.
            If oDatosKatiosAsociados IsNot Nothing AndAlso oDatosKatiosAsociados.SelectSingleNode("//ERROR") Is Nothing Then
                If oDatosKatiosAsociados.SelectSingleNode("//KAT") IsNot Nothing AndAlso
               oDatosKatiosAsociados.SelectSingleNode("//KAT").Attributes.GetNamedItem("Trxs") IsNot Nothing AndAlso
               oDatosKatiosAsociados.SelectSingleNode("//KAT").Attributes.GetNamedItem("TrxsPPal") IsNot Nothing Then

                    xmlTRx = New XmlDocument
                    ' TrxsPPal holds XML as text, so it is parsed into its own document before it
                    ' is searched.
                    xmlTRx.LoadXml(oDatosKatiosAsociados.SelectSingleNode("//KAT").Attributes.GetNamedItem("TrxsPPal").Value)

                    ' Takes the first TRX element whose TRX attribute is 'PAGO' and that carries
                    ' an IDTRX. For example, <TRX TRX='PAGO' IDTRX='15'/> gives sIdTrx = "15".
                    Dim trxTag As XmlNode = xmlTRx.SelectSingleNode("//TRX [@TRX='PAGO' and @IDTRX]")

                    If trxTag IsNot Nothing Then
                        sIdTrx = trxTag.Attributes.GetNamedItem("IDTRX").Value.Trim
                    End If
                End If
            End If

            ' An empty id, a whitespace-only id or a missing node all abort here. The Catch block
            ' then moves the project to ERPRO.
            If sIdTrx.Trim.Equals(String.Empty) Then
                Throw New Exception("Error al obtener el IdTrx del proyecto")
            End If

            If ioProyectoPago.Detalle.Count > 0 Then

                TipoMov = "H" 'Cuando es un solo detalle afecta el diario del detalle
                ' A parent journal entry is created only once per project. Later runs reuse the
                ' stored IdDiario and skip creating it and its accounting again.
                If ioProyectoPago.IdDiario = 0 Then

                    oXMLRespuesta = crearTransaccionDiario(sIdTrx, ioProyectoPago.ValorPago, TDocUsuarioActual & "-" & UsuarioActual, CType(ioProyectoPago, Proyecto).Nombre, ioProyectoPago.IdCuenta, String.Empty, String.Empty, cmd, "P", "0", "0", "", "", "", "", "", "")
                    If oXMLRespuesta.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                        Throw New Exception("Error al crear la transaccion principal del proyecto")
                    Else
                        ' This IdDiario becomes the parent for the accounting and for every detail
                        ' processed below.
                        IdDiarioPadre = oXMLRespuesta.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                    End If

                    Dim lbResult As Boolean = False
                    ' Books the project's accounting against the new parent journal, using the
                    ' associated entity's data loaded above. A False result aborts through Catch.
                    lbResult = calcularContabilidadProyecto(ioProyectoPago, "PAGO", IdDiarioPadre, ioProyectoPago.Proyecto, CType(ioProyectoPago, Proyecto).FCreacion, ioProyectoPago.TDocPagaduria, ioProyectoPago.NDocPagaduria, ioProyectoPago.ValorPago, oDatosKatiosAsociados)

                    If Not lbResult Then
                        Throw New Exception("Error al calcular la contabilidad del proyecto")

                    End If

                    'actualizo el IdDiario en el proyecto y en el prestamo
                    updateStatusProyectoProceso("PROYPAGO", IdDiarioPadre, CType(ioProyectoPago, Proyecto).Ctivo, CType(ioProyectoPago, Proyecto).CodCtivo, ioProyectoPago.Proyecto)

                Else
                    IdDiarioPadre = ioProyectoPago.IdDiario
                End If

            End If

            ' Looks up the PROC destination from the state just read. lbAllOK is False when no
            ' matching transition exists.
            buscarEstadosDestino(xmlEx, CType(ioProyectoPago, Proyecto).EstadoP, CType(ioProyectoPago, Proyecto).Estado, "PROC", sDestinoEstado, sDestinoSubEstado, lbAllOK)

            If Not lbAllOK Then
                Throw New Exception("El estado con acción (PROC), " & _
                                    "con estados Origen: [" & _
                                    CType(ioProyectoPago, Proyecto).EstadoP & " - " & CType(ioProyectoPago, Proyecto).Estado & "] " & _
                                    "a estado Destino [" & _
                                    sDestinoEstado & " - " & sDestinoSubEstado & "]")
            End If

            ' Moves the project to PROC before any detail runs, so a later failure leaves it there
            ' unless another transition follows.
            cambiarEstado(ioProyectoPago, sDestinoEstado, sDestinoSubEstado, IdDiarioPadre)


            For Each oProyecto As ProYPagoDetalle In ioProyectoPago.Detalle

                oProyectoDet = New ProYPagoDetalle
                ' Reloads the detail from storage and takes its first entry. The status filter
                ' therefore uses the stored status, not the caller's copy.
                oProyectoDet = get_ProYPagoC(oProyecto.Proyecto, 1, oProyecto.IdPrestamo, oProyecto.ID).Detalle(0)

                ' Details in status 1, which is written on success below, are skipped. A rerun
                ' therefore only reprocesses pending or failed details.
                If oProyectoDet.StatusDetalle = 2 OrElse oProyectoDet.StatusDetalle = 0 OrElse oProyectoDet.StatusDetalle = 3 Then

                    oXMLProyectos = New XmlDocument

                    cmd = GSQLCmp.crearTransaccion(linea, SqlError)

                    ' Returns without any further state transition, so the project stays in the
                    ' PROC state set above.
                    If cmd Is Nothing Then
                        GSQLCmp.closeConnection()
                        Return Nothing
                    End If
                    ' Resets linea to 1 for each processed detail. It becomes 0 only when that
                    ' detail succeeds.
                    linea = 1

                    oPrestamoObj = get_OPrestamoObj(oProyecto.IdPrestamo, "")
                    oXMLProyectos = procesarProyectoPagoClienteUnoAUno(oProceso, oPrestamoObj, oProyectoDet, ioProyectoPago, IdDiarioPadre)

                    Dim xmlEstadoDestinoDet As New XmlDocument
                    Dim xmlRestore As New XmlDocument
                    Dim xmlEstadoOK As New XmlDocument

                    If oXMLProyectos.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing Then

                        ' An ERROR value of 0 means success. Non-numeric text makes CDbl throw,
                        ' which leads to Catch.
                        If CDbl(oXMLProyectos.SelectSingleNode("/RESPUESTA/ERROR").InnerText) = 0 Then

                            ' Status 1 marks the detail as done, so later runs skip it.
                            updateStatus(oProyecto.IdPrestamo, oProyecto.ID, 1, "OK", "PROYPAGO")
                            Trace.we7Trace.GetInstance.escribir(2, "procesarProyectoPagoCliente", "Procesado Detalle de Pago")
                            linea = 0

                            ' Commits this detail's own transaction and closes its connection, so
                            ' each successful detail stays committed even if later ones fail.
                            If linea = 0 Then 'GRABAR

                                If Not cmd.Transaction Is Nothing Then
                                    cmd.Transaction.Commit()
                                End If

                                If cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Close()

                            Else 'REVERSALO

                                If Not cmd.Transaction Is Nothing Then
                                    cmd.Transaction.Rollback()
                                End If

                                If cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Close()


                                xmlRestore.LoadXml("<RESPUESTA>" & _
                                  "<ERROR>" & "10004" & "</ERROR>" & _
                                  "<DESCRIPCION>" & linea & "</DESCRIPCION>" & _
                                  "</RESPUESTA>")

                            End If

                        Else

                            ' Status 2 keeps the detail eligible for a rerun. contEr decides the
                            ' final transition and the return value.
                            updateStatus(oProyecto.IdPrestamo, oProyecto.ID, 2, "Error en el procesamiento del pago, revise contabilidad", "PROYPAGO")
                            Trace.we7Trace.GetInstance.escribir(2, "procesarProyectoPagoCliente", "Error en Detalle de Pago")
                            contEr += 1
                            If Not oProceso Is Nothing Then
                                oProceso.ErrDesc &= "Error en Detalle de Pago: " & oProyecto.ID & " "
                            End If

                            ' Rolls back only this detail's transaction. Details committed earlier
                            ' are not affected.
                            If Not cmd.Transaction Is Nothing Then
                                cmd.Transaction.Rollback()
                            End If

                            If cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Close()

                            xmlRestore.LoadXml("<RESPUESTA>" & _
                                                "<ERROR>" & "10004" & "</ERROR>" & _
                                                "<DESCRIPCION>" & linea & "</DESCRIPCION>" & _
                                                "</RESPUESTA>")

                        End If

                    Else

                        ' Reached when the detail response has no ERROR node at all. It is handled
                        ' the same way as a non-zero error.
                        updateStatus(oProyecto.IdPrestamo, oProyecto.ID, 2, "Error en el procesamiento del pago, revise contabilidad", "PROYPAGO")
                        contEr += 1
                        If Not oProceso Is Nothing Then
                            oProceso.ErrDesc &= "Error en Detalle de Pago: " & oProyecto.ID & " "
                        End If
                        Trace.we7Trace.GetInstance.escribir(2, "procesarProyectoPagoCliente", "Error en Detalle de Pago")

                        If Not cmd.Transaction Is Nothing Then
                            cmd.Transaction.Rollback()
                        End If

                        If cmd.Connection.State = ConnectionState.Open Then cmd.Connection.Close()

                        xmlRestore.LoadXml("<RESPUESTA>" & _
                                            "<ERROR>" & "10004" & "</ERROR>" & _
                                            "<DESCRIPCION>" & linea & "</DESCRIPCION>" & _
                                            "</RESPUESTA>")

                    End If


                End If


                ' Progress counts every detail, including those skipped by the status filter.
                If Not oProceso Is Nothing Then
                    cont += 1
                    ' The Double quotient is rounded into an Integer. With 3 details, detail 1
                    ' gives 33.33 → 33 and detail 2 gives 66.67 → 67.
                    porcentajeReal = (cont / cantidadDetalles) * 100
                    oProceso.Avance = porcentajeReal
                    updateProceso(oProceso)
                End If

            Next

            ' linea holds the outcome of the last processed detail. If no detail was eligible,
            ' linea keeps its value of 1, so the ERPRO branch runs even though contEr is 0.
            If linea = 0 And contEr = 0 Then

                ' The lookup starts from the state cambiarEstado set for PROC, not the state
                ' originally read.
                buscarEstadosDestino(xmlEx, CType(ioProyectoPago, Proyecto).EstadoP, CType(ioProyectoPago, Proyecto).Estado, "OKPRO", sDestinoEstado, sDestinoSubEstado, lbAllOK)

                If Not lbAllOK Then
                    Throw New Exception("El estado con acción (OKPRO), " & _
                                        "con estados Origen: [" & _
                                        CType(ioProyectoPago, Proyecto).EstadoP & " - " & CType(ioProyectoPago, Proyecto).Estado & "] " & _
                                        "a estado Destino [" & _
                                        sDestinoEstado & " - " & sDestinoSubEstado & "]")
                End If

                cambiarEstado(ioProyectoPago, sDestinoEstado, sDestinoSubEstado, IdDiarioPadre)

            Else

                buscarEstadosDestino(xmlEx, CType(ioProyectoPago, Proyecto).EstadoP, CType(ioProyectoPago, Proyecto).Estado, "ERPRO", sDestinoEstado, sDestinoSubEstado, lbAllOK)

                If Not lbAllOK Then
                    Throw New Exception("El estado con acción (ERPRO), " & _
                                        "con estados Origen: [" & _
                                        CType(ioProyectoPago, Proyecto).EstadoP & " - " & CType(ioProyectoPago, Proyecto).Estado & "] " & _
                                        "a estado Destino [" & _
                                        sDestinoEstado & " - " & sDestinoSubEstado & "]")
                End If

                cambiarEstado(ioProyectoPago, sDestinoEstado, sDestinoSubEstado, IdDiarioPadre)

            End If

            ' The return value depends only on contEr, not on which transition was taken above.
            If contEr = 0 Then

                Return oXMLProyectos

            Else

                Trace.we7Trace.GetInstance.escribir(2, "procesarProyectoPagoCliente", "ERROR AL PROCESAR PROYECTO DE PAGO, REVISAR ERRORDESC")
                Dim xml As New XmlDocument
                xml.LoadXml("<RESPUESTA>" & _
                          "<ERROR>" & "10003" & "</ERROR>" & _
                          "<DESCRIPCION>ERROR AL PROCESAR PROYECTO DE PAGO, REVISAR ERRORDESC</DESCRIPCION>" & _
                          "</RESPUESTA>")

                Return xml
            End If


        Catch ex As Exception

            ' Tries to move the project to ERPRO whatever the cause. When no transition is found,
            ' the message is recorded but cambiarEstado is still called with the returned
            ' destination values.
            buscarEstadosDestino(xmlEx, CType(ioProyectoPago, Proyecto).EstadoP, CType(ioProyectoPago, Proyecto).Estado, "ERPRO", sDestinoEstado, sDestinoSubEstado, lbAllOK)

            If Not lbAllOK Then
                sErrMsg = "El estado con acción (ERPRO), " & _
                                     "con estados Origen: [" & _
                                     CType(ioProyectoPago, Proyecto).EstadoP & " - " & CType(ioProyectoPago, Proyecto).Estado & "] " & _
                                     "a estado Destino [" & _
                                     sDestinoEstado & " - " & sDestinoSubEstado & "]"
            End If

            ' Any exception thrown here escapes the method, because it is raised inside Catch.
            cambiarEstado(ioProyectoPago, sDestinoEstado, sDestinoSubEstado, IdDiarioPadre)


            If Not oProceso Is Nothing Then
                With oProceso
                    ' sErrMsg is Nothing when the transition was found, and it concatenates as
                    ' empty text.
                    .ErrDesc &= "Error en " & ex.Message & " --- " & sErrMsg
                End With

                updateProceso(oProceso)
            End If

            Trace.we7Trace.GetInstance.escribir(2, "procesarProyectoPagoCliente", ex.Message & " --- " & sErrMsg)
            Dim xml As New XmlDocument
            xml.LoadXml("<RESPUESTA>" & _
                      "<ERROR>" & "10003" & "</ERROR>" & _
                      "<DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION>" & _
                      "</RESPUESTA>")

            Return xml

        End Try

    End Function


    ''' <summary>
    ''' Copies the current Estado and EstadoP into EstadoA and EstadoPA before overwriting them.
    ''' Here Estado takes sEstadoDestino and EstadoP takes sSubEstadoDestino, the reverse of the
    ''' mapping in cambiarEstado.
    ''' </summary>
    Public Sub cambiarEstadoAjustes(ByRef ioProyectoPago As ProyAjustes, ByVal sEstadoDestino As String, ByVal sSubEstadoDestino As String, ByVal sIDDiario As String)

        CType(ioProyectoPago, Proyecto).EstadoA = CType(ioProyectoPago, Proyecto).Estado
        CType(ioProyectoPago, Proyecto).EstadoPA = CType(ioProyectoPago, Proyecto).EstadoP

        CType(ioProyectoPago, Proyecto).Estado = sEstadoDestino
        CType(ioProyectoPago, Proyecto).EstadoP = sSubEstadoDestino

        ' "0" means no journal entry, so the existing IdDiario is kept.
        If Not sIDDiario = "0" Then
            ioProyectoPago.IdDiario = sIDDiario
        End If

        Dim oActualizar As New XmlDocument
        Dim oAuxiliar As New XmlDocument

        oAuxiliar.LoadXml("<CATEGORIAS/>")
        ' Persists the change through caja_AdministrativoProyectos with the "AJUSTE" process and
        ' fixed codes. The returned document is not inspected.
        oActualizar = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oAuxiliar, 0, "6901", gsIdKatios, "ACPAJ", 0, "1002", CType(ioProyectoPago, Proyecto).Ctivo, ioProyectoPago, "AJUSTE", "", "", "", sIDDiario)

    End Sub


    ''' <summary>
    ''' Keeps the previous state in EstadoA and EstadoPA. It then stores the sub-state in Estado and
    ''' the state in EstadoP, matching how procesarProyectoPagoCliente reads them from the process
    ''' table.
    ''' </summary>
    Public Sub cambiarEstado(ByRef ioProyectoPago As ProyPagos, ByVal sEstadoDestino As String, ByVal sSubEstadoDestino As String, ByVal sIDDiario As String)

        CType(ioProyectoPago, Proyecto).EstadoA = CType(ioProyectoPago, Proyecto).Estado
        CType(ioProyectoPago, Proyecto).EstadoPA = CType(ioProyectoPago, Proyecto).EstadoP

        CType(ioProyectoPago, Proyecto).Estado = sSubEstadoDestino
        CType(ioProyectoPago, Proyecto).EstadoP = sEstadoDestino

        If Not sIDDiario = "0" Then
            ioProyectoPago.IdDiario = sIDDiario
        End If

        Dim oActualizar As New XmlDocument
        Dim oAuxiliar As New XmlDocument

        oAuxiliar.LoadXml("<CATEGORIAS/>")
        ' Same persistence call as for adjustments, but with the "PAGO" process and its own codes.
        oActualizar = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", oAuxiliar, 0, "6901", gsIdKatios, "AEPV", 0,
                                                   "0704", CType(ioProyectoPago, Proyecto).Ctivo, ioProyectoPago, "PAGO", "", "", "", sIDDiario)

    End Sub

    ''' <summary>
    ''' Writes the status, description and memo of one adjustment detail row, matched by id, the
    ''' current Idkatios and the loan id, in the company database from getEmpresaBDat.
    ''' </summary>
    Public Sub updateStatusAjuste(ByVal sIDPrestamo As String, ByVal iID As Integer,
                         ByVal iStatusDetalle As Integer, ByVal sDescripcionStatus As String, ByVal sMemo As String,
                         ByVal sProyecto As String)

        Dim rowCount As Long
        Dim sSQL As Object
        Dim SqlError As String
        Dim EmpresaBDat As String = getEmpresaBDat()
        Dim GSQLCmp As New GSQL(EmpresaBDat)
        Dim xmlResp As New XmlDocument
        ' Text values are inlined with single quotes doubled. For example, it's becomes it''s
        ' inside the literal.
        sSQL = " update proyajustesdetalle set " & _
               "DescripcionStatus='" & Replace(sDescripcionStatus, "'", "''") & "', Memo = '" & Replace(sMemo, "'", "''") & "', " & _
               "StatusDetalle = " & iStatusDetalle & " " & _
               "where id=" & iID & " " & _
               "and IdKatios ='" & Replace(Idkatios, "'", "''") & "' " & _
               "and IdPrestamo ='" & Replace(sIDPrestamo, "'", "''") & "' "


        GSQLCmp.SQL_EjecutaSentencia(sSQL, rowCount, SqlError)


    End Sub

    ''' <summary>
    ''' Changes a payment detail row only when sProyecto is "PROYPAGO". Any other value does
    ''' nothing.
    ''' </summary>
    Public Sub updateStatus(ByVal sIDPrestamo As String, ByVal iID As Integer,
                         ByVal iStatusDetalle As Integer, ByVal sDescripcionStatus As String,
                         ByVal sProyecto As String)

        Dim rowCount As Long
        Dim sSQL As Object
        Dim SqlError As String
        Dim EmpresaBDat As String = getEmpresaBDat()
        Dim GSQLCmp As New GSQL(EmpresaBDat)
        Dim xmlResp As New XmlDocument

        If sProyecto = "PROYPAGO" Then

            ' Matches the row by detail id, the current Idkatios and the loan id. Single quotes in
            ' the text values are doubled before being inlined.
            sSQL = " update ProyPagosDetalle set " & _
                   "DescripcionStatus='" & Replace(sDescripcionStatus, "'", "''") & "', " & _
                   "StatusDetalle = " & iStatusDetalle & " " & _
                   "where id=" & iID & " " & _
                   "and IdKatios ='" & Replace(Idkatios, "'", "''") & "' " & _
                   "and IdPrestamo ='" & Replace(sIDPrestamo, "'", "''") & "' "

            GSQLCmp.SQL_EjecutaSentencia(sSQL, rowCount, SqlError)

        End If

    End Sub

End Class
