' Posts a batch of funder payments and moves the project to its next state. If there is more than
' one detail, it first opens a parent journal entry. Each detail then gets its loan and its
' product's PAGOFONDEADOR transaction id, a journal transaction of its own, and its payment XML
' enriched and posted through Trx_PagoCuotaFondeador. The same oCmd goes to every journal call and
' to deshacerTransaccion, and it is committed only after the state change and
' caja_AdministrativoProyectos succeed; every failure path rolls it back and returns a RESPUESTA
' document. The helpers below look up configured state transitions and build accounting entries
' from TRX templates whose attribute specs are resolved against a serialized project.
Imports PrisaDex
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data.SqlClient

Partial Public Class FRNKatios

    ''' <summary>
    ''' Inserta registros con pagos positivos en el DIARIOFF y garantiza la generación del documento con el id del egreso
    ''' </summary>
    Public Function procesarPPagoFondeador(ByVal iOProyecto As ProyPagosF, sProyectoSerializado As String, ByVal oProceso As ProcesosEA)

        ' Receives the 1004 responses built when the PAGOF state or its transition cannot be
        ' resolved after the loop.
        Dim oDocP As New XmlDocument
        Dim oAtributo As XmlAttribute
        Dim oNode As XmlNode

        ' Reused: first for the parent journal result, then overwritten by each row's journal
        ' result.
        Dim oTrx As New XmlDocument

        Dim oDocF As New XmlDocument
        Dim oDocTrxPrincipal As New XmlDocument

        Dim oGSQL As New GSQL(gsConexion)
        ' This one command is passed to every crearTransaccionDiario call, and its Transaction is
        ' later either committed or rolled back by deshacerTransaccion.
        Dim oCmd As SqlCommand
        ' Carries the ERROR code of the last payment post. It starts at 1, so an empty Detail list
        ' never enters the loop and ends in the rollback branch, which returns an empty
        ' oDocResultadoPF.
        Dim iPosicion As Integer = 1

        Dim sIdDiario As String
        ' "P" is used when there is a single detail; it becomes "H" when a parent entry exists and
        ' is passed to every row's journal call together with idDiarioPpla.
        Dim sProcesoCodigo As String = "P"
        ' "0" tells the row journal calls that there is no parent entry.
        Dim idDiarioPpla As String = "0"
        Dim nPorcentajeAvance As Decimal

        Dim oDocResultadoPF As New XmlDocument

        ' When no process is given, the class-level user fields keep whatever values they already
        ' hold and are still sent to the parent journal call.
        If Not oProceso Is Nothing Then
            TDocUsuarioActual = oProceso.TDoc
            UsuarioActual = oProceso.NDoc
        End If

        Try

            'para crear el diario principal
            If iOProyecto.Detalle.Count > 1 Then
                ' Example: with three details, one transaction 5011 is created for
                ' valorTotalIncluidas, and each of the three rows is then created as "H" linked to
                ' its IdDiario.
                sProcesoCodigo = "H"

                oTrx = crearTransaccionDiario("5011",
                                        iOProyecto.valorTotalIncluidas,
                                        iOProyecto.TDocFondeador & "-" & iOProyecto.NDocFondeador,
                                        iOProyecto.Nombre,
                                        "17",
                                        "PPPF",
                                        String.Empty,
                                        oCmd,
                                        "P",
                                        "0",
                                        "0",
                                        "",
                                        TDocUsuarioActual,
                                        UsuarioActual,
                                        "",
                                        "",
                                        "")
                ' For the parent, only the IdDiario attribute is checked; the row transactions
                ' below also require CodCtivo and Ctivo.
                If oTrx.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    Throw New Exception("Error al crear la transaccion principal de la venta")
                Else
                    idDiarioPpla = oTrx.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                End If
            End If

            ' Decimal keeps the progress division fractional, e.g. row 2 of 3 gives 66.67, which
            ' Convert.ToInt32 rounds to 67.
            Dim iCantProyectos As Decimal = CDec(iOProyecto.Detalle.Count)
            Dim iCont As Integer = 0

            Dim oDocTrx As New XmlDocument
            Dim idCta As String
            Dim ctaCtivo As String
            Dim oPrestamo As PRSTSM
            ' Reloaded with LoadXml for every row, so the nodes appended for one row do not carry
            ' over to the next.
            Dim oDocTrxPagoFondeador As New XmlDocument

            'para cada venta
            For Each oPF As ProyPagosFDetalle In iOProyecto.Detalle
                With oPF
                    Try
                        iCont = iCont + 1
                        ' Reset per row so that a row failing before its post can never leave an
                        ' earlier row's 0 behind.
                        iPosicion = 1

                        'consultamos el prestamo del id
                        oPrestamo = get_OPrestamoObj(CStr(oPF.IdPrestamo), "")

                        'consultar trx que se usaran en la venta
                        oDocTrx = empresa_DProductosxFondo(oPrestamo.Producto)
                        ' Only the first row of the product configuration is used; if there is
                        ' none, the next line throws, the inner Catch rolls back, and the outer
                        ' Catch returns ERROR 10004.
                        Dim oNodo As XmlNode = oDocTrx.SelectSingleNode("/RESPUESTA/row")
                        ' The path starts with "//", so the search covers the whole response
                        ' document, not only oNodo's subtree.
                        oDocTrxPrincipal.LoadXml(oNodo.SelectSingleNode("//TrxsPPal").InnerXml)

                        Dim sTransaccionPpal As String

                        ' The three checks give separate messages: no PAGOFONDEADOR entry, entry
                        ' without an IDTRX attribute, and an IDTRX that is blank after trimming.
                        If oDocTrxPrincipal.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR']") Is Nothing Then
                            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                        Else
                            If oDocTrxPrincipal.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR' and @IDTRX]") Is Nothing Then
                                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                            Else
                                sTransaccionPpal = oDocTrxPrincipal.SelectSingleNode("//TRX[@TRX='PAGOFONDEADOR']").Attributes.GetNamedItem("IDTRX").Value.Trim
                                If sTransaccionPpal.Trim.Equals(String.Empty) Then
                                    Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                                Else
                                    'generar diario trx ppal
                                    oTrx = crearTransaccionDiario(sTransaccionPpal,
                                                                  Convert.ToDouble(oPF.ValorAPagar),
                                                                  oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim,
                                                                  "PAGO FONDEADOR " & oPrestamo.Descripcion,
                                                                  oPrestamo.IdPrestamo,
                                                                  String.Empty,
                                                                  String.Empty,
                                                                  oCmd,
                                                                  sProcesoCodigo,
                                                                  idDiarioPpla,
                                                                  "0",
                                                                  "",
                                                                  "",
                                                                  "",
                                                                  "",
                                                                  "",
                                                                  "")
                                    ' The journal result must have an ERROR node whose text is
                                    ' exactly "0"; a missing node raises a null reference, which
                                    ' is also handled as a failure.
                                    If Not oTrx.SelectSingleNode("//ERROR").InnerText = "0" Then
                                        Throw New Exception("Error creando transaccion en el diario")
                                    End If

                                    If oTrx.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                                        Throw New Exception("Error al crear la transaccion")
                                    Else
                                        If oTrx.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                                            Throw New Exception("Error al crear la transaccion")
                                        Else
                                            If oTrx.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                                                Throw New Exception("Error al crear la transaccion")
                                            Else
                                                ' A row continues only if IdDiario, CodCtivo and
                                                ' Ctivo are all present on the TRANSACCION node.
                                                sIdDiario = oTrx.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
                                                idCta = oTrx.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
                                                ctaCtivo = oTrx.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText
                                            End If
                                        End If
                                    End If

                                    'crear la trz con el valor del canon -si no hay error en la trx principal
                                    oDocTrxPagoFondeador.LoadXml(oPF.XmlTrx)

                                    'agregar nodo al document , ID IDIARIO
                                    oNode = oDocTrxPagoFondeador.CreateElement("ATRIBUTO")
                                    ' The detail's own transaction XML gets an ATRIBUTO child with
                                    ' ID="IDDIARIO" that holds the new journal id.
                                    oNode.InnerText = sIdDiario

                                    oAtributo = oDocTrxPagoFondeador.CreateAttribute("ID")
                                    oAtributo.Value = "IDDIARIO"

                                    oNode.Attributes.Append(oAtributo)
                                    oDocTrxPagoFondeador.DocumentElement.AppendChild(oNode)

                                    'agregar nodo al document , ID CPGO
                                    oNode = oDocTrxPagoFondeador.CreateElement("ATRIBUTO")
                                    ' CPGO is fixed at 17, the same code that is sent to the
                                    ' parent journal call.
                                    oNode.InnerText = "17"

                                    oAtributo = oDocTrxPagoFondeador.CreateAttribute("ID")
                                    oAtributo.Value = "CPGO"

                                    oNode.Attributes.Append(oAtributo)
                                    oDocTrxPagoFondeador.DocumentElement.AppendChild(oNode)


                                    ' agregar capa pagos con el nodo Pago
                                    oDocTrxPagoFondeador.LoadXml(oDocTrxPagoFondeador.OuterXml.Replace("</PARAMETROS>", "<Pagos><Pago Cuenta='21' Valor='" & oPF.ValorAPagar & "' Memo=''/></Pagos></PARAMETROS>"))
                                    ' The enriched root element is posted as the funder
                                    ' installment payment; its response becomes the function's
                                    ' result if this row fails.
                                    oDocResultadoPF = Trx_PagoCuotaFondeador(oDocTrxPagoFondeador.DocumentElement, Nothing)

                                    ' The ERROR text goes through CDec before Int32, so "0" passes
                                    ' and any other numeric code stops the batch; non-numeric text
                                    ' throws.
                                    iPosicion = Convert.ToInt32(CDec(oDocResultadoPF.SelectSingleNode("RESPUESTA/ERROR").InnerText))

                                    ' A non-zero code leaves the loop at once; the rows after it
                                    ' are not processed, and the code after the loop rolls back.
                                    If iPosicion <> 0 Then
                                        Exit For
                                    End If

                                    If Not oProceso Is Nothing Then
                                        ' Progress is reported only after a successful post, as
                                        ' the percentage of details handled so far.
                                        nPorcentajeAvance = (iCont / iCantProyectos) * 100
                                        oProceso.Avance = Convert.ToInt32(nPorcentajeAvance)
                                        updateProceso(oProceso)
                                    End If
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' A failed row rolls back and closes the connection. The exception is then
                        ' passed on, which ends the batch.
                        deshacerTransaccion(oCmd)
                        ' Rethrowing ends the loop and reaches the outer Catch, which turns the
                        ' message into an ERROR 10004 response.
                        Throw
                    End Try
                End With
            Next

            ' Reached with a non-zero code either after a failed post or when there were no
            ' details; the payment service's own response is returned.
            If iPosicion <> 0 Then
                deshacerTransaccion(oCmd)
                Return oDocResultadoPF
            Else
                Dim oDocEstados As New XmlDocument
                ' estados
                oDocEstados = get_TprocesosxPrestamo(iOProyecto.Ctivo, "PAGOF")
                ' SubEstado is required and aborts with 1004 if it is absent; Estado below is
                ' optional and simply left unchanged if missing.
                If Not oDocEstados.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") Is Nothing Then
                    iOProyecto.EstadoA = oDocEstados.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                Else
                    oDocP.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado de la venta</DESCRIPCION></RESPUESTA>")
                    deshacerTransaccion(oCmd)
                    Return oDocP
                End If
                If Not oDocEstados.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") Is Nothing Then
                    iOProyecto.EstadoPA = oDocEstados.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                End If

                Dim oDocConfigEs As New XmlDocument
                oDocConfigEs = empresa_ProcesosV2("PAGOF")

                'Consultar con este nuevo estado si el proceso esta configurado
                If Not (oDocConfigEs.InnerXml = "" OrElse oDocConfigEs.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & iOProyecto.EstadoA & "']/DESTINO[@Accion='PRVT']") Is Nothing) Then
                    ' The destination sub-state goes to Estado and the destination state to
                    ' EstadoP; these values are on iOProyecto when it is passed to the next call.
                    iOProyecto.Estado = oDocConfigEs.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & iOProyecto.EstadoA & "']/DESTINO[@Accion='PRVT']").Attributes.GetNamedItem("SubEstadoDes").Value
                    iOProyecto.EstadoP = oDocConfigEs.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & iOProyecto.EstadoA & "']/DESTINO[@Accion='PRVT']").Attributes.GetNamedItem("EstDestino").Value
                Else
                    oDocP.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado de la venta</DESCRIPCION></RESPUESTA>")
                    deshacerTransaccion(oCmd)
                    Return oDocP
                End If

                ' relizar el cambio de accion
                Dim oDocAceleranteP As New XmlDocument
                Dim oDocCategoriasProyeccion As New XmlDocument

                oDocCategoriasProyeccion.LoadXml("<CATEGORIAS/>")
                ' Runs the administrative project process for PAGOF with the updated project and
                ' an empty CATEGORIAS document; its response is what the caller receives on
                ' success.
                oDocAceleranteP = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, String.Empty, oDocCategoriasProyeccion, 0, "6901", gsIdKatios, "AEPPF", 0, "0504", iOProyecto.Ctivo, iOProyecto, "PAGOF", "", "", "", "")

                ' The commit happens only here, after every row and the state change have
                ' succeeded; every earlier return goes through deshacerTransaccion.
                If Not oCmd Is Nothing AndAlso Not oCmd.Transaction Is Nothing Then
                    oCmd.Transaction.Commit()
                End If


                If Not oCmd Is Nothing AndAlso oCmd.Connection.State = ConnectionState.Open Then
                    oCmd.Connection.Close()
                End If


                'generar retorno
                Return oDocAceleranteP
            End If

            oDocF.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>EXITOSO</DESCRIPCION></RESPUESTA>")
        Catch ex As Exception
            ' Any unexpected error rolls back before the message is wrapped as ERROR 10004.
            deshacerTransaccion(oCmd)
            oDocF.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
        End Try

        Return oDocF

    End Function

    ''' <summary>
    ''' Each step is guarded on its own, so a command of Nothing does nothing, and the connection is
    ''' closed even when no transaction is attached.
    ''' </summary>
    Private Sub deshacerTransaccion(ByVal oCmd As SqlCommand)
        If Not oCmd Is Nothing AndAlso Not oCmd.Transaction Is Nothing Then
            oCmd.Transaction.Rollback()
        End If
        If Not oCmd Is Nothing AndAlso oCmd.Connection.State = ConnectionState.Open Then
            oCmd.Connection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Looks up a DESTINO by origin state, origin sub-state and action. The origin values are
    ''' trimmed but the action is not. When nothing matches, only bConfigurado is set, and the two
    ''' destination outputs keep their incoming values.
    ''' </summary>
    Public Sub buscarEstadosDestino(xProceso As XmlDocument, sEstadoOri As String, sSubestadoOri As String, sAccion As String, ByRef sEstadoDes As String, ByRef sSubestadoDes As String, ByRef bConfigurado As Boolean)

        If Not xProceso.SelectSingleNode("/RESPUESTA/PRO/ESTADO[@EstOrigen = '" & sEstadoOri.Trim & "']/SUBESTADO[@SubEstadoOri = '" & sSubestadoOri.Trim & "']/DESTINO[@Accion = '" & sAccion & "']") Is Nothing Then
            bConfigurado = True
            ' If the DESTINO exists but lacks EstDestino or SubEstadoDes, InnerText on Nothing
            ' throws, and with no Try here the exception goes to the caller.
            sEstadoDes = xProceso.SelectSingleNode("/RESPUESTA/PRO/ESTADO[@EstOrigen = '" & sEstadoOri.Trim & "']/SUBESTADO[@SubEstadoOri = '" & sSubestadoOri.Trim & "']/DESTINO[@Accion = '" & sAccion & "']/@EstDestino").InnerText
            sSubestadoDes = xProceso.SelectSingleNode("/RESPUESTA/PRO/ESTADO[@EstOrigen = '" & sEstadoOri.Trim & "']/SUBESTADO[@SubEstadoOri = '" & sSubestadoOri.Trim & "']/DESTINO[@Accion = '" & sAccion & "']/@SubEstadoDes").InnerText
        Else
            bConfigurado = False

        End If

    End Sub


    ''' <summary>
    ''' Resolves a dash-separated spec against the project XML. Three parts mean
    ''' mode-expression-fallback; five parts mean XDOC-path-mode-expression-fallback. Any other
    ''' count returns an empty string, and any exception returns the fallback part. A dash inside an
    ''' expression changes the part count.
    ''' </summary>
    Private Function getValorContabilidadProyecto(isValorACalcular As String, xProyecto As XmlDocument) As String

        Dim vValor As String = String.Empty
        Dim vValorOtroIdForEval As String
        Dim vValorRta As String = String.Empty
        Dim vCtaAsociada As String = String.Empty
        Dim xDocumetCuota As XmlDocument
        Try

            ' Example: "FIJO-17-0" returns "17", while "PATH-/P/@Ctivo-21" returns that
            ' attribute's value, or an empty string if the node is absent.
            If isValorACalcular.Split("-").Count = 3 Then
                ' concatenacion  ' PATH - @Ctivo  - CtaASociada
                vValor = isValorACalcular.Split("-")(0)
                vValorOtroIdForEval = isValorACalcular.Split("-")(1)
                vCtaAsociada = isValorACalcular.Split("-")(2)

                ' An unknown mode matches no Case and leaves the result empty rather than using
                ' the fallback.
                Select Case vValor.Trim.ToUpper
                    Case "FIJO"
                        vValorRta = vValorOtroIdForEval
                    Case "PATH"
                        If Not xProyecto.SelectSingleNode(vValorOtroIdForEval) Is Nothing Then
                            ' Value is read from the selected node, so an attribute or text node
                            ' gives its text, while an element node gives Nothing.
                            vValorRta = xProyecto.SelectSingleNode(vValorOtroIdForEval).Value
                        End If
                    Case "EVPATH"
                        ' es el mas flexible ya que se le puede agregar xpath y funciones
                        Dim xNav As XPathDocument = New XPathDocument(New XmlTextReader(New StringReader(xProyecto.OuterXml)))
                        Dim xNavigador As XPathNavigator = xNav.CreateNavigator()
                        Dim obj As Object = xNavigador.Evaluate(vValorOtroIdForEval)
                        vValorRta = obj.ToString()

                End Select

            ElseIf isValorACalcular.Split("-").Count = 5 Then
                ' concatenacion  ' PATH - PATH- nroCuota - @Ctivo  - CtaASociada

                vValor = isValorACalcular.Split("-")(0)
                vValorOtroIdForEval = isValorACalcular.Split("-")(1)
                ' In the five-part form the fallback is the last part, index 4.
                vCtaAsociada = isValorACalcular.Split("-")(4)
                Select Case vValor.Trim.ToUpper
                    Case "XDOC"
                        If Not xProyecto.SelectSingleNode(vValorOtroIdForEval) Is Nothing Then
                            ' realizar un proceso para encontrar el valor en una cuota s+e debe de buscar la cuota.
                            xDocumetCuota = New XmlDocument
                            ' The node found by the first path must itself hold an XML string,
                            ' e.g. a serialized installment, which becomes the document for the
                            ' inner lookup.
                            xDocumetCuota.LoadXml(xProyecto.SelectSingleNode(vValorOtroIdForEval).Value)

                            ' Parts 2 and 3 are then applied to that inner document with the same
                            ' FIJO, PATH and EVPATH rules.
                            vValor = isValorACalcular.Split("-")(2)
                            vValorOtroIdForEval = isValorACalcular.Split("-")(3)

                            Select Case vValor.Trim.ToUpper

                                Case "FIJO"
                                    vValorRta = vValorOtroIdForEval
                                Case "PATH"
                                    If Not xDocumetCuota.SelectSingleNode(vValorOtroIdForEval) Is Nothing Then
                                        vValorRta = xDocumetCuota.SelectSingleNode(vValorOtroIdForEval).Value
                                    End If
                                Case "EVPATH"
                                    ' es el mas flexible ya que se le puede agregar xpath y funciones
                                    Dim xNav As XPathDocument = New XPathDocument(New XmlTextReader(New StringReader(xDocumetCuota.OuterXml)))
                                    Dim xNavigador As XPathNavigator = xNav.CreateNavigator()
                                    Dim obj As Object = xNavigador.Evaluate(vValorOtroIdForEval)
                                    vValorRta = obj.ToString()
                            End Select
                        End If

                End Select


            End If
        Catch ex As Exception
            ' The fallback is typically the associated account, so a spec that fails to evaluate
            ' still yields a usable value.
            vValorRta = vCtaAsociada
        End Try
        Return vValorRta


    End Function


    ''' <summary>
    ''' Builds and posts the accounting for a project. It needs a non-empty KAsociada, a
    ''' deserialized project, and associated data with no ERROR node whose KAT carries both Trxs and
    ''' TrxsPPal. The TRX matching the upper-cased project type supplies one entry per child, and
    ''' each child's attributes are resolved through getValorContabilidadProyecto. Returns True only
    ''' when calcularContabilidad answers ERROR 0; every other path, including any exception,
    ''' returns False.
    ''' </summary>
    Public Function calcularContabilidadProyecto(ioProyecto As Proyecto, isTipoProyecto As String, isIdDiario As String, isIdProyecto As String, idFecha As Date, isNDoc As String, isTDoc As String, idValor As Double, xDatosAsociada As XmlDocument) As Boolean

        Dim lcRet As Boolean = False
        Dim liRecaudosPrestamo As Long = 0
        Dim oRecaudoSMS As PRSTSM
        Dim liNumberItems As Integer = 1
        ' Lista con la informacion de los item que se almacenan.
        Dim sLista As String
        ' resultado contabilidad
        Dim xDoc As New System.Xml.XmlDocument
        ' Documentos
        Dim xProyecto As XmlDocument
        '
        Dim oCuenta As Cuenta

        Try
            ' Procesar la contabilidad del activo ligado a la venta
            Dim sNombreCta As String
            Dim sValorItem As String
            Dim sCategoria As String
            Dim sCta As String
            Dim sCtivo As String
            Dim sOps As String
            Dim sNDoc As String
            Dim sTDoc As String
            Dim sRef As String
            Dim sMemo As String
            Dim sValor As String

            Dim xDocPPrincipal As XmlDocument
            Dim xDocHija As XmlDocument
            Dim xTransacciones As XmlNode
            Dim sIdproducto As String

            lcRet = False
            Dim oListaCuentas As New ListaCuentas(gsConexion, gsIdKatios)
            If Not (ioProyecto.KAsociada Is Nothing OrElse ioProyecto.KAsociada.Trim.Equals(String.Empty)) Then
                ' consultar proyecto para ver si esta completo.
                xProyecto = New XmlDocument
                xProyecto = deserializarProyecto(ioProyecto, isTipoProyecto)
                If Not xProyecto Is Nothing Then

                    ' consulta datos con la primaria
                    xDatosAsociada = New XmlDocument
                    ' The incoming xDatosAsociada argument is replaced by a fresh lookup on the
                    ' associated key.
                    xDatosAsociada = getDatosKatiosAsociados(ioProyecto.KAsociada)

                    If Not xDatosAsociada Is Nothing AndAlso xDatosAsociada.SelectSingleNode("//ERROR") Is Nothing Then
                        If Not (xDatosAsociada.SelectSingleNode("//KAT") Is Nothing OrElse xDatosAsociada.SelectSingleNode("//KAT").Attributes.GetNamedItem("Trxs") Is Nothing OrElse xDatosAsociada.SelectSingleNode("//KAT").Attributes.GetNamedItem("TrxsPPal") Is Nothing) Then

                            xDocPPrincipal = New XmlDocument
                            xDocHija = New XmlDocument
                            ' The Trxs attribute is loaded into xDocPPrincipal, which is the
                            ' document searched for the project type below.
                            xDocPPrincipal.LoadXml(xDatosAsociada.SelectSingleNode("//KAT").Attributes.GetNamedItem("Trxs").Value)
                            xDocHija.LoadXml(xDatosAsociada.SelectSingleNode("//KAT").Attributes.GetNamedItem("TrxsPPal").Value)

                            ' verificar si es venta , alquiler , proindiviso ) y consultar el nodo de transaccion.

                            xTransacciones = xDocPPrincipal.SelectSingleNode("//TRX [@TRX='" & isTipoProyecto.Trim.ToUpper & "']")

                            ' verificar que existan las transacciones
                            If Not xTransacciones Is Nothing Then
                                Dim xContabilidad As XmlNode
                                ' The item list is built as raw XML text and parsed once all
                                ' children have been added.
                                sLista = "<RESPUESTA>"
                                ' transacciones
                                For Each xContabilidad In xTransacciones.ChildNodes

                                    ' ' '' ' '' Obtener Datos del XML de la lista del proyecto.
                                    sValorItem = String.Empty
                                    sMemo = String.Empty
                                    sTDoc = String.Empty
                                    sNDoc = String.Empty
                                    sCta = String.Empty
                                    sRef = String.Empty
                                    sValor = String.Empty
                                    sOps = String.Empty
                                    sCtivo = String.Empty

                                    ' Every child must carry all eight attributes read here; a
                                    ' missing one, or a non-element child with no attributes,
                                    ' throws and makes the method return False.
                                    sValorItem = xContabilidad.Attributes.GetNamedItem("OP").Value
                                    sMemo = xContabilidad.Attributes.GetNamedItem("MEMO").Value
                                    sTDoc = xContabilidad.Attributes.GetNamedItem("TDOC").Value
                                    sNDoc = xContabilidad.Attributes.GetNamedItem("NDOC").Value
                                    sCta = xContabilidad.Attributes.GetNamedItem("IDCTA").Value
                                    sRef = xContabilidad.Attributes.GetNamedItem("IDREF").Value
                                    sValor = xContabilidad.Attributes.GetNamedItem("VALOR").Value
                                    sIdproducto = xContabilidad.Attributes.GetNamedItem("IDPRODUCTO").Value

                                    ' obtener id de katios
                                    sCta = getValorContabilidadProyecto(sCta, xProyecto)

                                    ' iniciar valores en vacio
                                    sNombreCta = String.Empty
                                    sCategoria = String.Empty
                                    sCtivo = String.Empty

                                    ' buscar informacion para llenar
                                    If Not (sCta = "" OrElse sCta = "0") Then
                                        oCuenta = oListaCuentas(sCta)
                                        sNombreCta = oCuenta.Nombre
                                        sCategoria = oCuenta.Categoria
                                        sCtivo = oCuenta.CtaContable
                                    End If

                                    sMemo = getValorContabilidadProyecto(sMemo, xProyecto)
                                    sTDoc = getValorContabilidadProyecto(sTDoc, xProyecto)
                                    sNDoc = getValorContabilidadProyecto(sNDoc, xProyecto)

                                    sValor = getValorContabilidadProyecto(sValor, xProyecto)
                                    sIdproducto = getValorContabilidadProyecto(sIdproducto, xProyecto)

                                    ' verificacion de la informacion para casos especiales.
                                    If Not IsNumeric(sValor) Then
                                        sValor = "0"
                                    ElseIf CDbl(sValor) < 0 Then
                                        sValor = CDbl(sValor) * (-1)
                                        If sValorItem.Trim.ToUpper.Equals("DB") Then
                                            sValorItem = "CR"
                                        Else
                                            sValorItem = "DB"
                                        End If
                                    End If

                                    ' An item is skipped when IDREF is @CUOTASPROPIAS, the value
                                    ' text is exactly "0", or the account is empty. Because the
                                    ' comparison is textual, a value such as "0.00" is kept.
                                    If Not (sRef.Trim.ToUpper.Equals("@CUOTASPROPIAS") OrElse sValor.Trim.Equals("0") OrElse sCta Is Nothing OrElse sCta.Trim.Equals(String.Empty)) Then
                                        ' Item numbers count only the kept entries, starting at 1.
                                        sLista = sLista & addContabilidad(liNumberItems, sValorItem, sCta, sValor, sTDoc, sNDoc, sIdproducto, sCtivo, sCategoria, sNombreCta, sMemo)
                                        liNumberItems = liNumberItems + 1
                                    End If
                                Next

                                ' ---------------------------
                                ' se completa la serializaacion de los datos en la contabildoad del prestamo
                                sLista = sLista & "</RESPUESTA>"

                                ' ---------------------------
                                ' se serializa el xml tomadoo del proyecto para ser serializado
                                Dim rtaSInctivoU As New XmlDocument
                                rtaSInctivoU.LoadXml(sLista)


                                ' Causar devengo de contabilidad
                                oRecaudoSMS = New PRSTSM
                                ' A new PRSTSM with only the company id and the project id set is
                                ' used just to post this entry list.
                                oRecaudoSMS.IdKatios = gsIdKatios
                                oRecaudoSMS.IdPrestamo = isIdProyecto
                                ' contabilidad
                                xDoc = New XmlDocument
                                ' The document reference is "TDoc-NDoc", the description names the
                                ' project type and id, the entries go under code 6002, and they
                                ' are tied to the given journal id.
                                xDoc = oRecaudoSMS.calcularContabilidad(idFecha, isTDoc.Trim & "-" & isNDoc.Trim, "Proceso de " & isTipoProyecto & " No. " & isIdProyecto, rtaSInctivoU, idValor, isIdProyecto, String.Empty, "6002", Nothing, gsConexion, isIdDiario)
                                ' verificar el resultado
                                liRecaudosPrestamo = Convert.ToInt64(CDec(xDoc.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                                If liRecaudosPrestamo = 0 Then

                                    lcRet = True


                                Else
                                    lcRet = False
                                End If


                            End If

                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            ' Every exception, from missing attributes to parsing errors, ends up as a plain
            ' False, so the caller cannot tell which step failed.
            lcRet = False
        End Try

        Return lcRet
    End Function

End Class
