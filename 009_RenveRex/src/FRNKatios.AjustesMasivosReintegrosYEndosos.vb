' Mass adjustment queries, refund (reintegro) processing and endorsement (endoso) processing, each
' answering with a RESPUESTA XML document in which ERROR "0" means success. getAjustesMasivos
' turns an XML parameter string into arguments for a stored procedure. procesarProyReintegro opens
' its own transaction or joins one passed in, writes a diary entry, hands loan refunds to the
' loaded object's procesarReintegro, applies the REINTEGRO accounting definition and moves the
' refund through the process matrix before committing. procesarEndosos commits a header diary
' entry first, then endorses each detail credit and reports progress, and changes the endorsement
' state only when every credit succeeded. deshacerReintegro is the shared rollback used by the
' refund path on every early exit.
Imports PrisaDex
Imports ElraZo
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net.Mail
Imports Trace
Imports System.Xml.Linq
Imports Fachada
Imports System.IO
Imports wnvhtmltopdf
Imports wnvpdfmerge
Imports mxparser
Imports IDAutomation.LinearBarCode

Partial Public Class FRNKatios

    ''' <summary>
    ''' Each of ORIGINADOR, RC and TIPOPAGO under PARAMETROS is optional; a missing node is sent to
    ''' SP_GETAJUSTESCOTIP as an empty string. The result is the procedure's XML on success, ERROR
    ''' 0003 when the query reports a nonzero nError, and ERROR 1000 when anything throws, including
    ''' malformed sParametros in LoadXml.
    ''' </summary>
    Public Function getAjustesMasivos(ByVal sParametros As String) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "Entro")
        Dim nError As Long
        Dim dbnegocio As GSQL
        Dim cmd As SqlClient.SqlCommand
        Dim oParam As SqlClient.SqlParameter
        Dim sError As String
        Dim sOriginador As String
        Dim sRC As String = String.Empty
        sOriginador = String.Empty
        Dim sTipoPago As String = String.Empty
        Dim xDocParametros As XmlDocument = New XmlDocument()
        Dim xRespuesta As XmlDocument = New XmlDocument()
        dbnegocio = New GSQL(gsConexion)
        oParam = New SqlClient.SqlParameter
        cmd = dbnegocio.crearComando(nError, sError)
        ' When no command can be created, the method returns Nothing rather than a RESPUESTA
        ' document, so callers must test for Nothing before reading the result.
        If cmd Is Nothing Then
            dbnegocio.closeConnection()
            Return Nothing
        End If
        Try
            xDocParametros.LoadXml(sParametros)
            If Not xDocParametros.SelectSingleNode("PARAMETROS/ORIGINADOR") Is Nothing Then
                sOriginador = xDocParametros.SelectSingleNode("PARAMETROS/ORIGINADOR").InnerText
            End If
            If Not xDocParametros.SelectSingleNode("PARAMETROS/RC") Is Nothing Then
                sRC = xDocParametros.SelectSingleNode("PARAMETROS/RC").InnerText
            End If
            If Not xDocParametros.SelectSingleNode("PARAMETROS/TIPOPAGO") Is Nothing Then
                sTipoPago = xDocParametros.SelectSingleNode("PARAMETROS/TIPOPAGO").InnerText
            End If
            Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "ORIGINADOR =" & sOriginador)
            Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "RC =" & sRC)
            Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "TIPOPAGO =" & sTipoPago)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SP_GETAJUSTESCOTIP"
            oParam = cmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            ' The company identifier comes from the class field gsIdKatios, not from the parameter
            ' XML.
            oParam.Value = gsIdKatios
            oParam = cmd.Parameters.Add("@ORIGINADOR", SqlDbType.VarChar)
            oParam.Value = sOriginador
            oParam = cmd.Parameters.Add("@RC", SqlDbType.VarChar)
            oParam.Value = sRC
            oParam = cmd.Parameters.Add("@TIPOPAGO", SqlDbType.VarChar)
            oParam.Value = sTipoPago
            xRespuesta = dbnegocio.sql_SeleccionRegistrosXMLExplicit(cmd, nError, sError, False)
            If nError = 0 Then
                Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "Ok")
                dbnegocio.closeConnection()
                dbnegocio = Nothing
            Else
                Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "Error =" & sError)
                dbnegocio.closeConnection()
                dbnegocio = Nothing
                ' sError is escaped with SecurityElement.Escape so characters such as < or & in
                ' the database message cannot break the XML being loaded.
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "Error :" & ex.Message)
            ' The Nothing check covers the case where the connection was already closed and
            ' released in the branches above before the exception.
            If Not dbnegocio Is Nothing Then dbnegocio.closeConnection()
            xRespuesta.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>" & ex.Message & " </DESCRIPCION></RESPUESTA>")
        End Try
        Trace.we7Trace.GetInstance.escribir(0, "getAjustesMasivos", "Salio")
        Return xRespuesta
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="proYReintegro"></param>
    ''' <param name="xmlGiro"></param>
    ''' <param name="sUActivo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function procesarProyReintegro(ByVal proYReintegro As PrisaDex.ProyReintegro, ByVal xmlGiro As String, Optional ByVal sUActivo As String = "", Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing, Optional ByVal sTipoPrincipal As String = "CXC") As XmlDocument
        ' oPrestamoObj is loaded only for TIPO "2" with at least one detail. It selects the path:
        ' with it, the product's TrxsPPal gives the diary transaction id and the object's
        ' procesarReintegro runs; without it, the fixed id "0099" and getDetalleTRX are used
        ' instead.
        Dim oPrestamoObj As RenveRex.PRSTSM
        Dim oReintegrosDetalle As New PrisaDex.ProyReintegrosDetalle
        Dim xRespuesta As New XmlDocument
        Dim sIdTrx As String
        Dim sProducto As String
        Dim xDocXML As XmlDocument = New XmlDocument()
        ' True means this call created the transaction and must commit or roll it back and close
        ' the connection; when a caller passes oCmdEjecutar it becomes False and the caller keeps
        ' control.
        Dim bCerrarTrans As Boolean = True
        Dim bRealizoDesPrestamo As Boolean = False
        Dim idDetLiq As String = CStr(0)
        Dim dbnegocio As New GSQL(gsConexion)
        Dim oParam As New SqlClient.SqlParameter
        ' The key "REINTEGRO" is used three ways: to find the TRX in TrxsPPal, to pick the TRX
        ' element in the accounting definition and to read the process matrix.
        Dim sTrxComentarioDef As String = "REINTEGRO"
        Dim xmlProDef As New XmlDocument
        Dim xmlTrxRepPrin As XmlDocument
        Dim xmlTrxRepDetail As New XmlDocument
        Dim xmlTrxDocumento As New XmlDocument
        Dim xmlGiroDoc As New XmlDocument
        Dim doc As New XmlDocument
        Dim xmlNodoDatosGirosPrestamo As XmlNode
        Dim xmlSerializado As XmlSerializer
        Dim stsTmpRes As String = String.Empty
        Dim xDetalleTrx As New XmlDocument
        Dim objGlobales As Globales = Globales.GetInstance()
        Dim nIdTrxGeneral As Long
        Dim nIdTrx As String
        Dim sIdCxc As String
        Dim sDocOriginal As String
        Dim sComentarioFinal As String
        Dim nIdTrxTemp As String
        Dim xDocDatosProductos As New XmlDocument

        'Creo transaccion
        If oCmdEjecutar Is Nothing Then
            'inicio transaccion
            oCmdEjecutar = dbnegocio.crearTransaccion(nIdTrxGeneral, nIdTrx)
            ' If no transaction can be opened, the connection is closed and Nothing is returned
            ' instead of a RESPUESTA document.
            If oCmdEjecutar Is Nothing Then
                dbnegocio.closeConnection()
                Return Nothing
            End If
        Else
            bCerrarTrans = False
        End If
        xmlTrxRepPrin = New XmlDocument

        'Genero detalle credito como parametros para procesar transacciones
        Select Case proYReintegro.TIPO.ToString()
            ' TIPO "1" uses fixed transaction type "12" and takes the document and comment from
            ' the project's third party fields.
            Case "1"
                sIdTrx = "12"
                sIdCxc = proYReintegro.TDOCTERCERO
                sDocOriginal = proYReintegro.NDOCTERCERO
                sComentarioFinal = proYReintegro.DESCRIPCION
            ' TIPO "2" reads only the first detail. With an empty Detail list oPrestamoObj stays
            ' Nothing, and processing continues on the "0099" path.
            Case "2"
                sIdCxc = String.Empty
                sDocOriginal = String.Empty
                sComentarioFinal = String.Empty
                If Not proYReintegro.Detalle Is Nothing AndAlso proYReintegro.Detalle.Count > 0 Then
                    oReintegrosDetalle = proYReintegro.Detalle(0)
                    oPrestamoObj = get_OPrestamo(oReintegrosDetalle.IdPrestamo.ToString(), "1")
                    If oPrestamoObj Is Nothing Then
                        ' The owned transaction is rolled back before throwing, so no partial
                        ' diary work stays open.
                        deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)
                        Throw New Exception("Error al traer prestamo")
                    End If
                    sIdTrx = oPrestamoObj.IdPrestamo
                    sIdCxc = oPrestamoObj.TDoc
                    sDocOriginal = oPrestamoObj.NDoc
                    sComentarioFinal = oPrestamoObj.Descripcion
                End If
        End Select

        If Not oPrestamoObj Is Nothing Then
            ' The product row read here carries both TrxsPPal (main transaction ids) and Trxs
            ' (accounting definitions), and both are used further down.
            xDocDatosProductos = empresa_DProductosxFondo(oPrestamoObj.Producto)
        End If

        ' For example, TrxsPPal holding <TRX TRX="REINTEGRO" IDTRX=" 0123 "/> yields nIdTrxTemp
        ' "0123" after Trim.
        If Not oPrestamoObj Is Nothing AndAlso Not oPrestamoObj.Producto Is Nothing Then
            ' consultar idtrx principal
            xmlTrxRepPrin.LoadXml(xDocDatosProductos.SelectSingleNode("/RESPUESTA/row/TrxsPPal").InnerXml)
            ' A missing REINTEGRO entry and an entry without an IDTRX attribute are checked
            ' separately, so each returns ERROR 999 with its own description after the rollback.
            If xmlTrxRepPrin.SelectSingleNode("//TRX[@TRX='" & sTrxComentarioDef.Trim().ToUpper() & "']") Is Nothing Then
                xRespuesta = New XmlDocument
                xRespuesta.LoadXml("<RESPUESTA> <ERROR>999</ERROR> <DESCRIPCION>Error: No existe transaccion principal configurada en TrxsPPal</DESCRIPCION> </RESPUESTA>")
                deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)

                ' Assigning to the function name and then calling Exit Function returns this
                ' document.
                procesarProyReintegro = xRespuesta
                Exit Function
            End If

            If xmlTrxRepPrin.SelectSingleNode("//TRX[@TRX='" & sTrxComentarioDef.Trim().ToUpper() & "' and @IDTRX]") Is Nothing Then
                xRespuesta.LoadXml("<RESPUESTA> <ERROR>999</ERROR> <DESCRIPCION>Error: No existe IDTRX configurado en TrxsPPal</DESCRIPCION> </RESPUESTA>")
                deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)

                procesarProyReintegro = xRespuesta
                Exit Function
            End If

            nIdTrxTemp = xmlTrxRepPrin.SelectSingleNode("//TRX[@TRX='" & sTrxComentarioDef.Trim().ToUpper() & "']").Attributes.GetNamedItem("IDTRX").Value.Trim()

        Else
            ' With no loan object or product, the diary entry uses the fixed transaction id
            ' "0099".
            nIdTrxTemp = "0099"
        End If

        'crear registro en el diario de transacciones
        xDocXML = crearTransaccionDiario(nIdTrxTemp, proYReintegro.VALOR, sIdCxc & "-" & sDocOriginal, "Procesar " & proYReintegro.DESCRIPCION, sIdTrx, String.Empty, String.Empty, oCmdEjecutar, "P", "0", "0", "", sUActivo.Split("-"c)(0), sUActivo.Split("-"c)(1), "", "", "")
        ' Without an IdDiario attribute the diary entry counts as failed; the transaction is
        ' undone and an exception is thrown instead of returning XML.
        If xDocXML.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
            deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)
            Throw New Exception("Error al crear la transaccion principal de la venta")
        End If
        ' From here sIdCxc holds the new diary id. It is passed to procesarReintegro,
        ' AplicarContabilidadTotal and cambiarEstado, and returned in IDDIARIO.
        sIdCxc = xDocXML.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
        ' A numeric IdPrestamo with a loaded object sends the refund to the loan; otherwise the
        ' accounting definition is read from TRXDefinicion of the "0099" or product transaction.
        If IsNumeric(oReintegrosDetalle.IdPrestamo) Then
            If Not oPrestamoObj Is Nothing Then
                bRealizoDesPrestamo = True
                ' The flag is set before the call so the block below checks the loan result.
                xRespuesta = oPrestamoObj.procesarReintegro(proYReintegro, oCmdEjecutar, sIdCxc, nIdTrxGeneral, sTipoPrincipal)
                ' A nonzero ERROR returns the loan's own response right away after the rollback.
                If Not xRespuesta.SelectSingleNode("RESPUESTA/ERROR") Is Nothing AndAlso xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText <> "0" Then
                    deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)
                    procesarProyReintegro = xRespuesta
                    Exit Function
                End If
            End If
        Else
            xmlProDef = New XmlDocument
            xDetalleTrx = getDetalleTRX(nIdTrxTemp)
            xmlProDef.LoadXml(xDetalleTrx.SelectSingleNode("/RESPUESTA/row/@TRXDefinicion").InnerText)
        End If
        If bRealizoDesPrestamo Then
            ' On success the flag is cleared on purpose, so the accounting block below still runs,
            ' now with the product's Trxs definitions loaded into xmlProDef.
            If Not xRespuesta.SelectSingleNode("RESPUESTA/ERROR") Is Nothing AndAlso xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText = 0 Then
                bRealizoDesPrestamo = False
                sProducto = oPrestamoObj.Producto
                Dim oTrxCxC As XmlNode = xDocDatosProductos.SelectSingleNode("/RESPUESTA/row")
                xmlProDef.LoadXml(oTrxCxC.Attributes("Trxs").InnerText)
            Else
                ' The nonzero case already returned above, so this branch is reached when the loan
                ' response has no ERROR node. The flag stays True, the accounting block is skipped
                ' and ERROR 0001 is returned.
                deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0001</ERROR><DESCRIPCION>ERROR EN PROCESAR REINTEGRO PRESTAMO</DESCRIPCION></RESPUESTA>")
            End If
        End If
        If bRealizoDesPrestamo = False Then 'sino realizo el prestamo se asume que se va a realizar reintegro de cxc 
            'Creacion del detalle del reintegro
            xmlSerializado = New XmlSerializer(GetType(PrisaDex.ProyReintegro))
            Dim stream As New MemoryStream()

            Try
                xmlSerializado.Serialize(stream, proYReintegro)
                stream.Flush()
                stream.Seek(0, SeekOrigin.Begin)
                xmlTrxDocumento.Load(stream)

            Finally

                If Not stream Is Nothing Then
                    CType(stream, IDisposable).Dispose()
                End If

            End Try
            ' Reloading from DocumentElement.OuterXml drops the XML declaration written by the
            ' serializer.
            xmlTrxDocumento.LoadXml(xmlTrxDocumento.DocumentElement.OuterXml)
            ' These two statements strip the xmlns:xsd and xmlns:xsi declarations that
            ' XmlSerializer adds to the root element.
            xmlTrxDocumento.SelectSingleNode("ProyReintegro").Attributes.Remove(xmlTrxDocumento.SelectSingleNode("ProyReintegro").Attributes.Remove(xmlTrxDocumento.SelectSingleNode("ProyReintegro").Attributes("xmlns:xsd")))
            xmlTrxDocumento.SelectSingleNode("ProyReintegro").Attributes.Remove(xmlTrxDocumento.SelectSingleNode("ProyReintegro").Attributes.Remove(xmlTrxDocumento.SelectSingleNode("ProyReintegro").Attributes("xmlns:xsi")))
            ' This builds the input document for accounting, for example
            ' <REINTEGRO><VALOR>100</VALOR><CREDITO>…</CREDITO><TIPO>…</TIPO><RETENCION>…</RETENCION><GIRO><CUENTA
            ' …/></GIRO></REINTEGRO>, where every child after VALOR is optional.
            stsTmpRes = "<REINTEGRO>"
            stsTmpRes &= "<VALOR>" & proYReintegro.VALOR & "</VALOR>"
            'Extra
            If Not proYReintegro.Detalle Is Nothing AndAlso proYReintegro.Detalle.Count > 0 Then
                oReintegrosDetalle = proYReintegro.Detalle(0)
                ' The loan is fetched again from the first detail so CREDITO uses its Ctivo; a
                ' failed fetch undoes the transaction and throws.
                oPrestamoObj = get_OPrestamo(oReintegrosDetalle.IdPrestamo.ToString(), "1")
                If oPrestamoObj Is Nothing Then
                    deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)
                    Throw New Exception("Error al traer prestamo")
                End If
                sIdTrx = oPrestamoObj.IdPrestamo
                stsTmpRes &= "<CREDITO>" & oPrestamoObj.Ctivo & "</CREDITO>"
                stsTmpRes &= "<TIPO>" & oReintegrosDetalle.Tipo & "</TIPO>"
            End If
            ' An empty or Nothing xmlGiro leaves out GIRO entirely; giro XML with no CUENTA nodes
            ' still yields an empty <GIRO></GIRO>.
            If Not xmlGiro Is Nothing AndAlso xmlGiro.Trim() <> String.Empty Then
                xmlGiroDoc.LoadXml(xmlGiro)
                If Not xmlGiroDoc.SelectSingleNode("RESPUESTA/GENERALES") Is Nothing AndAlso Not xmlGiroDoc.SelectSingleNode("RESPUESTA/GENERALES").Attributes("RETENCION") Is Nothing Then
                    stsTmpRes &= "<RETENCION>" & xmlGiroDoc.SelectSingleNode("RESPUESTA/GENERALES").Attributes("RETENCION").Value & "</RETENCION>"
                End If
                stsTmpRes &= "<GIRO>"
                For Each xmlNodoDatosGirosPrestamo In xmlGiroDoc.SelectNodes("RESPUESTA/CUENTA")
                    stsTmpRes &= xmlNodoDatosGirosPrestamo.OuterXml
                Next
                stsTmpRes &= "</GIRO>"
            End If
            stsTmpRes &= "</REINTEGRO>"
            doc.LoadXml(stsTmpRes)
            'END Extra

            If Not xmlProDef.SelectSingleNode("/TRXS/TRX[@TRX='" & sTrxComentarioDef.Trim.ToUpper & "' ]") Is Nothing Then

                ' xmlProDef is narrowed to the single REINTEGRO TRX element, so accounting sees
                ' only that definition.
                xmlProDef.LoadXml(xmlProDef.SelectSingleNode("/TRXS/TRX[@TRX='" & sTrxComentarioDef.Trim.ToUpper & "']").OuterXml)

                ' Afterwards nIdTrxGeneral equal to 0 is treated as success; any other value takes
                ' the rollback branch with ERROR 0002.
                doc = AplicarContabilidadTotal(xmlProDef, sTrxComentarioDef, doc, oCmdEjecutar, nIdTrxGeneral, proYReintegro.VALOR, proYReintegro.DESCRIPCION.Trim, "0", String.Empty, String.Empty, sIdCxc, "12", proYReintegro.TDOCTERCERO & "-" & proYReintegro.NDOCTERCERO)

                If nIdTrxGeneral = 0 Then

                    Dim oRNProceso As New RNProceso
                    Dim docReturn1 As New XmlDocument
                    Dim iResultCambioEstado As Integer

                    ' The current state is saved as the previous state, and that previous
                    ' SubEstado is the key for the matrix lookup.
                    proYReintegro.EstadoA = proYReintegro.Estado
                    proYReintegro.SubEstadoA = proYReintegro.SubEstado

                    docReturn1 = New XmlDocument
                    docReturn1 = empresa_ProcesosV2(sTrxComentarioDef) 'aqui se entrega la matrizprocesos en un xml  

                    Try
                        ' For example, SubEstadoA "3" selects SUBESTADO[@SubEstadoOri='3']/DESTINO
                        ' and takes its SubEstadoDes, EstDestino and EstadoGeneral. An empty
                        ' matrix leaves the state unchanged; a missing node throws and lands in
                        ' the Catch.
                        If docReturn1.InnerXml <> "" Then
                            ' anterior y el subestado con el que llega.  luego se asignan para que actualice.
                            proYReintegro.SubEstado = docReturn1.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & proYReintegro.SubEstadoA & "']/DESTINO").Attributes.GetNamedItem("SubEstadoDes").Value
                            proYReintegro.Estado = docReturn1.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & proYReintegro.SubEstadoA & "']/DESTINO").Attributes.GetNamedItem("EstDestino").Value
                            proYReintegro.EstadoGeneral = docReturn1.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & proYReintegro.SubEstadoA & "']/DESTINO").Attributes.GetNamedItem("EstadoGeneral").Value
                        End If
                    Catch ex As Exception
                        ' Some state fields may already hold destination values when a later
                        ' lookup fails, so the message can show a mix of old and new state.
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0005</ERROR><DESCRIPCION>No hay configuración en la matriz de proceso de Reintegro para el Estado : " & proYReintegro.Estado & " Subestado :" & proYReintegro.SubEstado & "</DESCRIPCION></RESPUESTA>")
                        deshacerReintegro(bCerrarTrans, oCmdEjecutar, dbnegocio)
                        Return xRespuesta
                    End Try

                    ' The state change is recorded on the same command and transaction, with the
                    ' refund id followed by "*" and the diary id sIdCxc.
                    iResultCambioEstado = oRNProceso.cambiarEstado(Idkatios, "REINTEGRO", proYReintegro.IdReintegro & "*", proYReintegro.Estado, proYReintegro.SubEstado, proYReintegro.EstadoA, proYReintegro.SubEstadoA, proYReintegro.EstadoGeneral, sUActivo.Split("-"c)(0), sUActivo.Split("-"c)(1), sIdCxc, True, False, False, "", "", oCmdEjecutar, "")

                    ' The refund row is saved with its new state inside the same transaction,
                    ' before the commit below.
                    updProyReintegros(proYReintegro, oCmdEjecutar)

                    ' A commit happens only when FRNCmd is Nothing, a transaction exists and this
                    ' call owns it. When a caller passed the command, the success XML is still
                    ' built but committing is left to the caller.
                    If FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                        If bCerrarTrans = True Then
                            oCmdEjecutar.Transaction.Commit()
                            dbnegocio.closeConnection()
                        End If
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>PROCESAMIENTO EXITOSO</DESCRIPCION><IDDIARIO>" & sIdCxc & "</IDDIARIO></RESPUESTA>")
                    End If

                Else
                    ' An accounting failure rolls back the owned transaction, which also discards
                    ' the diary entry created above.
                    If FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                        If bCerrarTrans = True Then
                            oCmdEjecutar.Transaction.Rollback()
                            dbnegocio.closeConnection()
                        End If
                        xRespuesta.LoadXml("<RESPUESTA><ERROR>0002</ERROR><DESCRIPCION>ERROR EN APLICAR CONTABILIDAD</DESCRIPCION></RESPUESTA>")

                    End If
                End If
            Else
                ' When the definition has no REINTEGRO TRX, the diary entry and any loan work are
                ' committed with no accounting and no state change.
                If FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                    If bCerrarTrans = True Then
                        oCmdEjecutar.Transaction.Commit()
                        dbnegocio.closeConnection()
                    End If
                    xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>PROCESAMIENTO EXITOSO</DESCRIPCION><IDDIARIO>" & sIdCxc & "</IDDIARIO></RESPUESTA>")
                End If

            End If

        End If
        procesarProyReintegro = xRespuesta
    End Function


    ''' <summary>
    ''' oProceso must be supplied: its TDoc and NDoc go into every diary entry and its Avance is
    ''' updated. If it is Nothing, the header step throws and is rolled back.
    ''' </summary>
    Public Function procesarEndosos(ByVal xMigracion As String, Optional ByVal oProceso As PrisaDex.ProcesosEA = Nothing) As XmlDocument
        Dim proyEndoso As PrisaDex.ProyEndoso
        Dim thisCredeudoCMD As PRSTSM
        Dim oProductoXml As XmlDocument
        Dim xDoc As XmlDocument
        Dim cmdEjecutar As SqlClient.SqlCommand
        Dim idDiario As String
        Dim rta As New XmlDocument
        Dim idTrxTemp As String
        Dim txtCreditosFallidos As String
        Dim ssql As GSQL
        Dim oParam As SqlClient.SqlParameter
        Dim nIdTrxGeneral As Long
        Dim nIdTrx As String
        Dim docEndoso As XmlDocument
        Dim bhayerror As Boolean

        proyEndoso = New PrisaDex.ProyEndoso
        xDoc = New XmlDocument
        ssql = New GSQL(gsConexion)
        Dim objGlobales As Globales = Globales.GetInstance()
        oParam = New SqlClient.SqlParameter
        ' This transaction covers only the header diary entry; the per-credit work below runs
        ' outside it.
        cmdEjecutar = ssql.crearTransaccion(nIdTrxGeneral, nIdTrx)
        bhayerror = False
        Dim cantcreditos As Decimal
        Dim creditosprocesados As Decimal
        cantcreditos = 0
        creditosprocesados = 0

        If cmdEjecutar Is Nothing Then
            ssql.closeConnection()
            Return Nothing
        End If
        Try
            proyEndoso = get_ProYEndoso(xMigracion, 0, -1.0)

            ' The header entry uses transaction "0151" with value 0, and its IdDiario is passed to
            ' each credit entry.
            xDoc = crearTransaccionDiario("0151", 0.0, proyEndoso.TDoc & "-" & proyEndoso.NDoc, proyEndoso.Descripcion, "12", String.Empty, String.Empty, cmdEjecutar, "P", "0", "0", "", oProceso.TDoc, oProceso.NDoc, "", "", "")
            cantcreditos = proyEndoso.Detalle.Count
            If xDoc.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion principal de la venta")
            End If
        Catch
            ' Any failure in loading or creating the header rolls back, closes the connection and
            ' rethrows the original exception with Throw.
            cmdEjecutar.Transaction.Rollback()
            ssql.closeConnection()
            Throw
        End Try

        idDiario = xDoc.SelectSingleNode("//TRANSACCION/@IdDiario").Value
        ' The header is committed before the loop, so it stays even if a later credit fails or a
        ' configuration error throws out of the loop.
        cmdEjecutar.Transaction.Commit()
        ssql.closeConnection()

        For Each detalle In proyEndoso.Detalle

            thisCredeudoCMD = get_OPrestamoObj(detalle.IdPrestamo, "")
            oProductoXml = New XmlDocument
            xDoc = New XmlDocument
            oProductoXml = empresa_DProductosxFondo(thisCredeudoCMD.Producto)
            Dim stsFilaProY As XmlNode = oProductoXml.SelectSingleNode("/RESPUESTA/row")
            xDoc.LoadXml(stsFilaProY.SelectSingleNode("//TrxsPPal").InnerXml)
            docEndoso = New XmlDocument
            ' Missing ENDOSO configuration throws and stops the loop; credits already endorsed in
            ' earlier iterations are not reversed.
            If xDoc.SelectSingleNode("//TRX[@TRX='ENDOSO']") Is Nothing Then
                Trace.we7Trace.GetInstance.escribir(1, "Falta configuración de trxsppal Producto: ", thisCredeudoCMD.Producto)
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If

            If xDoc.SelectSingleNode("//TRX[@TRX='ENDOSO' and @IDTRX]") Is Nothing Then
                Trace.we7Trace.GetInstance.escribir(1, "Falta configuración de trxsppal no tiene idtrx Producto: ", thisCredeudoCMD.Producto)
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            idTrxTemp = xDoc.SelectSingleNode("//TRX[@TRX='ENDOSO']").Attributes.GetNamedItem("IDTRX").Value.Trim()
            If idTrxTemp.Trim.Equals(String.Empty) Then
                Trace.we7Trace.GetInstance.escribir(1, "Falta configuración de trxsppal, idtrx esta en vacio Producto: ", thisCredeudoCMD.Producto)
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If
            ' Each credit gets its own "H" entry for CapitalInicial with type "6901", the header
            ' idDiario, and Nothing in place of a command.
            docEndoso = crearTransaccionDiario(idTrxTemp, thisCredeudoCMD.CapitalInicial, thisCredeudoCMD.TDoc.Trim & "-" & thisCredeudoCMD.NDoc.Trim, proyEndoso.Descripcion & " del " & thisCredeudoCMD.Descripcion, "6901", String.Empty, String.Empty, Nothing, "H", idDiario, "0", "", oProceso.TDoc, oProceso.NDoc, "", "", "")
            If docEndoso.SelectSingleNode("//ERROR").InnerText <> "0" Then
                'error al crear la transaccion
                Trace.we7Trace.GetInstance.escribir(1, "Error en crear registro en el diario ", thisCredeudoCMD.IdPrestamo)
                Throw New Exception("Error creando transaccion en el diario")
            End If
            If docEndoso.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                'error al crear la transaccion
                Trace.we7Trace.GetInstance.escribir(1, "Error en crear registro en el diario ", thisCredeudoCMD.IdPrestamo)
                Throw New Exception("Error al crear la transaccion")
            End If
            Dim ids As String = docEndoso.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText

            rta = New XmlDocument
            rta = thisCredeudoCMD.endosarPRSMTS(proyEndoso, gsConexion, ids)

            ' A failed credit is added to the failure list and the loop continues. Each success
            ' raises Avance, for example 3 of 4 credits gives (3 / 4) * 100 = 75, so Avance ends
            ' below 100 whenever any credit fails.
            If rta.SelectSingleNode("RESPUESTA/ERROR").InnerText <> 0 Then
                txtCreditosFallidos &= " " & thisCredeudoCMD.Ctivo
                Trace.we7Trace.GetInstance.escribir(1, "ERROR EN ENDOSO CREDITO " & thisCredeudoCMD.Ctivo, rta.SelectSingleNode("RESPUESTA/DESCRIPCION").InnerText)
                bhayerror = True
            Else
                creditosprocesados += 1
                oProceso.Avance = ((creditosprocesados / cantcreditos) * 100)
                updateProceso(oProceso)
            End If
        Next

        ' Any failure returns ERROR 1 listing the failed Ctivo values and skips the state change
        ' entirely.
        If bhayerror Then

            rta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>ERROR EN LOS SIGUIENTES CREDITOS" & txtCreditosFallidos & "</DESCRIPCION></RESPUESTA>")
        Else
            Dim docCambioEstado As New XmlDocument
            Dim docTemp As New XmlDocument
            ' The project's current process row supplies the previous state: its SubEstado becomes
            ' EstadoA and its Estado becomes EstadoPA. A missing SubEstado returns ERROR 1004.
            docCambioEstado = get_TprocesosxPrestamo(CType(proyEndoso, PrisaDex.Proyecto).Ctivo, "ENDOSO")

            If Not docCambioEstado.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado") Is Nothing Then
                CType(proyEndoso, PrisaDex.Proyecto).EstadoA = docCambioEstado.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
            Else
                docTemp.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado del endoso</DESCRIPCION></RESPUESTA>")
                Return docTemp
            End If
            If Not docCambioEstado.SelectSingleNode("/RESPUESTA/TProcesos/@Estado") Is Nothing Then
                CType(proyEndoso, PrisaDex.Proyecto).EstadoPA = docCambioEstado.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
            End If
            Dim docEstadosProy As New XmlDocument

            docEstadosProy = empresa_ProcesosV2("ENDOSO") 'aqui se entrega la matrizprocesos en un xml  

            ' Unlike the refund matrix lookup, only a DESTINO with Accion='PRO' is accepted. Its
            ' SubEstadoDes becomes Estado and its EstDestino becomes EstadoP.
            If docEstadosProy.InnerXml = "" OrElse docEstadosProy.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & CType(proyEndoso, PrisaDex.Proyecto).EstadoA & "']/DESTINO[@Accion='PRO']") Is Nothing Then

                Trace.we7Trace.GetInstance.escribir(1, "Falta configuracion en tmatrizprocesos, no hay estados para ENDOSO ", "")
                docTemp.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>Error en Cambiar estado del endoso</DESCRIPCION></RESPUESTA>")
                Return docTemp
            Else

                CType(proyEndoso, PrisaDex.Proyecto).Estado = docEstadosProy.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & CType(proyEndoso, PrisaDex.Proyecto).EstadoA & "']/DESTINO[@Accion='PRO']").Attributes.GetNamedItem("SubEstadoDes").Value
                CType(proyEndoso, PrisaDex.Proyecto).EstadoP = docEstadosProy.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri='" & CType(proyEndoso, PrisaDex.Proyecto).EstadoA & "']/DESTINO[@Accion='PRO']").Attributes.GetNamedItem("EstDestino").Value
            End If
            Dim xmlFinalEndosos As New XmlDocument

            Dim categoriasc As New XmlDocument
            categoriasc.LoadXml("<CATEGORIAS/>")
            ' The closing administrative step runs for today's date and the current user with an
            ' empty CATEGORIAS list.
            xmlFinalEndosos = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", categoriasc, 0.0, "6901", gsIdKatios, "AEPE", 0D, "0504", CType(proyEndoso, PrisaDex.Proyecto).Ctivo, proyEndoso, "ENDOSO", "", "", "", "")
            ' A nonzero ERROR from that step is returned as is; a Nothing result or one without
            ' ERROR counts as success.
            If Not xmlFinalEndosos Is Nothing AndAlso Not xmlFinalEndosos.SelectSingleNode("RESPUESTA/ERROR") Is Nothing AndAlso xmlFinalEndosos.SelectSingleNode("RESPUESTA/ERROR").InnerText <> "0" Then
                Return xmlFinalEndosos
            End If

            rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        End If

        Return rta
    End Function

    ''' <summary>
    ''' Rolls back and closes only when this call owns the transaction, FRNCmd is Nothing and a
    ''' transaction exists; otherwise it does nothing and the caller keeps control. It builds no
    ''' response, so callers set xRespuesta or throw themselves.
    ''' </summary>
    Private Sub deshacerReintegro(ByVal bCerrarTrans As Boolean, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal dbnegocio As GSQL)
        If bCerrarTrans AndAlso FRNCmd Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
            oCmdEjecutar.Transaction.Rollback()
            dbnegocio.closeConnection()
        End If
    End Sub

End Class
