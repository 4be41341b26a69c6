' Runs loan payments and custody ("custodio") projects against the journal and the database.
' procesarProyectoPagoClienteUnoAUno asks getParametros for a PARAMETROS XML. getParametros builds
' it with calcularSigCuota for the installment number and getFlagsDefecto for the FLAG list. The
' XML goes to procesarPagoTRXWeb with the loan plan, and the answer is reduced to a RESPUESTA
' whose ERROR is 0 or 1. procesarCustodio first creates one parent journal transaction. For each
' detail row it then opens a SQL transaction, creates a child journal entry tied to the parent id,
' runs the loan's custody processing, and commits or rolls back. After the loop it updates the
' project state and posts a cash entry.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Math
Imports System.Drawing.Font
Imports System.Data.SqlClient

Partial Public Class FRNKatios
    ''' <summary>
    ''' ERROR 0 comes back only when the processing result has a numeric ERROR of 0. Empty
    ''' parameters, a nonzero, missing or non-numeric ERROR, or any exception all give ERROR 1.
    ''' </summary>
    Private Function procesarProyectoPagoClienteUnoAUno(ByVal oProceso As ProcesosEA, ByVal oPrestamo As PRSTSM, ByVal oProyPagoDetalle As ProYPagoDetalle, ByVal oProyPago As ProyPagos, ByVal sIdDiarioPapa As String) As XmlDocument
        Dim serror As Boolean = False
        Dim resPago As Long
        Dim xmlDataProceso As New XmlDocument, xmlRespuesta As New XmlDocument, xmlResultadosProcesamiento As New XmlDocument
        Dim sParametrosXML As String
        Try
            ' Data1 must be XML with URLS, MVENTA, IUEMP and TDOCEMP nodes. If one is missing, a
            ' NullReferenceException lands in the catch and is reported as ERROR 1.
            xmlDataProceso.LoadXml(oProceso.Data1)
            'XML PARAMETROS
            sParametrosXML = getParametros(oPrestamo, oProyPagoDetalle, oProyPago)
            ' getParametros returns an empty string when it throws, so an empty result skips the
            ' remote call and counts as failure.
            If Not sParametrosXML.Trim.Equals(String.Empty) Then
                ' Preset to failure, so success needs an explicit ERROR of 0 from the result.
                resPago = 1
                xmlResultadosProcesamiento = procesarPagoTRXWeb(oProceso.TDoc, oProceso.NDoc, xmlDataProceso.SelectSingleNode("//URLS").InnerText.Trim, oPrestamo.TraerPlanXML(False).OuterXml, sParametrosXML, serror, xmlDataProceso.SelectSingleNode("//MVENTA").InnerText.Trim, xmlDataProceso.SelectSingleNode("//IUEMP").InnerText.Trim, xmlDataProceso.SelectSingleNode("//TDOCEMP").InnerText.Trim, oProyPago.IdCuenta, sIdDiarioPapa)

                ' Only a numeric ERROR node can change resPago. A missing result, a missing ERROR
                ' or a non-numeric ERROR leaves 1, which is treated as failure.
                If Not xmlResultadosProcesamiento Is Nothing AndAlso xmlResultadosProcesamiento.SelectSingleNode("//ERROR") IsNot Nothing AndAlso IsNumeric(xmlResultadosProcesamiento.SelectSingleNode("//ERROR").InnerText) Then
                    ' The IsNumeric check above lets the text convert to Long. For example, ERROR
                    ' "0" gives 0 and success, while ERROR "3" gives 3 and failure.
                    resPago = xmlResultadosProcesamiento.SelectSingleNode("//ERROR").InnerText
                End If
            Else
                resPago = 1
            End If
            If resPago <> 0 Then
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>")
            Else
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                'actualizar consecutivo estado y subestado del proceso 
                If Not xmlResultadosProcesamiento Is Nothing AndAlso xmlResultadosProcesamiento.SelectSingleNode("//TECNICA") IsNot Nothing AndAlso IsNumeric(xmlResultadosProcesamiento.SelectSingleNode("//TECNICA").InnerText) Then
                    updateStatusProyectoDetalleProceso("PROYPAGODETALLE", xmlResultadosProcesamiento.SelectSingleNode("//TECNICA").InnerText, oProyPago.Ctivo, oProyPago.CodCtivo, oProyPago.Proyecto, oProyPagoDetalle.IdPrestamo, 1, "OK", oProyPagoDetalle.ID)
                End If
            End If
        Catch ex As Exception
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>")
        End Try
        Return xmlRespuesta
    End Function
    ''' <summary>
    ''' Returns the next installment number as a string, using paid installments p and start date S.
    ''' Example: p = 2 and the transaction is three months and five days after S. It is later than S
    ''' plus 2 months, and DateDiff gives 3, so the upper bound is S plus 6 months. The date is
    ''' earlier than that, so the result is 4. A date on or before S plus p months gives p + 1.
    ''' </summary>
    Public Function calcularSigCuota(ByVal oPrestamo As PRSTSM, ByVal dFechaTRX As Date) As String
        Try
            ' DateDiff with DateInterval.Month counts calendar month boundaries crossed, not whole
            ' elapsed months.
            If dFechaTRX > oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas) And dFechaTRX < oPrestamo.FechaInicial.AddMonths(DateDiff(DateInterval.Month, oPrestamo.FechaInicial, dFechaTRX) + oPrestamo.PRSTMSSALDOS.Cpagadas + 1) Then
                calcularSigCuota = oPrestamo.PRSTMSSALDOS.Cpagadas + 2
            Else
                calcularSigCuota = oPrestamo.PRSTMSSALDOS.Cpagadas + 1
            End If

        Catch ex As Exception
            calcularSigCuota = oPrestamo.PRSTMSSALDOS.Cpagadas + 1
        End Try
    End Function
    ''' <summary>
    ''' Builds the PARAMETROS document by string concatenation. Any exception makes it return an
    ''' empty string, which the caller treats as a failed payment.
    ''' </summary>
    Public Function getParametros(ByVal oPrestamo As PRSTSM, ByVal oProyPagoDetalle As ProYPagoDetalle, ByVal oProyPago As ProyPagos) As String
        Dim sTipoPago As String = "FONDO"
        Dim ascuota As String, sflagsdefecto As String, sParametrosXML As String
        Try

            ' Or evaluates every operand. In VB, comparing Nothing with "" is True, so a null fund
            ' document yields ASOCIADO without throwing.
            If IsNothing(oPrestamo.TDocFondeador) Or IsNothing(oPrestamo.NDocFondeador) Or oPrestamo.TDocFondeador = "" Or oPrestamo.NDocFondeador = "" Then
                sTipoPago = "ASOCIADO"
            End If

            ' The installment is computed from the payment date of the detail, not from today.
            ascuota = calcularSigCuota(oPrestamo, oProyPagoDetalle.FPago)


            'XML PARAMETROS
            sParametrosXML = "<PARAMETROS>"
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='APLContabilidad'>" & 1 & "</ATRIBUTO>"
            ' In a .NET custom format, "/" is replaced by the current culture's date separator, so
            ' the text depends on the culture.
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='FPG'>" & oProyPagoDetalle.FPago.ToString("yyyy/MM/dd") & "</ATRIBUTO>"
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='SCUOTA'>" & ascuota & "</ATRIBUTO>"
            ' VLR and TFONDOR both carry the detail's payment value, formatted with the current
            ' culture.
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='VLR'>" & oProyPagoDetalle.ValorPago & "</ATRIBUTO>"
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='TFONDOR'>" & oProyPagoDetalle.ValorPago & "</ATRIBUTO>"
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='TIPOPAGO'>" & sTipoPago & "</ATRIBUTO>"
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='ABC'>0</ATRIBUTO>"
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='AEX'>0</ATRIBUTO>"
            ' Escape turns XML special characters in the reference into entities, so they cannot
            ' break the document.
            sParametrosXML = sParametrosXML & "<ATRIBUTO ID='REF'>" & System.Security.SecurityElement.Escape(oProyPagoDetalle.Referencia) & "</ATRIBUTO>"


            '### agregar Campo Aplica mora
            If oProyPagoDetalle.AplicaMora.Trim.ToUpper.Equals("FALSE") Then
                ' The first argument becomes the APLICA value of the ASFCUOTA flag: 0 without
                ' mora, 1 with it.
                sflagsdefecto = getFlagsDefecto(0, False)
            Else
                sflagsdefecto = getFlagsDefecto(1, False)
            End If

            If oProyPagoDetalle.AplicaMora.Trim.ToUpper.Equals("FALSE") Then
                sParametrosXML = sParametrosXML & "<ATRIBUTO ID='AMR'>0</ATRIBUTO> "
                sParametrosXML = sParametrosXML & "<ATRIBUTO ID='AMRS'>0</ATRIBUTO> "
            Else
                sParametrosXML = sParametrosXML & "<ATRIBUTO ID='AMR'>1</ATRIBUTO> "
                sParametrosXML = sParametrosXML & "<ATRIBUTO ID='AMRS'>1</ATRIBUTO> "
            End If


            sParametrosXML = sParametrosXML & "<ATRIBUTO ID=""FLAGS"">" & sflagsdefecto & "</ATRIBUTO>"

            sParametrosXML = sParametrosXML & "<Pagos>"
            ' The attributes are single-quoted. Escape also turns apostrophes in the memo into
            ' &apos;, so the Memo attribute cannot be closed early.
            sParametrosXML = sParametrosXML & "<Pago Cuenta='" & oProyPago.IdCuenta & "' Valor='" & oProyPagoDetalle.ValorPago & "' Memo='" & System.Security.SecurityElement.Escape(oProyPagoDetalle.Memo) & "' "
            ' The Accion attribute is added only when gsIdKatios is ORG, compared
            ' case-insensitively.
            If gsIdKatios.ToUpper.Equals("ORG") Then sParametrosXML = sParametrosXML & "Accion = '@CRecaudo' "
            sParametrosXML = sParametrosXML & "/> "
            sParametrosXML = sParametrosXML & "</Pagos>"
            '### AGREGAR CUENTAS PUENTE PAGOS
            sParametrosXML = sParametrosXML & "<CuentasPuente /> "
            sParametrosXML = sParametrosXML & "</PARAMETROS>"
            getParametros = sParametrosXML
        Catch ex As Exception
            getParametros = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads three XML strings from the attributes xAPLPago, PagoCuota and PagoTotal of the product
    ''' row whose Nombre equals the loan's product. Each one is loaded as its own document. A
    ''' missing row or attribute throws, and nothing here catches it. The product name goes into the
    ''' XPath inside single quotes.
    ''' </summary>
    Private Function getFlagsDefecto(ByVal iASFavor As Integer, ByVal isAPFCapital As Boolean, ByVal oPrestamo As PRSTSM) As String
        Dim xmlPagoCuota As New XmlDocument
        Dim xmlPagoTotal As New XmlDocument
        Dim xmlDProductos As New XmlDocument
        Dim xmlPagoPolitica As New XmlDocument

        Dim xPagoCuota As XmlNode
        Dim xPagoTotal As XmlNode
        Dim xCuota As XmlNode


        xmlDProductos = empresa_DProductosxFondo(oPrestamo.Producto)
        xmlPagoPolitica.LoadXml(xmlDProductos.DocumentElement.SelectSingleNode("row[@Nombre='" & oPrestamo.Producto & "']/@xAPLPago").Value)
        xmlPagoCuota.LoadXml(xmlDProductos.DocumentElement.SelectSingleNode("row[@Nombre='" & oPrestamo.Producto & "']/@PagoCuota").Value)
        xmlPagoTotal.LoadXml(xmlDProductos.DocumentElement.SelectSingleNode("row[@Nombre='" & oPrestamo.Producto & "']/@PagoTotal").Value)
        ' The function-name variable starts as Nothing, and & treats Nothing as an empty string,
        ' so the first flag starts the text.
        getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" & iASFavor & """ />"
        If isAPFCapital Then
            getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""APFCAPITAL"" APLICA=""" & 1 & """ />"
        Else
            getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""APFCAPITAL"" APLICA=""" & 0 & """ />"
        End If
        ' These flags have fixed values whatever the product: APVCAPITAL and APACAPITAL are 0,
        ' APAGOVEN, APAGOACT, APAGOFUT and ASFAVOR are 1.
        getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""APVCAPITAL"" APLICA=""" & 0 & """ />"
        getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""APAGOVEN"" APLICA=""" & 1 & """ />"
        getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""APACAPITAL"" APLICA=""" & 0 & """ />"
        getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""APAGOACT"" APLICA=""" & 1 & """ />"
        getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""APAGOFUT"" APLICA=""" & 1 & """ />"
        getFlagsDefecto = getFlagsDefecto & "<FLAG  NOMBRE=""ASFAVOR"" APLICA=""" & 1 & """ />"

        ' Cuotas ordinarias
        For Each xPagoCuota In xmlPagoCuota.SelectNodes("/PGCUOTA/PCUOTA")
            getFlagsDefecto = getFlagsDefecto & "<FLAG NOMBRE="""
            getFlagsDefecto = getFlagsDefecto & CStr(xPagoCuota.Attributes("NOMBRE").Value)
            getFlagsDefecto = getFlagsDefecto & """ TIPO=""CUOTA"" APLICA="""
            getFlagsDefecto = getFlagsDefecto & CStr(1)
            If CStr(xPagoCuota.Attributes("REGLA").Value.Trim.ToUpper).Equals("MORA") Then
                getFlagsDefecto = getFlagsDefecto & """ MORA=""" & CStr(1) & """/>"
            Else
                getFlagsDefecto = getFlagsDefecto & """ MORA=""" & CStr(0) & """/>"
            End If
        Next
        'Cuotas Politica
        For Each xCuota In xmlPagoPolitica.SelectNodes("PGCUOTA/PCUOTA")
            getFlagsDefecto = getFlagsDefecto & "<FLAG NOMBRE="""
            getFlagsDefecto = getFlagsDefecto & xCuota.Attributes("NOMBRE").Value
            getFlagsDefecto = getFlagsDefecto & """  TIPO=""CUOTA""  " & " APLICA="""
            getFlagsDefecto = getFlagsDefecto & CStr(1)
            getFlagsDefecto = getFlagsDefecto & """  MORA="""
            getFlagsDefecto = getFlagsDefecto & CStr(1)
            getFlagsDefecto = getFlagsDefecto & """ />"
        Next
        ' Pagos totales ordinarios
        For Each xPagoTotal In xmlPagoTotal.SelectNodes("/PGTOTAL/PTOTAL")
            getFlagsDefecto = getFlagsDefecto & "<FLAG NOMBRE="""
            getFlagsDefecto = getFlagsDefecto & xPagoTotal.Attributes("NOMBRE").Value
            getFlagsDefecto = getFlagsDefecto & """ TIPO=""TOTAL"" APLICA="""
            getFlagsDefecto = getFlagsDefecto & CStr(1) & """ MORA="""
            getFlagsDefecto = getFlagsDefecto & CStr(0) & """/>"
        Next
        'Politica de maduradas
        If Not xmlPagoPolitica.SelectSingleNode("PAGOS/POLITICAS/TIPO[@NOMBRE='MADURADAS']") Is Nothing Then
            getFlagsDefecto = getFlagsDefecto & "<FLAG NOMBRE=""MADURADAS"" TIPO=""CUOTA"" APLICA=""" & CStr(1) & """>"
            For Each xCuota In xmlPagoPolitica.SelectNodes("PAGOS/POLITICAS/TIPO[@NOMBRE='MADURADAS']/CONCEPTO")
                getFlagsDefecto = getFlagsDefecto & "<FLG NOMBRE=""" & xCuota.Attributes("NOMBRE").Value & """ TIPO=""CUOTA"" APLICA=""" & xCuota.Attributes("APLICA").Value & """/>"
            Next
            getFlagsDefecto = getFlagsDefecto & "</FLAG>"
        Else
            getFlagsDefecto = getFlagsDefecto & "<FLAG NOMBRE=""MADURADAS"" TIPO=""CUOTA"" APLICA=""" & CStr(0) & """/>"
        End If
    End Function

    ''' <summary>
    ''' Returns the last detail's processing result on success, or an ERROR 10003 document. It
    ''' returns Nothing when a SQL transaction cannot be opened. An exception inside a detail is
    ''' rethrown after deshacerTransaccion.
    ''' </summary>
    Public Function procesarCustodio(ByVal ioProyectoCustodio As ProyCustodio, ByVal sProyectoSerializado As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument
        Dim iContador As Integer = 1
        Dim iTotalControles As Integer = ioProyectoCustodio.Detalle.Count
        Dim iProcesados As Integer = 0
        Dim iAvance As Integer = 0
        Dim iSiguiente As Integer
        Dim SQLconn As System.Data.SqlClient.SqlCommand
        Dim sError As String
        Dim sEstado As String = "P"
        Dim sIdDiarioPapa As String = "0"
        Dim xfdProductos As New XmlDocument

        Dim xResultados As XmlDocument
        Dim xResultadoPRSTMS As New XmlDocument
        Dim xDataSerializada As XmlDocument
        Dim xProcesosEA As XmlDocument

        Dim xError As XmlDocument
        Dim oGsql As New GSQL(gsConexion)

        Dim oPrestamo As PRSTSM
        Dim oTransacc As XmlDocument
        Dim stidoTRX As String
        Dim oDetalleActual As ProYCustodioDetalle
        Dim oProyCustodioDetalle As New ProYCustodioDetalle

        oTransacc = New XmlDocument


        ' The parent journal entry is created only when there are details. With none, the loop
        ' never runs and iContador stays 1, so the method returns 10003.
        If ioProyectoCustodio.Detalle.Count > 0 Then
            sEstado = "H"
            oTransacc = crearTransaccionDiario("0622", 0, TDocUsuarioActual & "-" & UsuarioActual, ioProyectoCustodio.Nombre, "6901", String.Empty, String.Empty, SQLconn, "P", "0", "0", "", "", "", "", "", "")
            ' Nothing here catches this exception, so it leaves the method before any detail is
            ' processed.
            If oTransacc.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then Throw New Exception("Error al crear la transaccion principal del custodio")
            sIdDiarioPapa = oTransacc.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
        End If

        ' Each detail gets its own SQL transaction, so earlier committed details stay committed if
        ' a later one fails.
        For Each oDetalleActual In ioProyectoCustodio.Detalle
            SQLconn = oGsql.crearTransaccion(iContador, sError)
            If SQLconn Is Nothing Then
                oGsql.closeConnection()
                Return Nothing
            End If

            Try
            ' Reset to 1 for every detail, so only an explicit success below clears it.
            iContador = 1
            xResultadoPRSTMS = New XmlDocument
            oProyCustodioDetalle = New ProYCustodioDetalle
            oPrestamo = get_OPrestamoObj(oDetalleActual.IdPrestamo, "")
            oProyCustodioDetalle = get_ProYCustodioC(oDetalleActual.Proyecto, 1, oDetalleActual.IdPrestamo).Detalle.Item(0)

            xfdProductos = empresa_DProductosxFondo(oPrestamo.Producto)
            Dim oProductoNode As XmlNode
            ' The product row is the first row under RESPUESTA. The TrxsPPal lookup below starts
            ' with "//", so it searches the whole document, not only this row.
            oProductoNode = xfdProductos.SelectSingleNode("/RESPUESTA/row")

            Dim xTrxsPrsts As New XmlDocument
            xTrxsPrsts.LoadXml(oProductoNode.SelectSingleNode("//TrxsPPal").InnerXml)

            ' The product must configure a CUSTODIO TRX with a nonblank IDTRX. Otherwise the catch
            ' undoes the transaction and rethrows.
            If xTrxsPrsts.SelectSingleNode("//TRX[@TRX='CUSTODIO']") Is Nothing Then Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            If xTrxsPrsts.SelectSingleNode("//TRX[@TRX='CUSTODIO' and @IDTRX]") Is Nothing Then Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")

            stidoTRX = xTrxsPrsts.SelectSingleNode("//TRX[@TRX='CUSTODIO']").Attributes.GetNamedItem("IDTRX").Value.Trim
            If stidoTRX.Trim.Equals(String.Empty) Then Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")

            '  creamos la transaccion del diario para el custodio
            oTransacc = crearTransaccionDiario(stidoTRX, 0, oPrestamo.TDoc.Trim & "-" & oPrestamo.NDoc.Trim, "CUSTODIO CREDITO No " & oPrestamo.Ctivo, "6901", String.Empty, String.Empty, SQLconn, sEstado, sIdDiarioPapa, "0", "", "", "", "", "", "")

            ' The child entry is created with the parent's IdDiario and state H, set before the
            ' loop. A nonzero ERROR, or a missing IdDiario, CodCtivo or Ctivo, aborts through the
            ' catch.
            If oTransacc.SelectSingleNode("//ERROR").InnerText <> "0" Then Throw New Exception("Error creando transaccion en el diario")
            If oTransacc.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then Throw New Exception("Error al crear la transaccion")
            If oTransacc.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
            If oTransacc.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then Throw New Exception("Error al crear la transaccion")
            Dim sIdDiario As String = oTransacc.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            Dim sCodcTivo As String = oTransacc.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            Dim sCtivo As String = oTransacc.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText


            xDataSerializada = New XmlDocument


            ' SQLconn is passed in, so the custody processing writes inside this detail's
            ' transaction, tied to the child journal id.
            xResultadoPRSTMS = oPrestamo.procesarCustodioPRSTMSV2(oProyCustodioDetalle, ioProyectoCustodio, gsConexion, gsUsuarioActual, IPOrigen, sIdDiario, SQLconn, xDataSerializada)


            xResultados = New XmlDocument
            xProcesosEA = New XmlDocument
            xError = New XmlDocument
            If Not xResultadoPRSTMS.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing Then

                ' VB converts the text to compare it with 0. Non-numeric text throws
                ' InvalidCastException, which reaches the catch and rolls back.
                If xResultadoPRSTMS.SelectSingleNode("/RESPUESTA/ERROR").InnerText = 0 Then
                    ' iContador = 0 records that this detail committed. The block after the loop
                    ' checks it.
                    iContador = 0
                    iSiguiente = 0
                    If iSiguiente = 0 And iContador = 0 Then
                        If Not SQLconn.Transaction Is Nothing Then SQLconn.Transaction.Commit()
                        If SQLconn.Connection.State = ConnectionState.Open Then SQLconn.Connection.Close()
                    Else
                        'marcamos el proyecto con error
                        If Not SQLconn.Transaction Is Nothing Then SQLconn.Transaction.Rollback()
                        If SQLconn.Connection.State = ConnectionState.Open Then SQLconn.Connection.Close()
                        xError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iContador & "</DESCRIPCION></RESPUESTA>")
                    End If
                Else
                    ' The result has a nonzero ERROR: the work is rolled back, the connection is
                    ' closed, and iContador stays 1.
                    If Not SQLconn.Transaction Is Nothing Then SQLconn.Transaction.Rollback()
                    If SQLconn.Connection.State = ConnectionState.Open Then SQLconn.Connection.Close()

                    xError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iContador & "</DESCRIPCION></RESPUESTA>")
                End If
            Else
                ' The result has no ERROR node, so it is treated like a failure.
                If Not SQLconn.Transaction Is Nothing Then SQLconn.Transaction.Rollback()
                If SQLconn.Connection.State = ConnectionState.Open Then SQLconn.Connection.Close()
                xError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iContador & "</DESCRIPCION></RESPUESTA>")
            End If
            Catch ex As Exception
                deshacerTransaccion(SQLconn)
                Throw
            End Try
            'Actualizar Avances
            If Not oProceso Is Nothing Then
                iProcesados = iProcesados + 1
                ' Example: after 3 of 8 details, 3 / 8 * 100 = 37.5, and CInt rounds half to even,
                ' giving 38. The divisor cannot be zero, because the loop runs only when there are
                ' details.
                iAvance = CInt(iProcesados / iTotalControles * 100)
                oProceso.Avance = iAvance
                updateProceso(oProceso)
            End If
        Next
        Try


            ' iContador is reset for each detail, so this branch depends only on the last detail.
            ' If an earlier one failed and the last succeeded, this path is still taken.
            If iContador = 0 Then
                Dim xResTPROCESOX As New XmlDocument

                'obtener el TProcesox (Estado y SubEstado) 
                xResTPROCESOX = get_TprocesosxPrestamo(ioProyectoCustodio.Ctivo, "CUSTODIO")

                ' SubEstado and Estado come from the CUSTODIO process of the project. If either
                ' attribute is missing, it throws and the catch returns 10003.
                ioProyectoCustodio.EstadoA = xResTPROCESOX.SelectSingleNode("/RESPUESTA/TProcesos/@SubEstado").InnerText
                ioProyectoCustodio.EstadoPA = xResTPROCESOX.SelectSingleNode("/RESPUESTA/TProcesos/@Estado").InnerText
                ioProyectoCustodio.Estado = "Ingreso"
                ioProyectoCustodio.EstadoP = "ACTIVO"

                Dim xResultadoCaja As New XmlDocument

                Dim xCategorias As XmlDocument
                xCategorias = New XmlDocument
                xCategorias.LoadXml("<CATEGORIAS/>")
                ' Posts the administrative cash entry for the custody project, dated today, with
                ' an empty CATEGORIAS document.
                xResultadoCaja = caja_AdministrativoProyectos(Now.Date, TDocUsuarioActual, gsUsuarioActual, "", xCategorias, 0, "6901", gsIdKatios, "AEPV", 0, "0504", ioProyectoCustodio.Ctivo, ioProyectoCustodio, "CUSTODIO", "", "", "", "")

                Return xResultadoPRSTMS
            Else
                Dim xParcial As New XmlDocument
                xParcial.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
                Return xParcial
            End If
        Catch ex As Exception
            ' Any failure while updating the state or posting the cash entry gives the same 10003
            ' answer as an unsuccessful last detail.
            Dim xParcial As New XmlDocument
            xParcial.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>ERROR AL ACTUALIZAR EL ESTADO</DESCRIPCION></RESPUESTA>")
            Return xParcial
        End Try
    End Function
End Class
