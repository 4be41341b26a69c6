' Builds payment-project detail lines and hands projects of several kinds to procesarProyecto as
' XML, all inside the partial class FRNKatios. adicionarDetalleFor looks up one credit or every
' credit tied to a document, then calls cargarBulKCopyDetalleProyectoDR once per credit found.
' That method copies header fields from oProyPago into the detail, appends the detail to
' oProyPago.Detalle and adds a 16-value row to a caller-owned DataTable. The project methods load
' a project, serialize it to XML and call procesarProyecto with a fixed type tag; procesarCompra
' first requires validarAjustesCompra to return ERROR 0.
Imports ElraZo.GeneradorXMLQuery
Imports ElraZo.Datos
Imports System.Xml
Imports System.Data.SqlClient
Imports System.IO
Imports PrisaDex
Imports System.Web.Services

Partial Public Class FRNKatios

    ''' <summary>
    ''' Adds payment detail for one entry of a load, either by looking up credits
    ''' (bAplicaValidaciones True) or by taking sIdPrestamoTXT as the amount itself. oProyPago,
    ''' oProyPagoDetalle, sIdPrestamo, dt and nOperaciones are shared with the caller by reference
    ''' and are changed here. dt must already have the 16-column layout that
    ''' cargarBulKCopyDetalleProyectoDR fills.
    ''' </summary>
    Public Sub adicionarDetalleFor(ByVal sTipoAdd As String, ByVal bAplicaPagaduria As Boolean, _
                                   ByRef sIdPrestamo As String, ByRef sIdPrestamoTXT As String, _
                                   ByRef xmlCargueDetalle As XmlDocument, ByRef xmlObjeto As XmlDocument, _
                                   ByRef oProyPago As PrisaDex.ProyPagos, _
                                   ByRef oProyPagoDetalle As PrisaDex.ProYPagoDetalle, _
                                   ByRef nOperaciones As Integer, _
                                   Optional oPago As ListaPago = Nothing, _
                                   Optional bAplicaDoc As Boolean = False, Optional sPagaduriaP As String = Nothing, Optional ByRef dt As System.Data.DataTable = Nothing, Optional ByVal bAplicaValidaciones As Boolean = False)
        ' Holds the result of the most recent cargarBulKCopyDetalleProyectoDR call; it stays False
        ' when no credit is found.
        Dim bExiste As Boolean
        Try
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalleFor", "ENTRO")
            Dim sxml As String = ""
            Dim NodoCredito As XmlNode
            Dim xmlDocumentoCredito As New XmlDocument
            'Agregar Detalle del proyecto de pagos
            Dim vlrTotal As Decimal = 0
            Dim vlrActivo As Decimal = 0

            'defino el xml de historial 
            If bAplicaDoc Then
                sxml = "<RESPUESTA><FECHA>" & oPago._FechaPago & "</FECHA> <VALOR>" & oPago._ValorPago & "</VALOR> <APLICAMORA>" & oPago._AplicaMora & "</APLICAMORA><REFERENCIA>" & System.Security.SecurityElement.Escape(CStr(oPago._Referencia)) & "</REFERENCIA></RESPUESTA>"
            Else
                sxml = "<RESPUESTA/>"
            End If


            Dim sPagaduria As String = String.Empty
            ' When bAplicaPagaduria is False the key ends in a bare dash, for example
            ' "CREPAG-123-".
            If bAplicaPagaduria Then
                sPagaduria = sPagaduriaP
            End If

            ' sTipoAdd "0" looks up one credit with the CREPAG key. Any other value looks up every
            ' credit for a document with the NDOCPAG key. In both keys sIdPrestamoTXT is trimmed,
            ' so " 123 " and "123" give the same key.
            If bAplicaValidaciones Then
                If sTipoAdd.Equals("0") Then 'QUIERE DECIR QUE ES CREDITO 
                    xmlDocumentoCredito = get_PrestamoxPersona(IdKatios, "CREPAG" & "-" & sIdPrestamoTXT.Trim & "-" & sPagaduria)
                Else
                    xmlDocumentoCredito = get_PrestamoxPersona(IdKatios, "NDOCPAG" & "-" & sIdPrestamoTXT.Trim & "-" & sPagaduria)
                End If
                bExiste = False
                If sTipoAdd.Equals("0") Then 'QUIERE DECIR QUE ES CREDITO 
                    ' Only the first Prstms under RESPUESTA is used. Its ValorCuotaTotal and Ctivo
                    ' attributes are converted implicitly to Decimal, so non-numeric text throws
                    ' and is handled by the outer Catch.
                    If xmlDocumentoCredito.SelectNodes("//Prstms").Count > 0 Then
                        If xmlDocumentoCredito.SelectSingleNode("/RESPUESTA/Prstms/@IdPrestamo") Is Nothing Then
                            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalleFor", "No existe el crédito: " & sIdPrestamoTXT & ", por favor Verifique <BR/>")
                        Else
                            sIdPrestamo = xmlDocumentoCredito.SelectSingleNode("/RESPUESTA/Prstms/@IdPrestamo").InnerText
                            vlrTotal = xmlDocumentoCredito.SelectSingleNode("/RESPUESTA/Prstms/@ValorCuotaTotal").InnerText
                            vlrActivo = xmlDocumentoCredito.SelectSingleNode("/RESPUESTA/Prstms/@Ctivo").InnerText
                            bExiste = cargarBulKCopyDetalleProyectoDR(sxml, oProyPagoDetalle, oProyPago, vlrActivo, vlrTotal, sIdPrestamo, dt)
                        End If
                    Else
                        Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalleFor", "No se encuentra el credito asociado a la pagaduria")
                    End If
                Else 'ENTONCES SE ADICIONA POR DOCUMENTO


                    If xmlDocumentoCredito.SelectNodes("//Prstms").Count > 0 Then
                        Dim bPrimerCredito As Boolean = True
                        ' Every Prstms node adds its own detail. bExiste keeps only the last
                        ' node's result, so a later failure hides an earlier success and the
                        ' reverse.
                        For Each NodoCredito In xmlDocumentoCredito.SelectNodes("//Prstms")

                            If NodoCredito.Attributes.GetNamedItem("IdPrestamo") Is Nothing Then
                                Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalleFor", "No existen creditos para el documento: " & sIdPrestamoTXT & ", por favor Verifique")
                            Else
                                sIdPrestamo = NodoCredito.Attributes.GetNamedItem("IdPrestamo").Value
                                vlrTotal = NodoCredito.Attributes.GetNamedItem("ValorCuotaTotal").Value
                                vlrActivo = NodoCredito.Attributes.GetNamedItem("Ctivo").Value
                                ' From the second credit on, a new detail object is used. Only the
                                ' status and its description carry over;
                                ' cargarBulKCopyDetalleProyectoDR sets the remaining fields for
                                ' each credit.
                                If Not bPrimerCredito Then
                                    Dim oDetalleAnterior As PrisaDex.ProYPagoDetalle = oProyPagoDetalle
                                    oProyPagoDetalle = New PrisaDex.ProYPagoDetalle
                                    oProyPagoDetalle.StatusDetalle = oDetalleAnterior.StatusDetalle
                                    oProyPagoDetalle.DescripcionStatus = oDetalleAnterior.DescripcionStatus
                                End If
                                bPrimerCredito = False
                                bExiste = cargarBulKCopyDetalleProyectoDR(sxml, oProyPagoDetalle, oProyPago, vlrActivo, vlrTotal, sIdPrestamo, dt)
                            End If
                        Next
                    Else
                        Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalleFor", "No se encuentra el credito asociado a la persona")
                    End If

                End If
            Else
                ' Without validations there is no credit lookup: the loan id becomes "0", Valor
                ' becomes 0, and the trimmed text is converted to Decimal as the amount, for
                ' example " 4500 " gives 4500 and a Memo of "PAGO 4500".
                sIdPrestamo = 0
                vlrTotal = Nothing
                vlrActivo = CDec(sIdPrestamoTXT.Trim)
                bExiste = cargarBulKCopyDetalleProyectoDR(sxml, oProyPagoDetalle, oProyPago, vlrActivo, vlrTotal, sIdPrestamo, dt)
            End If
            ' nOperaciones rises by at most one per call, even when the document path added
            ' several credits.
            If bExiste Then
                nOperaciones += 1
            End If
        Catch ex As Exception
            ' Any exception is logged and ends the call early. nOperaciones is then left unchanged
            ' and the closing SALIO trace is skipped.
            Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalleFor", "El No. del Crédito no existe. Por favor verifique Mensaje = " & ex.Message)
            Exit Sub
        End Try
        Trace.we7Trace.GetInstance.escribir(0, "adicionarDetalleFor", "SALIO")
    End Sub

    ''' <summary>
    ''' Fills oProyPagoDetalle from the header oProyPago, the loan id, the quota value and the
    ''' history XML, then records it twice: in oProyPago.Detalle and as a row of the caller's dt.
    ''' Nothing is written to the database here. Returns False when any step throws, after logging
    ''' the error.
    ''' </summary>
    Public Function cargarBulKCopyDetalleProyectoDR(ByVal sParametros As String, _
                                            ByRef oProyPagoDetalle As PrisaDex.ProYPagoDetalle, _
                                            ByRef oProyPago As PrisaDex.ProyPagos, _
                                            ByVal dCtivo As Decimal, ByVal dValorCuotaTotal As Decimal, _
                                            ByVal sIdPrestamo As String, ByRef dt As System.Data.DataTable) As Boolean

        Dim resp As Boolean = True
        Trace.we7Trace.GetInstance.escribir(0, "cargarBulKCopyDetalleProyecto", "Inicio BulkCopy Crédito =" & dCtivo)
        Try
            Dim xmltempTx As XmlDocument = New XmlDocument
            ' sParametros must be well-formed XML with a RESPUESTA root, otherwise LoadXml throws
            ' and the result is False.
            xmltempTx.LoadXml(sParametros)

            oProyPagoDetalle.IdPrestamo = sIdPrestamo
            oProyPagoDetalle.Ctivo = oProyPago.Ctivo
            oProyPagoDetalle.CodCtivo = oProyPago.CodCtivo
            oProyPagoDetalle.Proyecto = oProyPago.Proyecto
            oProyPagoDetalle.Valor = dValorCuotaTotal
            oProyPagoDetalle.CantidadTitulos = 0 'Solo para alguno punto
            oProyPagoDetalle.XMLTrx = String.Empty
            oProyPagoDetalle.FPago = CDate(xmltempTx.SelectSingleNode("/RESPUESTA/FECHA").InnerText)
            oProyPagoDetalle.ValorPago = xmltempTx.SelectSingleNode("/RESPUESTA/VALOR").InnerText
            ' dCtivo only shapes the memo and the trace text, for example 4500 gives "PAGO 4500".
            ' The detail's Ctivo field comes from the header instead.
            oProyPagoDetalle.Memo = "PAGO " & CStr(dCtivo)
            oProyPagoDetalle.AplicaMora = xmltempTx.SelectSingleNode("/RESPUESTA/APLICAMORA").InnerText
            oProyPagoDetalle.Referencia = xmltempTx.SelectSingleNode("/RESPUESTA/REFERENCIA").InnerText

            ' The detail is added to the list before the row is added to dt. If the row add
            ' throws, the method returns False but the detail stays in oProyPago.Detalle.
            oProyPago.Detalle.Add(oProyPagoDetalle)

            ' The values are positional and must match dt's column order: IdKatios, Ctivo,
            ' CodCtivo, IdPrestamo, Valor, XMLTrx, Proyecto, CantidadTitulos, FPago, ValorPago,
            ' Memo, AplicaMora, StatusDetalle, DescripcionStatus, IdDiario (left empty) and
            ' Referencia.
            dt.Rows.Add(oProyPago.IdKatios, oProyPagoDetalle.Ctivo, oProyPagoDetalle.CodCtivo, _
                 oProyPagoDetalle.IdPrestamo, oProyPagoDetalle.Valor, oProyPagoDetalle.XMLTrx, _
                 oProyPagoDetalle.Proyecto, oProyPagoDetalle.CantidadTitulos, oProyPagoDetalle.FPago, _
                 oProyPagoDetalle.ValorPago, oProyPagoDetalle.Memo, oProyPagoDetalle.AplicaMora, _
                 oProyPagoDetalle.StatusDetalle, oProyPagoDetalle.DescripcionStatus, Nothing, oProyPagoDetalle.Referencia)
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "cargarBulKCopyDetalleProyecto", "Error al agregar Crédito = " & dCtivo & " Mensaje = " & ex.Message)
            resp = False
        End Try
        Trace.we7Trace.GetInstance.escribir(0, "cargarBulKCopyDetalleProyecto", "Fin BulkCopy Crédito =" & dCtivo)
        Return resp
    End Function

    ''' <summary>
    ''' Same detail filling as cargarBulKCopyDetalleProyectoDR, but it writes the single row to the
    ''' database at once through the caller's SqlBulkCopy. That makes one server write per detail.
    ''' The connection and any transaction belong to whoever created copy.
    ''' </summary>
    Public Function cargarBulKCopyDetalleProyecto(ByVal sParametros As String, _
                                           ByRef oProyPagoDetalle As PrisaDex.ProYPagoDetalle, _
                                           ByRef oProyPago As PrisaDex.ProyPagos, _
                                           ByVal dCtivo As Decimal, ByVal dValorCuotaTotal As Decimal, _
                                           ByVal sIdPrestamo As String, ByVal copy As SqlBulkCopy) As Boolean

        Dim resp As Boolean = True
        Trace.we7Trace.GetInstance.escribir(0, "cargarBulKCopyDetalleProyecto", "Inicio BulkCopy Crédito =" & dCtivo)
        Try
            Dim xmltempTx As XmlDocument = New XmlDocument
            xmltempTx.LoadXml(sParametros)
            ' A new one-row table is built on every call, so nothing carries over between details.
            Dim dt As DataTable = New DataTable

            oProyPagoDetalle.IdPrestamo = sIdPrestamo
            oProyPagoDetalle.Ctivo = oProyPago.Ctivo
            oProyPagoDetalle.CodCtivo = oProyPago.CodCtivo
            oProyPagoDetalle.Proyecto = oProyPago.Proyecto
            oProyPagoDetalle.Valor = dValorCuotaTotal
            oProyPagoDetalle.CantidadTitulos = 0 'Solo para alguno punto
            oProyPagoDetalle.XMLTrx = String.Empty
            oProyPagoDetalle.FPago = CDate(xmltempTx.SelectSingleNode("/RESPUESTA/FECHA").InnerText)
            oProyPagoDetalle.ValorPago = xmltempTx.SelectSingleNode("/RESPUESTA/VALOR").InnerText
            oProyPagoDetalle.Memo = "PAGO " & CStr(dCtivo)
            oProyPagoDetalle.AplicaMora = xmltempTx.SelectSingleNode("/RESPUESTA/APLICAMORA").InnerText
            oProyPagoDetalle.Referencia = xmltempTx.SelectSingleNode("/RESPUESTA/REFERENCIA").InnerText

            oProyPago.Detalle.Add(oProyPagoDetalle)

            ' Column types drive the conversion of each row value. For example, IdPrestamo and
            ' CodCtivo are Decimal, so a non-numeric loan id makes Rows.Add throw and the method
            ' return False.
            dt.Columns.AddRange( _
                                         New DataColumn(15) {New DataColumn("IdKatios", GetType(String)), _
                                             New DataColumn("Ctivo", GetType(String)), _
                                             New DataColumn("CodCtivo", GetType(Decimal)), _
                                             New DataColumn("IdPrestamo", GetType(Decimal)), _
                                             New DataColumn("Valor", GetType(Decimal)), _
                                             New DataColumn("XMLTrx", GetType(String)), _
                                             New DataColumn("Proyecto", GetType(String)), _
                                             New DataColumn("CantidadTitulos", GetType(Integer)), _
                                             New DataColumn("FPago", GetType(Date)), _
                                             New DataColumn("ValorPago", GetType(Decimal)), _
                                             New DataColumn("Memo", GetType(String)), _
                                             New DataColumn("AplicaMora", GetType(String)), _
                                             New DataColumn("StatusDetalle", GetType(Integer)), _
                                             New DataColumn("DescripcionStatus", GetType(String)), _
                                             New DataColumn("IdDiario", GetType(Decimal)), _
                                             New DataColumn("Referencia", GetType(String))})

            dt.Rows.Add(oProyPago.IdKatios, oProyPagoDetalle.Ctivo, oProyPagoDetalle.CodCtivo, _
                 oProyPagoDetalle.IdPrestamo, oProyPagoDetalle.Valor, oProyPagoDetalle.XMLTrx, _
                 oProyPagoDetalle.Proyecto, oProyPagoDetalle.CantidadTitulos, oProyPagoDetalle.FPago, _
                 oProyPagoDetalle.ValorPago, oProyPagoDetalle.Memo, oProyPagoDetalle.AplicaMora, _
                 oProyPagoDetalle.StatusDetalle, oProyPagoDetalle.DescripcionStatus, Nothing, oProyPagoDetalle.Referencia)
            ' Clearing first keeps mappings from piling up when the same SqlBulkCopy is reused
            ' across calls.
            copy.ColumnMappings.Clear()
            ' Each source ordinal i goes to destination ordinal i + 1. Destination column 0
            ' receives no value from this table, and source IdKatios lands in destination column
            ' 1.
            copy.ColumnMappings.Add(0, 1)
            copy.ColumnMappings.Add(1, 2)
            copy.ColumnMappings.Add(2, 3)
            copy.ColumnMappings.Add(3, 4)
            copy.ColumnMappings.Add(4, 5)
            copy.ColumnMappings.Add(5, 6)
            copy.ColumnMappings.Add(6, 7)
            copy.ColumnMappings.Add(7, 8)
            copy.ColumnMappings.Add(8, 9)
            copy.ColumnMappings.Add(9, 10)
            copy.ColumnMappings.Add(10, 11)
            copy.ColumnMappings.Add(11, 12)
            copy.ColumnMappings.Add(12, 13)
            copy.ColumnMappings.Add(13, 14)
            copy.ColumnMappings.Add(14, 15)
            copy.ColumnMappings.Add(15, 16)
            ' The table name and mappings are set on every call because the caller may use copy
            ' for other tables between calls.
            copy.DestinationTableName = "proypagosdetalle"
            copy.WriteToServer(dt)
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(0, "cargarBulKCopyDetalleProyecto", "Error al agregar Crédito = " & dCtivo & " Mensaje = " & ex.Message)
            resp = False
        End Try
        Trace.we7Trace.GetInstance.escribir(0, "cargarBulKCopyDetalleProyecto", "Fin BulkCopy Crédito =" & dCtivo)
        Return resp
    End Function

    ''' <summary>
    ''' Deserializar el xml a la clase de ProyPagos
    ''' </summary>
    ''' <param name="isProyecto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function serializarProyectoPagos(ByVal isProyecto As String) As ProyPagos
        ' Turns a ProyPagos XML string back into an object with XmlSerializer. The initial New
        ' ProyPagos only supplies the type and is replaced by the deserialized result.
        Dim lxmlSerial As System.Xml.Serialization.XmlSerializer
        Dim oProyecto As New ProyPagos
        lxmlSerial = New System.Xml.Serialization.XmlSerializer(oProyecto.GetType)
        Dim ltrStr As New System.IO.StringReader(isProyecto)
        Dim ltrXMl As New System.Xml.XmlTextReader(ltrStr)
        ' With no resolver set, external resources named in the XML are not fetched while reading.
        ltrXMl.XmlResolver = Nothing

        oProyecto = CType(lxmlSerial.Deserialize(ltrXMl), ProyPagos)


        Return oProyecto
    End Function
    ''' <summary>
    ''' Envio de XML de Proyecto para validar que existen tipos de proceso cliente
    ''' </summary>
    ''' <param name="idProyPago">Identificador del Proyecto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function procesarProyectoPagoCliente(ByVal idProyPago As String, Optional ByVal oProceso As ProcesosEA = Nothing) As System.Xml.XmlDocument
        Dim loProyPago As New PrisaDex.ProyPagos
        ' The loaded object replaces the empty one created on the previous line. After
        ' serialization, procesarProyecto receives the project as XML text.
        loProyPago = Me.get_ProYPagoC(idProyPago, 0, -1, 0)
        Dim xmlproy As New System.Xml.XmlDocument
        Dim lxmlproy As New System.Xml.XmlDocument
        Dim serializer As System.Xml.Serialization.XmlSerializer
        Dim xResult As New System.Xml.XmlDocument
        serializer = New System.Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyPagos))
        ' The serializer leaves the stream position at its end, so it is rewound to 0 before
        ' XmlDocument.Load reads it.
        Using ms = New System.IO.MemoryStream()
            serializer.Serialize(ms, loProyPago)
            ms.Flush()
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            xmlproy.Load(ms)
        End Using
        ' "PAGO" is the tag procesarProyecto gets for payment projects. The other wrappers pass
        ' CUSTODIO, CUSTODIOSALIDA, CAUSAR, COMPRA or PAGOF.
        xResult = procesarProyecto(xmlproy.OuterXml, "PAGO", oProceso)


        Return xResult
    End Function

    ''' <summary>
    ''' Envio de XML de Proyecto para validar que existen tipos de proceso cliente
    ''' </summary>
    ''' <param name="idProyCustodio">Identificador del Proyecto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function procesarCustodio(ByVal idProyCustodio As String, Optional ByVal oProceso As ProcesosEA = Nothing) As System.Xml.XmlDocument
        Dim loProyCustodio As New PrisaDex.ProyCustodio
        ' Same serialize-and-forward sequence as procesarProyectoPagoCliente, applied to a custody
        ' project.
        loProyCustodio = Me.get_ProYCustodioC(idProyCustodio, 0, -1)
        Dim xmlproy As New System.Xml.XmlDocument
        Dim lxmlproy As New System.Xml.XmlDocument
        Dim serializer As System.Xml.Serialization.XmlSerializer
        Dim xResult As New System.Xml.XmlDocument
        serializer = New System.Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyCustodio))
        Using ms = New System.IO.MemoryStream()
            serializer.Serialize(ms, loProyCustodio)
            ms.Flush()
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            xmlproy.Load(ms)
        End Using
        xResult = procesarProyecto(xmlproy.OuterXml, "CUSTODIO", oProceso)


        Return xResult
    End Function

    ''' <summary>
    ''' Envio de XML de Proyecto para validar que existen tipos de proceso cliente
    ''' </summary>
    ''' <param name="idProyCustodio">Identificador del Proyecto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ProcesarCustodioSalida(ByVal idProyCustodio As String, Optional ByVal oProceso As ProcesosEA = Nothing) As System.Xml.XmlDocument
        Dim loProyCustodio As New PrisaDex.ProyCustodio
        ' Loads the same custody project as procesarCustodio; only the tag passed on differs.
        loProyCustodio = Me.get_ProYCustodioC(idProyCustodio, 0, -1)
        Dim xmlproy As New System.Xml.XmlDocument
        Dim lxmlproy As New System.Xml.XmlDocument
        Dim serializer As System.Xml.Serialization.XmlSerializer
        Dim xResult As New System.Xml.XmlDocument
        serializer = New System.Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyCustodio))
        Using ms = New System.IO.MemoryStream()
            serializer.Serialize(ms, loProyCustodio)
            ms.Flush()
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            xmlproy.Load(ms)
        End Using
        xResult = procesarProyecto(xmlproy.OuterXml, "CUSTODIOSALIDA", oProceso)


        Return xResult
    End Function

    ''' <summary>
    ''' Envio de XML de Proyecto para validar que existen tipos de proceso cliente
    ''' </summary>    
    ''' <param name="idProyCausar">Identificador del Proyecto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function procesarProyectoCausar(ByVal idProyCausar As String, Optional ByVal oProceso As ProcesosEA = Nothing) As System.Xml.XmlDocument
        Dim loProyCausar As New PrisaDex.ProyCausar
        ' A causation project takes the same path; the XML document's name does not change what it
        ' holds.
        loProyCausar = Me.get_ProYCausarC(idProyCausar, 0, -1)
        Dim xmlproyAltaVolumen As New System.Xml.XmlDocument
        Dim serializer As System.Xml.Serialization.XmlSerializer

        serializer = New System.Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyCausar))
        Using ms = New System.IO.MemoryStream()
            serializer.Serialize(ms, loProyCausar)
            ms.Flush()
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            xmlproyAltaVolumen.Load(ms)
        End Using

        Dim xResult As New XmlDocument

        xResult = procesarProyecto(xmlproyAltaVolumen.OuterXml, "CAUSAR", oProceso)


        Return xResult
    End Function


    ''' <summary>
    ''' Envio de XML de Proyecto Compra para validar que existen tipos de proceso cliente
    ''' </summary>
    ''' <param name="idProyCompra">Identificador del Proyecto Compra</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function procesarCompra(ByVal idProyCompra As String, Optional ByVal oProceso As ProcesosEA = Nothing) As System.Xml.XmlDocument
        ' Purchase projects must pass validarAjustesCompra on their Proyecto before they are
        ' forwarded.
        Dim loProyCompra As New PrisaDex.ProyCompra
        loProyCompra = Me.get_ProYComprasC(idProyCompra, 0, -1)
        Dim xResult As New XmlDocument
        Dim xRespuesta As New XmlDocument
        xResult = validarAjustesCompra(loProyCompra.Proyecto)
        Dim vbExiste As Integer
        ' vbExiste becomes 1 only when an ERROR element exists and its numeric value is 0. For
        ' example, "0" proceeds, while "3" or a missing ERROR returns the validation reply as is.
        ' Non-numeric ERROR text makes CDbl throw, and nothing here catches it.
        If xResult.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
            vbExiste = 0
        Else
            If CDbl(xResult.SelectSingleNode("RESPUESTA/ERROR").InnerText) = 0 Then
                vbExiste = 1
            Else
                vbExiste = 0
            End If
        End If

        If vbExiste Then
            Dim xmlproyAltaVolumen As New System.Xml.XmlDocument
            Dim serializer As System.Xml.Serialization.XmlSerializer

            serializer = New System.Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyCompra))
            Using ms = New System.IO.MemoryStream()
                serializer.Serialize(ms, loProyCompra)
                ms.Flush()
                ms.Seek(0, System.IO.SeekOrigin.Begin)
                xmlproyAltaVolumen.Load(ms)
            End Using

            xRespuesta = procesarProyecto(xmlproyAltaVolumen.OuterXml, "COMPRA", oProceso)
        Else
            ' The caller gets the validarAjustesCompra reply itself, not a procesarProyecto
            ' result.
            Return xResult
        End If

        Return xRespuesta
    End Function

    ''' <summary>
    ''' Envio de XML de Proyecto Compra para validar que existen tipos de proceso cliente
    ''' </summary>
    ''' <param name="idProyCompra">Identificador del Proyecto Compra</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ProcesarPagoF(ByVal idProyCompra As String, Optional ByVal oProceso As ProcesosEA = Nothing) As System.Xml.XmlDocument
        ' Builds a PagosF project from two reads of the same id, the header object and the raw
        ' detail XML, and forwards it with the tag "PAGOF". Any exception becomes a RESPUESTA with
        ' ERROR 10004 and the escaped message.
        Dim xResult As New XmlDocument
        Dim xmlDetalleProYPagosF As New XmlDocument
        Dim oProyPagosF As New ProyPagosF
        Try


            xmlDetalleProYPagosF = get_ProYPagosFXml(String.Empty, String.Empty, idProyCompra)
            oProyPagosF = get_ProyPagosFC(String.Empty, String.Empty, idProyCompra)
            Dim xDetalleProyecto As New XmlDocument


            Dim oDetalleProyecto As ProyPagosFDetalle
            Dim oNodoDetalleProyecto As XmlNode


            ' Whatever detail list the header read returned is discarded and rebuilt from every
            ' ProyPagosFDetalle node in the raw XML.
            oProyPagosF.Detalle = New List(Of ProyPagosFDetalle)
            For Each oNodoDetalleProyecto In xmlDetalleProYPagosF.SelectNodes("//ProyPagosFDetalle")

                oDetalleProyecto = New ProyPagosFDetalle
                ' Attributes missing from a node leave the matching property at its default, so
                ' partial nodes still produce a detail.
                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("Ctivo") Is Nothing Then
                    oDetalleProyecto.Ctivo = oNodoDetalleProyecto.Attributes.GetNamedItem("Ctivo").Value
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("CodCtivo") Is Nothing Then
                    oDetalleProyecto.CodCtivo = oNodoDetalleProyecto.Attributes.GetNamedItem("CodCtivo").Value
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("ProyectoPF") Is Nothing Then
                    oDetalleProyecto.ProyectoPF = oNodoDetalleProyecto.Attributes.GetNamedItem("ProyectoPF").Value
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("StatusDetalle") Is Nothing Then
                    oDetalleProyecto.StatusDetalle = oNodoDetalleProyecto.Attributes.GetNamedItem("StatusDetalle").Value
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("IdPrestamo") Is Nothing Then
                    oDetalleProyecto.IdPrestamo = oNodoDetalleProyecto.Attributes.GetNamedItem("IdPrestamo").Value
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("Descripcion") Is Nothing Then
                    oDetalleProyecto.Descripcion = oNodoDetalleProyecto.Attributes.GetNamedItem("Descripcion").Value
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("CuotaPagar") Is Nothing Then
                    oDetalleProyecto.CuotaPagar = oNodoDetalleProyecto.Attributes.GetNamedItem("CuotaPagar").Value
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("ValorAPagar") Is Nothing Then
                    ' The decimal point is turned into a comma before assignment, for example
                    ' "1500.75" becomes "1500,75".
                    oDetalleProyecto.ValorAPagar = oNodoDetalleProyecto.Attributes.GetNamedItem("ValorAPagar").Value.Replace(".", ",")
                End If

                If Not oNodoDetalleProyecto.Attributes.GetNamedItem("XmlTrx") Is Nothing Then
                    oDetalleProyecto.XmlTrx = oNodoDetalleProyecto.Attributes.GetNamedItem("XmlTrx").Value
                End If

                oProyPagosF.Detalle.Add(oDetalleProyecto)
            Next


            Dim tmpXML As New XmlDocument

            Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(PrisaDex.ProyPagosF))
            Using ms = New System.IO.MemoryStream()
                serializer.Serialize(ms, oProyPagosF)
                ms.Flush()
                ms.Seek(0, System.IO.SeekOrigin.Begin)
                tmpXML.Load(ms)
            End Using

            xResult = procesarProyecto(tmpXML.OuterXml, "PAGOF", oProceso)


        Catch ex As Exception
            ' The message is escaped so that characters such as < or & keep the reply well-formed.
            xResult.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" + System.Security.SecurityElement.Escape(ex.Message) + "</DESCRIPCION></RESPUESTA>")
        End Try
        Return xResult

    End Function


    ''' <summary>
    ''' Loads PagosF data for idProYPagoF and, when the first ERROR element found anywhere reads
    ''' exactly "0", passes the PAGOS node to procesarPagosF and returns its answer. Any other code
    ''' gives a generic RESPUESTA with ERROR 1.
    ''' </summary>
    Public Function procesarPagos(ByVal idProYPagoF As String, ByVal oProcesoea As PrisaDex.ProcesosEA) As System.Xml.XmlDocument
        Dim xmlPagosf As New System.Xml.XmlDocument
        Dim xmlRespSalida As New System.Xml.XmlDocument


        xmlPagosf = obtenerProYPagosF1(idProYPagoF)

        ' The match is on the exact text "0". If no ERROR element exists, the lookup yields
        ' Nothing and InnerText throws; this method does not catch that.
        If xmlPagosf.SelectSingleNode("//ERROR").InnerText.Equals("0") Then
            xmlRespSalida = procesarPagosF(xmlPagosf.SelectSingleNode("//PAGOS"), oProcesoea)
            Return xmlRespSalida
        Else
            ' The original error code and description from obtenerProYPagosF1 are not passed on;
            ' the caller only sees ERROR 1.
            xmlRespSalida.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Ha ocurrido un error en el proceso</DESCRIPCION></RESPUESTA>")

        End If

        Return xmlRespSalida
    End Function
End Class
