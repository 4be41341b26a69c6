' Batch sale routines for loans. They apply installment payments to many loans inside one
' transaction, pass a serialized sale project to the project update and processing routines, write
' cancellation and preparation dates for a list of loans and save the resulting rows to files,
' change sale detail and funder rows, build a day-by-day profit listing, and insert a sale
' adjustment with its detail and header updates as one unit. Most results come back as a RESPUESTA
' XML whose ERROR is 0 on success. Long batches report progress by setting Avance on a ProcesosEA
' and calling updateProceso after each item. Transactional methods open the transaction first and
' end with a commit or rollback before closing the GSQL connection.
Imports PrisaDex
Imports System.IO
Imports System.Xml
Imports ElraZo
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Partial Public Class FRNKatios

#Region " Declaraciones "

#End Region

#Region " Metodos "
    ''' <summary>
    ''' Each child of ixPagos must carry CPagadasF, IdPrestamo, FechaPago, Proyecto and ValorTitulo.
    ''' If one is missing, GetNamedItem gives Nothing and reading Value throws, which the Catch
    ''' turns into ERROR 10004 after a rollback. Attribute text is pasted straight into the
    ''' PARAMETROS markup, so a value containing &lt; or &amp; makes LoadXml throw and takes the
    ''' same path.
    ''' </summary>
    Public Function procesarPagosF(ixPagos As XmlElement, ByVal oProcesoea As PrisaDex.ProcesosEA) As System.Xml.XmlDocument


        Dim rta As XmlDocument
        Dim i As Integer = 0
        Dim sUltimoMsgError As String
        Dim lTranscurrioni As Long
        Dim sqlCmdi As SqlCommand
        Dim oSQLi As New GSQL(gsConexion)
        Dim strSQLVenta As String
        Dim ocuentai As XmlNode
        Dim docpagosi As XmlDocument = New XmlDocument
        Dim docpagosAddi As XmlDocument = New XmlDocument

        Dim bSigo As Boolean
        ' Iniciando transacci√≥n 

        sqlCmdi = oSQLi.crearTransaccion(lTranscurrioni, sUltimoMsgError)
        ' If no transaction can be opened, the method returns ERROR 10 before reading any input.
        If sqlCmdi Is Nothing Then
            ' Error creando la transaccion
            oSQLi.closeConnection()
            rta = New XmlDocument
            rta.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error creando la transaccion</DESCRIPCION></RESPUESTA>")
            Return rta
        End If
        ' Recorriendo los prestamos de Venta
        Try
            ' A null or empty ixPagos still reports Proceso Exitoso. It first rolls back the
            ' transaction, which was never used.
            If ixPagos IsNot Nothing AndAlso ixPagos.ChildNodes.Count > 0 Then
                bSigo = True
                For Each ocuentai In ixPagos.ChildNodes
                    strSQLVenta = String.Empty
                    strSQLVenta = "<PARAMETROS>"
                    strSQLVenta = strSQLVenta + "<ATRIBUTO ID='NCUOT'>" + ocuentai.Attributes.GetNamedItem("CPagadasF").Value + "</ATRIBUTO>"
                    strSQLVenta = strSQLVenta + "<ATRIBUTO ID='IDPRES'>" + ocuentai.Attributes.GetNamedItem("IdPrestamo").Value + "</ATRIBUTO>"
                    strSQLVenta = strSQLVenta + "<ATRIBUTO ID='FPG'>" + ocuentai.Attributes.GetNamedItem("FechaPago").Value + "</ATRIBUTO>"
                    strSQLVenta = strSQLVenta + "<ATRIBUTO ID='IDPROYECTO'>" + ocuentai.Attributes.GetNamedItem("Proyecto").Value + "</ATRIBUTO>"
                    strSQLVenta = strSQLVenta + "<ATRIBUTO ID='AMORA'>0</ATRIBUTO>"
                    ' Agrefando los pagos
                    strSQLVenta = strSQLVenta + "<Pagos><Pago Cuenta = '12' Valor = '" + ocuentai.Attributes.GetNamedItem("ValorTitulo").Value + "' Memo = ''/></Pagos> "

                    strSQLVenta = strSQLVenta + "</PARAMETROS>"

                    ' The same document is reused on every pass, and LoadXml replaces its previous
                    ' content.
                    docpagosAddi.LoadXml(strSQLVenta)

                    ' Every loan is posted through the same command, so all loans share one
                    ' transaction and nothing is committed until the loop ends.
                    rta = procesarVencimientoTrxServicio(docpagosAddi.DocumentElement, sqlCmdi)
                    ' The reply must contain an ERROR node with numeric text. Otherwise
                    ' SelectSingleNode returns Nothing or CDec fails, and the Catch handles it.
                    If CDec(rta.SelectSingleNode("//ERROR").InnerText) <> 0 Then
                        bSigo = False
                        sqlCmdi.Transaction.Rollback()
                        ' After the rollback, the detailed reply from the failing loan is
                        ' overwritten with a generic ERROR 10.
                        rta.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error procesando prestamo</DESCRIPCION></RESPUESTA>")
                        Exit For

                    End If
                    i = i + 1
                    ' CDec forces decimal division. For example, with 4 loans, after the second
                    ' one Avance = 2 / 4 * 100 = 50.
                    oProcesoea.Avance = (CDec(i) / ixPagos.ChildNodes.Count) * 100
                    updateProceso(oProcesoea)
                Next

                ' bSigo is still True only when every loan returned ERROR 0. Only then is the
                ' whole batch committed.
                If bSigo Then
                    sqlCmdi.Transaction.Commit()
                    rta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Proceso Exitoso</DESCRIPCION></RESPUESTA>")
                End If
            Else
                sqlCmdi.Transaction.Rollback()
                rta = New XmlDocument
                rta.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Proceso Exitoso</DESCRIPCION></RESPUESTA>")
            End If
        Catch e As Exception
            sqlCmdi.Transaction.Rollback()
            rta = New XmlDocument
            rta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & e.Message & "</DESCRIPCION></RESPUESTA>")
        End Try
        ' Every path that reaches here closes the connection; the early exit on a failed
        ' transaction closes it on its own.
        oSQLi.closeConnection()
        Return rta


    End Function
    ''' <summary>
    ''' Loads the sale project, replaces its FPPago with the FPAGO value read from oProceso.Data1,
    ''' and serializes the object to XML for actualizarProyectos with type VENTA. Although oProceso
    ''' is optional, Data1 is read without a check, so callers must pass a process whose Data1 holds
    ''' FPAGO.
    ''' </summary>
    Public Function actualizarProyectoVenta(ByVal idProyVenta As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        ' Consulto proyecto de venta 
        Dim p As New ProyVentas
        p = Me.get_ProYVentasC(idProyVenta, 0, -1)
        Dim docProceso As New XmlDocument
        docProceso.LoadXml(oProceso.Data1)
        p.FPPago = docProceso.SelectSingleNode("//FPAGO").InnerText
        Dim strXml As New XmlDocument
        Dim serializerProyV As XmlSerializer = New XmlSerializer(GetType(ProyVentas))
        ' The stream is rewound to position 0 after serializing. Without the Seek,
        ' XmlDocument.Load would start at the end of the stream and find no root element.
        Using ms As MemoryStream = New MemoryStream()
            serializerProyV.Serialize(ms, p)
            ms.Flush()
            ms.Seek(0, SeekOrigin.Begin)
            strXml.Load(ms)
        End Using

        Dim rta As New XmlDocument
        
        rta = actualizarProyectos(strXml.OuterXml, "VENTA", oProceso)
        Return rta

    End Function
    ''' <summary>
    ''' Does the same as actualizarProyectoVenta but keeps the stored payment date unchanged and
    ''' hands the XML to procesarProyecto.
    ''' </summary>
    Public Function procesarVenta(ByVal idProyVenta As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        ' Consulto proyecto de venta 
        Dim p As New ProyVentas
        p = Me.get_ProYVentasC(idProyVenta, 0, -1)
        Dim strXml As New XmlDocument
        Dim serializerProyV As XmlSerializer = New XmlSerializer(GetType(ProyVentas))
        Using ms As MemoryStream = New MemoryStream()
            serializerProyV.Serialize(ms, p)
            ms.Flush()
            ms.Seek(0, SeekOrigin.Begin)
            strXml.Load(ms)
        End Using

        Dim rta As New XmlDocument
        rta = procesarProyecto(strXml.OuterXml, "VENTA", oProceso)
        Return rta

    End Function
    ''' <summary>
    ''' xMigracion holds a VENTAS root with VTA children. Each child has a LIBRANZA and optional
    ''' FECHA and FPREPARACION. Every listed loan gets its FUPAGO and FPREPARACION rewritten. The
    ''' affected rows are then read back as XML and saved to a timestamped file, whose path becomes
    ''' oProcesoea.Archivo and is returned in PATH. A copy of the input is saved next to it.
    ''' </summary>
    Public Function venta_Cancelaciones(ByVal xMigracion As String, ByVal idproceso As String, Optional ByVal forma As Integer = 1) As XmlDocument
        Dim nMigrados As Decimal = 0

        Dim iUltimoMsgError As String
        Dim lTransccion As Long
        Dim strSQLV As String
        Dim mensaje As String
        Dim strPCOrigen As String
        culture()
        Dim rta As String
        Dim docRta As XmlDocument = New XmlDocument
        Dim arbolcx As XmlDocument
        Dim oGlobales As Globales
        Dim xEnum As New XmlDocument
        Dim oSQL1 As New GSQL(gsConexion)
        oGlobales = Globales.GetInstance
        Dim fila As XmlElement
        Dim doc_ParamDetalle As New XmlDocument
        Dim nporcavan As Decimal
        Dim doc_Movimientos As XmlDocument
        Dim doc_Venta As XmlDocument
        Dim doc_Xml As XmlDocument = New XmlDocument
        Dim nTotalProcesos As Decimal
        Dim docRtaMovimiento As XmlDocument
        Dim strPlantillas As String
        Dim lcodIEI As String
        Dim strLibranzas As String
        Dim oProcesoea As PrisaDex.ProcesosEA
        oProcesoea = getOProcesoEA(idproceso)
        Dim docParam As New XmlDocument
        Dim docPrestamos As New XmlDocument
        Dim docLibrazas As New XmlDocument
        oProcesoea.Estado = "CANCELACIONES"
        Try
            doc_Xml.LoadXml(xMigracion)
            ' When the root carries PCORIGEN, a diary transaction with code 0500 is recorded
            ' first, with a description naming that origin. It uses its own command, whose
            ' connection is closed right afterwards.
            If doc_Xml.SelectSingleNode("VENTAS").Attributes("PCORIGEN") IsNot Nothing Then
                Dim sqlCommandL As SqlCommand
                Dim strSQLPrestamos As String
                Dim itemPrestamo As XmlNode
                sqlCommandL = oSQL1.crearComando(lTransccion, iUltimoMsgError)
                If sqlCommandL Is Nothing Then
                    ' No se pudo crear la transaccion 
                    oSQL1.closeConnection()
                    Return Nothing
                End If
                Dim ltransaccion As Long
                Dim mensajem As String
                crearTransaccionDiario("0500", 0, UsuarioActual, "ACTUALIZACION FECHAS CLIENTE " + doc_Xml.SelectSingleNode("VENTAS").Attributes("PCORIGEN").Value, 12, "", "", sqlCommandL, "P", "0", "0", "", "", "", "", "", "")
                sqlCommandL.Connection.Close()
            End If
            ' The count of VTA rows is the denominator for the progress percentage.
            nTotalProcesos = doc_Xml.SelectNodes("VENTAS/VTA").Count
            'Recorro el XML actualizando venta detalle
            Dim xCuentas As XmlNode
            Dim sLibranza As String

            For Each xCuentas In doc_Xml.SelectNodes("VENTAS/VTA")
                sLibranza = xCuentas.Attributes("LIBRANZA").Value
                ' Builds the IN list with embedded quotes doubled. For example, A'1 then B2 gives
                ' 'A''1','B2', and the trailing comma is trimmed after the loop.
                strLibranzas = strLibranzas + "'" + Replace(sLibranza, "'", "''") + "',"
                ' A missing FECHA, or text that IsDate rejects, sets FUPAGO to NULL. Sending a row
                ' without a date therefore clears any stored date. FPREPARACION below follows the
                ' same rule.
                If xCuentas.Attributes("FECHA") IsNot Nothing AndAlso IsDate(xCuentas.Attributes("FECHA").Value) Then
                    strSQLV = "UPDATE PRSTMS set FUPAGO='" & fechaSql(xCuentas.Attributes("FECHA").Value) & "' "
                Else
                    strSQLV = "UPDATE PRSTMS set FUPAGO=NULL "
                End If
                If xCuentas.Attributes("FPREPARACION") IsNot Nothing AndAlso IsDate(xCuentas.Attributes("FPREPARACION").Value) Then
                    strSQLV = strSQLV & ", FPREPARACION='" & fechaSql(xCuentas.Attributes("FPREPARACION").Value) & "'"
                Else
                    strSQLV = strSQLV & ", FPREPARACION=NULL "
                End If
                ' The update is limited to the current gsIdKatios, so the same LIBRANZA under
                ' another IdKatios is left alone.
                strSQLV = strSQLV + "where CTIVO='" & Replace(sLibranza, "'", "''") & "' and IDKatios='" & gsIdKatios & "'"
                mensaje = oSQL1.SQL_EjecutaSentencia(strSQLV, lTransccion, iUltimoMsgError)
                If oProcesoea IsNot Nothing Then
                    nporcavan = nporcavan + 1
                    ' For example, with 8 VTA rows, the third row gives 3 * 100 / 8 = 37.5. Avance
                    ' is only written when it rises, so it never moves backwards.
                    nMigrados = (nporcavan * 100) / nTotalProcesos
                    If nMigrados > oProcesoea.Avance Then
                        oProcesoea.Avance = nMigrados
                        Me.updateProceso(oProcesoea)
                    End If
                End If
            Next
            ' With no VTA rows, strLibranzas is still Nothing, so TrimEnd throws and the Catch
            ' reports CANCELACIONES ERRADA.
            strLibranzas = strLibranzas.TrimEnd(",")
            ' FOR XML AUTO with TYPE returns one PRSTMS element per loan, with attributes
            ' LIBRANZA, FCancelacion and FPreparacion. This is the content saved as the result
            ' file.
            strSQLV = "SELECT CTIVO AS LIBRANZA,FUPAGO AS FCancelacion, fpreparacion as FPreparacion FROM PRSTMS WHERE CTIVO IN (" & strLibranzas & ") FOR XML AUTO,TYPE"
            docLibrazas = oSQL1.sql_SeleccionRegistrosXMLTrx(strSQLV, lTransccion, iUltimoMsgError)
            strPlantillas = aoStorage.PathBase & "\Docs\PlantillaDC\"
            ' File names are stamped to the second. A second run within the same second overwrites
            ' the file, and the origin copy calls Now again, so its stamp can differ by a second.
            oProcesoea.Archivo = strPlantillas & "CANCELACIONES_" & Format(Now, "yyyyMMddHHmmss") + ".xml"
            docLibrazas.Save(oProcesoea.Archivo)
            doc_Xml.Save(strPlantillas & "CANCELACIONESORIGEN_" & Format(Now, "yyyyMMddHHmmss") + ".xml")
        Catch ex As Exception
            ' On this path the exception text itself goes inside ERROR instead of a numeric code.
            oProcesoea.Estado = "CANCELACIONES ERRADA"
            updateProceso(oProcesoea)

            docRta.LoadXml("<RESPUESTA><ERROR>" + ex.Message + "</ERROR></RESPUESTA>")
            Return docRta
        End Try
        ' A zero lTransccion counts as success. Only then is the process marked TERMINADO and the
        ' administrative entry written.
        If lTransccion = 0 Then
            oProcesoea.Estado = "TERMINADO"
            docRta.LoadXml("<RESPUESTA><ERROR>0</ERROR><PATH>" + oProcesoea.Archivo + "</PATH></RESPUESTA>")
            updateProceso(oProcesoea)
            xEnum.LoadXml("<CATEGORIAS></CATEGORIAS>")
            ' Records an entry with codes 6901 and 0502, an empty category list and an empty loan
            ' document. This call sits outside the Try, so an exception here reaches the caller
            ' after the process has already been marked TERMINADO.
            docParam.LoadXml(caja_Administrativo(Now, TDocUsuarioActual, gsUsuarioActual, "Cancelaciones cliente" & Now.Date, xEnum, 0, "6901", 2, "", 0, "0502", "", docPrestamos, Nothing, "", "", "", "", "", -1).OuterXml)
        Else
            oProcesoea.Estado = "CANCELACIONES ERRADA"
            docRta.LoadXml("<RESPUESTA><ERROR>1000</ERROR></RESPUESTA>")
            updateProceso(oProcesoea)
        End If
        Return docRta

    End Function
    ''' <summary>
    ''' CDate parses with the current culture. The invariant yyyyMMdd HH:mm:ss output is the
    ''' unseparated form SQL Server reads regardless of language settings, with a 24-hour clock, so
    ''' 2:30 PM becomes 14:30:00.
    ''' </summary>
    Private Shared Function fechaSql(ByVal sFecha As String) As String
        Return CDate(sFecha).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Runs on the company database from getEmpresaBDat. A positive valor sets CapitalAlVencimiento
    ''' on the row already due on fechaNueva; zero or a negative valor moves the due date from
    ''' fechaAnterios to fechaNueva instead. The statement's result is discarded, so the caller gets
    ''' no feedback.
    ''' </summary>
    Public Sub updateVentaXFondoFecha(ByVal sIDPrestamo As String, ByVal fechaAnterios As DateTime, ByVal fechaNueva As DateTime, Optional ByVal valor As Decimal = 0)
        Dim strSQL As Object
        Dim lTransccion As Long
        Dim strMemMensajeError As String
        Dim sEmpresa As String = getEmpresaBDat()
        Dim oSqlempresa As GSQL = New GSQL(sEmpresa)

        Dim strPCOrigen As String
        Dim rta As String
        Dim docRta As XmlDocument = New XmlDocument
        If valor > 0 Then
            ' In .NET format strings the slash is the current culture's date separator, so the
            ' date text sent depends on that culture.
            strSQL = "UPDATE VENTADETALLE SET CapitalAlVencimiento='" & valor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "' WHERE  IDKATIOS='" & gsIdKatios & "' AND IDPRESTAMO='" & Replace(sIDPrestamo, "'", "''") & "' and FechaVencimiento='" & Format(fechaNueva, "yyyy/MM/dd") & "'"
        Else
            strSQL = "UPDATE VENTADETALLE SET FechaVencimiento='" & Format(fechaNueva, "yyyy/MM/dd") & "' WHERE IDKATIOS='" & gsIdKatios & "' AND IDPRESTAMO='" & Replace(sIDPrestamo, "'", "''") & "' and FechaVencimiento='" & Format(fechaAnterios, "yyyy/MM/dd") & "'"
        End If
        oSqlempresa.SQL_EjecutaSentencia(strSQL, lTransccion, strMemMensajeError)
    End Sub

    ''' <summary>
    ''' Changes ValorCompra only on the loan's funder rows that already have a FUPago. The invariant
    ''' culture writes a point decimal, so 1234,5 in a comma culture is sent as 1234.5.
    ''' </summary>
    Public Sub updateVentaXFondo(ByVal sIDPrestamo As String, ByVal dValor As Decimal)
        Dim strSQL As Object
        Dim lTransccion As Long
        Dim strMemMensajeError As String
        Dim sEmpresa As String = getEmpresaBDat()
        Dim oSqlempresa As GSQL = New GSQL(sEmpresa)

        Dim strPCOrigen As String
        Dim rta As String
        Dim docRta As XmlDocument = New XmlDocument
        strSQL = "UPDATE VENTAXFONDO SET ValorCompra='" & dValor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "' WHERE FUPago IS NOT NULL AND IDKATIOS='" & gsIdKatios & "' AND IDPRESTAMO='" & Replace(sIDPrestamo, "'", "''") & "' "
        oSqlempresa.SQL_EjecutaSentencia(strSQL, lTransccion, strMemMensajeError)
    End Sub
    ''' <summary>
    ''' Returns a RESPUESTA of Row elements. First comes the sale to the funder on the purchase
    ''' date, with ValorNegociacion. Then, for each day after purchase up to the last installment's
    ''' due date, it adds an optional AJUSTE DTF row and a row holding valorAldia for that day. For
    ''' example, purchase day D and last due date D+3 give three daily value rows, D+1 to D+3.
    ''' </summary>
    Public Function get_UtilidadDia(ByVal idPrestamo As String) As System.Xml.XmlDocument

        Dim doc As New XmlDocument
        Dim doc_AjVentas As XmlDocument
        Dim dAjTDFV As Double = 0
        Dim dTasaNom As Double = 0
        Dim dAjDTFF As Double = 0
        Dim dValAldia As Double
        Dim dVPagarComDVenta As Double
        Dim sStrUtilidad As String
        Dim sProyectoVenta As String
        Dim oPrestamo As PRSTSM
        Dim dVCorriente As Decimal
        Dim dfechaCompra As DateTime
        Dim dfechaVencimiento As DateTime
        Dim dfechapago As DateTime
        Dim dFlujos As Decimal
        Dim nAjustes As Integer
        Dim dFechaA As DateTime

        Dim doc_Rta As New XmlDocument
        Dim doc_Stru As New XmlDocument
        doc = Me.get_OPrestamoXML(idPrestamo, URLBase, "1", False, "", True)
        sProyectoVenta = Me.get_getProyectoVenta("", idPrestamo)
        oPrestamo = New PRSTSM(Me.gsIdKatios, Me.TDocUsuarioActual, Me.UsuarioActual, Me.URLBase, doc.OuterXml, False, True, "", "", "", Nothing, False, "")
        ' The loan XML must have PRESTAMO/VXF with FCompra, FPPago, ValorNegociacion, Tasa, TDocF,
        ' NDoc and Flujos; any missing attribute throws.
        dfechaCompra = CDate(doc.SelectSingleNode("PRESTAMO/VXF").Attributes("FCompra").Value)
        dfechapago = CDate(doc.SelectSingleNode("PRESTAMO/VXF").Attributes("FPPago").Value)
        dVPagarComDVenta = CDec(doc.SelectSingleNode("PRESTAMO/VXF").Attributes("ValorNegociacion").Value)
        dVCorriente = CDec(doc.SelectSingleNode("PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText)
        dTasaNom = CDec(doc.SelectSingleNode("PRESTAMO/VXF").Attributes("Tasa").Value)
        ' Obteniendo ajustes 
        doc_AjVentas = Me.Venta_getAjuste(idPrestamo, doc.SelectSingleNode("PRESTAMO/VXF").Attributes("TDocF").Value, doc.SelectSingleNode("PRESTAMO/VXF").Attributes("NDoc").Value)
        ' Formatting and reparsing drops the time of day, so DateDiff and AddDays count from
        ' midnight of the purchase date.
        dfechaCompra = CDate(Format(dfechaCompra, "yyyy/MM/dd"))
        dFlujos = CDec(doc.SelectSingleNode("PRESTAMO/VXF").Attributes("Flujos").Value)
        ' Flujos selects the VND whose Cuota equals it, taken as the last installment. Its
        ' FechaVencimiento ends the daily range.
        dfechaVencimiento = CDate(doc.SelectSingleNode("PRESTAMO/VXF/VND[@Cuota='" & dFlujos & "']").Attributes("FechaVencimiento").Value)
        sStrUtilidad = "<RESPUESTA>"
        ' Dates and values are concatenated with their default current-culture string form, not a
        ' fixed format.
        sStrUtilidad = sStrUtilidad + "<Row Fecha='" & dfechaCompra & "' Descripcion='VENTA A FONDEADOR' Valor='" & dVPagarComDVenta & "' />"

        ' If the due date is not after the purchase date, the count is zero or negative, the loop
        ' does not run, and only the sale row is returned.
        nAjustes = DateDiff(DateInterval.Day, dfechaCompra, dfechaVencimiento)
        Dim i As Integer
        i = 0

        dFechaA = dfechaCompra
        Dim nlAp AS Integer=1

        For i = nlAp To nAjustes

            dFechaA = dfechaCompra.AddDays(i)
            ' Buscando si hay ajuste para el dia 
            If doc_AjVentas.SelectSingleNode("RESPUESTA/AjusteVenta[@Fecha='" + CStr(Format(dFechaA, "yyyy-MM-dd")) + "']") IsNot Nothing Then
                ' The row value is the change for that day. For example, VActual 105 and VAnterior
                ' 100 give 5.
                dAjTDFV = CDbl(doc_AjVentas.SelectSingleNode("RESPUESTA/AjusteVenta[@Fecha='" + CStr(Format(dFechaA, "yyyy-MM-dd")) + "']").Attributes("VActual").Value)
                dAjTDFV = dAjTDFV - CDbl(doc_AjVentas.SelectSingleNode("RESPUESTA/AjusteVenta[@Fecha='" + CStr(Format(dFechaA, "yyyy-MM-dd")) + "']").Attributes("VAnterior").Value)
                sStrUtilidad = sStrUtilidad + "<Row Fecha='" & dFechaA & "' Descripcion='AJUSTE DTF' Valor='" & dAjTDFV & "' />"
                dAjTDFV = 0
            End If
            'valor al dia del dia en que se hizo el ajuste 
            dValAldia = 0

            ' The rate comes from VXF Tasa, converted from Double back to Decimal for the call.
            dValAldia = CDbl(oPrestamo.valorAldia(dFechaA, CDec(dTasaNom), 0, sProyectoVenta))
            sStrUtilidad = sStrUtilidad + "<Row Fecha='" & dFechaA & "' Descripcion='' Valor='" & dValAldia & "' />"
        Next
        sStrUtilidad = sStrUtilidad & "</RESPUESTA>"
        doc_Stru.LoadXml(sStrUtilidad)

        Return doc_Stru
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns Object: the RESPUESTA document, or Nothing
    ''' when no transaction can be opened. The steps run in one transaction and must run in order:
    ''' insert the adjustment, update every VND detail of sDoc, then update the sale header. Each
    ''' step runs only while lTransccion is still 0, and any nonzero value rolls back and returns
    ''' ERROR 10004 with the code and message.
    ''' </summary>
    Public Function insertAjusteVenta(ByVal sAjuste As String, ByVal sDoc As String)


        Dim lTransccion As Long
        Dim strMemMensajeError As String
        Dim mensaje As String
        Dim oGlobales As Globales
        Dim docRta As XmlDocument = New XmlDocument
        Dim nrta As XmlDocument = New XmlDocument
        Dim odcAjustex As XmlNode
        Dim scomando As SqlCommand
        Dim sEmpresa As String = gsConexion

        Dim oSqlempresa As GSQL = New GSQL(sEmpresa)
        Dim param As SqlParameter
        Dim odcAjuste As New XmlDocument
        odcAjuste.LoadXml(sAjuste)
        Dim doc_venta As XmlDocument

        doc_venta = New XmlDocument
        doc_venta.LoadXml(sDoc)
        oGlobales = Globales.GetInstance
        param = New SqlParameter
        scomando = oSqlempresa.crearTransaccion(lTransccion, strMemMensajeError)

        Dim sIdPrestamo As String
        Dim sIdCuenta As String
        Dim odcDetalle As XmlNode

        If scomando Is Nothing Then
            oSqlempresa.closeConnection()
            Return Nothing
        End If

        Try
        odcAjustex = odcAjuste.SelectSingleNode("RESPUESTA/AJUSTE")
        ' Parameter values are attribute strings. They are converted to the declared SqlDbType
        ' when the command runs, so text that cannot convert raises an exception and goes to the
        ' Catch.
        scomando.CommandType = Data.CommandType.StoredProcedure
        scomando.CommandText = "SP_ADDAjusteVenta"

        param = scomando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        param.Value = Me.gsIdKatios
        param = scomando.Parameters.Add("@Fecha", SqlDbType.Date)
        param.Value = odcAjustex.Attributes("Fecha").Value
        param = scomando.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("IdPrestamo").Value
        param = scomando.Parameters.Add("@IdCuenta", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("IdCuenta").Value
        param = scomando.Parameters.Add("@VActual", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("VActual").Value
        param = scomando.Parameters.Add("@VAnterior", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("VAnterior").Value
        param = scomando.Parameters.Add("@DTF", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("DTF").Value
        param = scomando.Parameters.Add("@Cuota", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("Cuota").Value
        param = scomando.Parameters.Add("@TdocF", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("TdocF").Value
        param = scomando.Parameters.Add("@NdocF", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("NdocF").Value
        param = scomando.Parameters.Add("@AAnticipado", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("AAnticipado").Value
        param = scomando.Parameters.Add("@ARetenido", SqlDbType.Decimal)
        param.Value = odcAjustex.Attributes("ARetenido").Value
        mensaje = oSqlempresa.sql_EjecutarProcedimientoXTransaccion(scomando, lTransccion, strMemMensajeError)
        If lTransccion = 0 Then
            sIdPrestamo = odcAjustex.Attributes("IdPrestamo").Value
            sIdCuenta = odcAjustex.Attributes("IdCuenta").Value
            ' Details come from RESPUESTA/VXF/VND in sDoc. Each detail uses the loan and account
            ' of the adjustment, not values of its own.
            For Each odcDetalle In doc_venta.SelectNodes("RESPUESTA/VXF/VND")
                If lTransccion = 0 Then
                    ' The same command carries the transaction, so its parameters are cleared
                    ' before each procedure and only that call's set is sent.
                    scomando.Parameters.Clear()
                    scomando.CommandType = Data.CommandType.StoredProcedure
                    scomando.CommandText = "SP_UPDVentaDetalle"
                    '@IdKatios, @IdPrestamo, @IdCuenta,@Cuota, @ValorNegociacion,@CapitalAlVencimiento,@tasa
                    param = scomando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    param.Value = Me.gsIdKatios
                    param = scomando.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                    param.Value = sIdPrestamo
                    param = scomando.Parameters.Add("@IdCuenta", SqlDbType.Decimal)
                    param.Value = sIdCuenta
                    param = scomando.Parameters.Add("@Cuota", SqlDbType.Decimal)
                    param.Value = odcDetalle.Attributes("Cuota").Value
                    param = scomando.Parameters.Add("@valorNegociacion", SqlDbType.Decimal)
                    param.Value = odcDetalle.Attributes("ValorNegociacion").Value
                    param = scomando.Parameters.Add("@CapitalAlVencimiento", SqlDbType.Decimal)
                    param.Value = odcDetalle.Attributes("CapitalAlVencimiento").Value
                    param = scomando.Parameters.Add("@Tasa", SqlDbType.Decimal)
                    param.Value = odcDetalle.Attributes("Tasa").Value

                    mensaje = oSqlempresa.sql_EjecutarProcedimientoXTransaccion(scomando, lTransccion, strMemMensajeError)
                Else
                    Exit For
                End If
            Next

            If lTransccion = 0 Then
                scomando.Parameters.Clear()
                scomando.CommandType = Data.CommandType.StoredProcedure
                scomando.CommandText = "SP_UPDVentaEncabezado"
                'IdPrestamo, @IdCuenta,@TActual as decimal,@FAjuste Date
                param = scomando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                param.Value = Me.gsIdKatios
                param = scomando.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
                param.Value = sIdPrestamo
                param = scomando.Parameters.Add("@IdCuenta", SqlDbType.Decimal)
                param.Value = sIdCuenta
                param = scomando.Parameters.Add("@TActual", SqlDbType.Decimal)
                ' The header takes the adjustment's DTF as its current rate and the adjustment
                ' Fecha as its adjustment date.
                param.Value = odcAjustex.Attributes("DTF").Value
                param = scomando.Parameters.Add("@FAjuste", SqlDbType.Date)
                param.Value = odcAjustex.Attributes("Fecha").Value

                mensaje = oSqlempresa.sql_EjecutarProcedimientoXTransaccion(scomando, lTransccion, strMemMensajeError)

                If lTransccion = 0 Then
                    ' The commit happens only after all three steps have left lTransccion at 0.
                    scomando.Transaction.Commit()
                    oSqlempresa.closeConnection()
                    docRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Else
                    scomando.Transaction.Rollback()
                    oSqlempresa.closeConnection()
                    docRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lTransccion & strMemMensajeError & "</DESCRIPCION></RESPUESTA>")
                End If
            Else
                scomando.Transaction.Rollback()
                oSqlempresa.closeConnection()
                docRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lTransccion & strMemMensajeError & "</DESCRIPCION></RESPUESTA>")
            End If
        Else
            scomando.Transaction.Rollback()
            oSqlempresa.closeConnection()
            docRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lTransccion & strMemMensajeError & "</DESCRIPCION></RESPUESTA>")

        End If
        Catch ex As Exception
            ' Exceptions roll back, close the connection and are rethrown unchanged, so the caller
            ' gets no RESPUESTA in that case.
            scomando.Transaction.Rollback()
            oSqlempresa.closeConnection()
            Throw
        End Try

        Return docRta

    End Function

#End Region


End Class
