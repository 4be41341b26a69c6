' Builds accounting entries, amortization rows and batch loan payments for the partial class
' FRNKatios, passing most data as XmlDocument objects with a RESPUESTA root. AplicarContabilidad
' turns each CTA node of a definition document into a CATEGORIAS element and hands the resulting
' list to caja_Transferencia. getXMLDefinicion pulls the TRX definitions for a product from
' empresa_DProductosxFondo. insertAmortizacion writes amortization rows through a stored procedure
' on a command the caller supplies. procPagosProYPagos pays a list of projected payments inside
' one SQL transaction, which it commits at the end or rolls back on any exception.
Imports PrisaDex
Imports ElraZo

Imports System.Xml.XPath
Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization


Partial Public Class FRNKatios

#Region "Declaraciones"
    ' HERRAMIENTAS


    ''' <summary>
    ''' The company id under its other name (gsIdKatios).
    ''' </summary>
    Private ReadOnly Property gsIdLorrinix As String
        Get
            Return gsIdKatios
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Calls SP_ADDAMORTIZACIONDESEMBOLSO once per row on the caller's command, so the rows go to
    ''' whatever connection and transaction the caller has bound to it. On success it returns the
    ''' last procedure response; otherwise it returns an ERROR 10003 document. The function has no
    ''' declared return type, so callers receive an Object.
    ''' </summary>
    Public Function insertAmortizacion(ByVal prst As PRSTSM _
                                       , ByVal xAmortizacion As XmlDocument _
                                       , ByVal xAdicionales As XmlDocument _
                                       , ByVal sIdDiario As String _
                                       , ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand)
        Dim xmlResp As New XmlDocument
        Dim oGSQL As New GSQL(gsConexion)
        Dim campos As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter
        Dim lReturn As Long
        Dim sErr As String
        ' If xAdicionales holds at least one /RESPUESTA/Cuota node, each node becomes one row.
        ' Otherwise one placeholder row is written for each period from 1 to prst.Plazo.
        If Not xAdicionales.SelectSingleNode("/RESPUESTA/Cuota") Is Nothing Then

            For Each anode As XmlNode In xAdicionales.SelectNodes("/RESPUESTA/Cuota")

                ' The same command is reused on every pass, so the parameters are cleared before
                ' they are rebuilt; without the clear, the second Add of each name would give
                ' duplicate parameters.
                oCmdEjecutar.CommandType = CommandType.StoredProcedure
                oCmdEjecutar.Parameters.Clear()
                oCmdEjecutar.CommandText = "SP_ADDAMORTIZACIONDESEMBOLSO"

                campos = oCmdEjecutar.Parameters.Add("@IdLorrinix", System.Data.SqlDbType.Char)
                campos.Value = gsIdLorrinix

                campos = oCmdEjecutar.Parameters.Add("@IdPrestamo", System.Data.SqlDbType.Decimal)
                campos.Value = prst.IdPrestamo

                campos = oCmdEjecutar.Parameters.Add("@TipoDocumento", System.Data.SqlDbType.Char)
                ' Each Cuota node must have TDOc, NoDoc, BANCO, ctaBanc, dias, fechaVencimiento
                ' and capitalVenc children, and XPath matches these names case-sensitively. A
                ' missing child makes SelectSingleNode return Nothing, and reading InnerText then
                ' throws.
                campos.Value = anode.SelectSingleNode("TDOc").InnerText

                campos = oCmdEjecutar.Parameters.Add("@NoDocumento", System.Data.SqlDbType.VarChar)
                campos.Value = anode.SelectSingleNode("NoDoc").InnerText

                campos = oCmdEjecutar.Parameters.Add("@IdDiario", System.Data.SqlDbType.VarChar)
                campos.Value = sIdDiario

                campos = oCmdEjecutar.Parameters.Add("@Banco", System.Data.SqlDbType.VarChar)
                campos.Value = anode.SelectSingleNode("BANCO").InnerText

                campos = oCmdEjecutar.Parameters.Add("@CuentaBancaria", System.Data.SqlDbType.VarChar)
                campos.Value = anode.SelectSingleNode("ctaBanc").InnerText

                campos = oCmdEjecutar.Parameters.Add("@Dias", System.Data.SqlDbType.Int)
                ' These are text values given to typed parameters, so a non-numeric or non-date
                ' string fails when the command runs, not here.
                campos.Value = anode.SelectSingleNode("dias").InnerText

                campos = oCmdEjecutar.Parameters.Add("@ValorNegociacion", System.Data.SqlDbType.Decimal)
                ' The four valuation amounts are always sent as zero, in both branches.
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@ValorFondoR", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@ValorCostos", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@ValorIngreso", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@Cuota", System.Data.SqlDbType.Int)
                ' A Cuota child takes priority over cuotaCorriente. When neither exists, the
                ' InnerText read throws.
                If Not anode.SelectSingleNode("Cuota") Is Nothing Then
                    campos.Value = CInt(anode.SelectSingleNode("Cuota").InnerText)
                Else
                    campos.Value = CInt(anode.SelectSingleNode("cuotaCorriente").InnerText)
                End If

                campos = oCmdEjecutar.Parameters.Add("@FechaVencimiento", System.Data.SqlDbType.Date)
                campos.Value = anode.SelectSingleNode("fechaVencimiento").InnerText

                campos = oCmdEjecutar.Parameters.Add("@CapitalAlVencimiento", System.Data.SqlDbType.Decimal)
                campos.Value = anode.SelectSingleNode("capitalVenc").InnerText

                ' lReturn and sErr receive the status of the call; the loop exit and the result
                ' choice below depend only on them.
                xmlResp = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lReturn, sErr, False)

                ' Stops at the first failing row. Earlier rows have already executed, so undoing
                ' them is left to the caller's transaction.
                If lReturn <> 0 Then Exit For
            Next

            ' Example: with three Cuota nodes, if the second returns lReturn 5, the third is never
            ' sent and the description becomes "5" followed by sErr.
            If lReturn = 0 Then
                Return xmlResp
            Else
                xmlResp.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lReturn & sErr & "</DESCRIPCION></RESPUESTA>")
                Return xmlResp
            End If



        Else
            ' iNCuota only counts the passes; each row gets blank texts and zero amounts. With
            ' Plazo 0 the loop never runs, lReturn stays 0, and an empty XmlDocument is returned.
            For iNCuota As Integer = 1 To prst.Plazo


                oCmdEjecutar.CommandType = CommandType.StoredProcedure
                oCmdEjecutar.Parameters.Clear()
                oCmdEjecutar.CommandText = "SP_ADDAMORTIZACIONDESEMBOLSO"

                campos = oCmdEjecutar.Parameters.Add("@IdLorrinix", System.Data.SqlDbType.Char)
                campos.Value = gsIdLorrinix

                campos = oCmdEjecutar.Parameters.Add("@IdPrestamo", System.Data.SqlDbType.Decimal)
                campos.Value = prst.IdPrestamo

                campos = oCmdEjecutar.Parameters.Add("@TipoDocumento", System.Data.SqlDbType.Char)
                campos.Value = ""

                campos = oCmdEjecutar.Parameters.Add("@NoDocumento", System.Data.SqlDbType.VarChar)
                campos.Value = ""

                campos = oCmdEjecutar.Parameters.Add("@Banco", System.Data.SqlDbType.VarChar)
                campos.Value = ""

                campos = oCmdEjecutar.Parameters.Add("@CuentaBancaria", System.Data.SqlDbType.VarChar)
                campos.Value = ""

                campos = oCmdEjecutar.Parameters.Add("@Dias", System.Data.SqlDbType.Int)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@ValorNegociacion", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@ValorFondoR", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@ValorCostos", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@ValorIngreso", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@Cuota", System.Data.SqlDbType.Int)
                campos.Value = 0

                campos = oCmdEjecutar.Parameters.Add("@FechaVencimiento", System.Data.SqlDbType.Date)
                ' Date.MinValue is sent as the due date for these placeholder rows.
                campos.Value = Date.MinValue

                campos = oCmdEjecutar.Parameters.Add("@CapitalAlVencimiento", System.Data.SqlDbType.Decimal)
                campos.Value = 0

                xmlResp = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lReturn, sErr, False)

                If lReturn <> 0 Then Exit For

            Next

            ' Same result rule as the Cuota branch: the last response on success, or ERROR 10003
            ' with the status and message.
            If lReturn = 0 Then
                Return xmlResp
            Else
                xmlResp.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lReturn & sErr & "</DESCRIPCION></RESPUESTA>")
                Return xmlResp
            End If

        End If

    End Function

    ''' <summary>
    ''' Reads the Trxs attribute of the product's first row, parses it as a TRXS document, and
    ''' selects the TRX entries whose TRX and TIPO attributes both match. In single mode it returns
    ''' the OuterXml of the first match. In multiple mode it returns all matches wrapped in a
    ''' DEFINICION element.
    ''' </summary>
    Public Function getXMLDefinicion(ByVal sTRX As String, ByVal sTipo As String, ByVal sProducto As String, Optional ByVal bMultipleTrx As Boolean = False) As String

        Dim xDoc As New XmlDocument
        Dim xdocD As New XmlDocument
        Dim stDefinicion As String = ""
        Dim xDefinicion As String = "<DEFINICION>"

        ' empresa_DProductosxFondo supplies the product configuration. If it returns Nothing, or
        ' has no row, nothing is matched.
        xDoc = empresa_DProductosxFondo(sProducto)
        If Not xDoc Is Nothing Then
            Dim xRow As XmlNode = xDoc.SelectSingleNode("/RESPUESTA/row")
            If Not xRow Is Nothing Then
                If Not xRow.Attributes("Trxs") Is Nothing Then
                    stDefinicion = xRow.Attributes("Trxs").InnerText
                End If
                ' stDefinicion keeps its empty default when the row has no Trxs attribute, and
                ' loading an empty string throws.
                xdocD.LoadXml(stDefinicion)
                ' sTRX and sTipo are placed inside single-quoted XPath literals, so a value
                ' containing an apostrophe changes the expression.
                For Each ndef As XmlNode In xdocD.SelectNodes("/TRXS/TRX[@TRX='" & sTRX & "' and  @TIPO='" & sTipo & "']")
                    ' ndef is never Nothing inside For Each, so in single mode the first match
                    ' always returns at once.
                    If Not ndef Is Nothing AndAlso bMultipleTrx = False Then
                        Return ndef.OuterXml
                    Else
                        xDefinicion = xDefinicion & ndef.OuterXml
                    End If
                Next
            End If


        End If

        xDefinicion = xDefinicion & "</DEFINICION>"
        ' In single mode this point is reached only when nothing matched, so the caller gets an
        ' empty string rather than an empty DEFINICION element.
        If bMultipleTrx = False Then xDefinicion = ""
        Return xDefinicion

    End Function

    ''' <summary>
    ''' Builds the same CATEGORIAS list as AplicarContabilidad into xResp, but without a command or
    ''' a call to caja_Transferencia.
    ''' </summary>
    Public Function AplicarContabilidadOLD(ByVal xmlDef As XmlDocument, ByVal xmlValores As XmlDocument, ByVal NDocUsuarioActivo As String, ByVal TDocUsuarioActivo As String, ByVal isCuentaOrigen As String, ByVal isBeneficiario As String) As XmlDocument

        Dim xResp As New XmlDocument
        AplicarContabilidadOLD = New XmlDocument
        Dim iContador As Integer = 1
        Dim stResp As String = "<RESPUESTA>"


        Dim sIdTrx As String = ""
        Dim sCodIDTrx As String = ""
        Dim dFecha As DateTime = Now
        Dim sRef As String = ""
        Dim dValor As Decimal = 0

        ' Each parameter is an ATR element under /XMLVALORES/PARAMETROS, keyed by its ID
        ' attribute. A missing one leaves its default. Here the date comes from FECHAS, while
        ' AplicarContabilidad uses FECHAP.
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='IdTRX']") Is Nothing Then
            sIdTrx = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='IdTRX']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='codIdTRX']") Is Nothing Then
            sCodIDTrx = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='codIdTRX']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='FECHAS']") Is Nothing Then
            dFecha = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='FECHAS']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='REF']") Is Nothing Then
            sRef = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='REF']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='Valor']") Is Nothing Then
            dValor = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='Valor']").InnerText
        Else
            dValor = 0
        End If


        If Not xmlDef.DocumentElement Is Nothing Then
            If xmlDef.DocumentElement.ChildNodes.Count > 0 Then

                ' One CATEGORIAS element is written per CTA child of the definition root, numbered
                ' from 1 in document order.
                For Each xnodeCTa As XmlNode In xmlDef.DocumentElement.SelectNodes("CTA")

                    stResp = stResp & "<CATEGORIAS "
                    stResp = stResp & " Id=""" & iContador & """"

                    For Each xAtrib As XmlAttribute In xnodeCTa.Attributes
                        Try
                            ' Attribute names are compared in upper case, so op, Op and OP all
                            ' take the operation branch.
                            Select Case xAtrib.Name.ToUpper


                                Case "OP"
                                    stResp = stResp & " Operacion=""" & xAtrib.InnerText & """"
                                    ' Only DB, in any case, makes the entry a debit; any other
                                    ' operation value credits. The amount always comes from the
                                    ' CTA's Valor attribute, resolved through traerValor against
                                    ' xmlValores.
                                    If xAtrib.InnerText.ToUpper = "DB" Then
                                        stResp = stResp & " Debito=""" & traerValor(xnodeCTa.Attributes("Valor"), xmlValores) & """"
                                        stResp = stResp & " Credito=""" & 0 & """"
                                    Else
                                        stResp = stResp & " Debito=""" & 0 & """"
                                        stResp = stResp & " Credito=""" & traerValor(xnodeCTa.Attributes("Valor"), xmlValores) & """"
                                    End If

                                ' The definition's own ID is dropped, because Id was already
                                ' written from iContador.
                                Case "ID"

                                Case Else
                                    ' Every other attribute, Valor included, is copied under its
                                    ' original name with its value resolved by traerValor.
                                    stResp = stResp & " " & xAtrib.Name & "=""" & traerValor(xAtrib, xmlValores) & """"

                            End Select
                        Catch ex As Exception

                        End Try
                    Next
                    iContador = iContador + 1
                    stResp = stResp & "/> "

                Next
            End If
        End If

        stResp = stResp & "</RESPUESTA>"
        xResp.LoadXml(stResp)
        Dim FchTrx As Date = Now

        Return AplicarContabilidadOLD

    End Function

    ''' <summary>
    ''' Resolves the definition's CTA nodes into a CATEGORIAS list (RTASQL), reads the transaction
    ''' parameters from xmlValores, and posts everything through caja_Transferencia on the caller's
    ''' command. It returns a reparsed copy of that call's XML result.
    ''' </summary>
    Public Function AplicarContabilidad(ByRef xmlDef As XmlDocument _
                                        , ByVal xmlValores As XmlDocument _
                                        , ByVal NDocUsuarioActivo As String _
                                        , ByVal TDocUsuarioActivo As String _
                                        , ByVal isCuentaOrigen As String _
                                        , ByVal isBeneficiario As String _
                                        , ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand _
                                        , ByVal tHerencia As String _
                                        , ByVal sIdSeguimiento As String _
                                        , ByVal isIdDiario As String _
                                        , ByVal isCodCtivo As String _
                                        , ByVal isCtivo As String) As XmlDocument

        Dim xXMLAmortizacion As New XmlDocument
        Dim sIdTrx As String = ""
        Dim sCodIDTrx As String = ""
        Dim sRef As String = ""
        Dim dValor As Decimal


        Dim iContador As Integer = 1
        Dim stResp As String = "<RESPUESTA>"
        Dim RTASQL As New XmlDocument

        ' Any failure to write the trace copy of xmlValores is caught and ignored, so posting
        ' continues either way.
        Try
            xmlValores.Save("C:\Desarrollo\BD\Trace/XMLValores.xml")
        Catch ex As Exception
        End Try

        If Not xmlDef.DocumentElement Is Nothing Then
            If xmlDef.DocumentElement.ChildNodes.Count > 0 Then
                ' Example: CTA OP="db" Valor="V" Cuenta="C" becomes CATEGORIAS Id="1"
                ' Operacion="db" Debito=(V resolved) Credito="0" Valor=(V resolved) Cuenta=(C
                ' resolved). The attributes follow their order in the CTA node.
                For Each xnodeCTa As XmlNode In xmlDef.DocumentElement.SelectNodes("CTA")
                    stResp = stResp & "<CATEGORIAS "
                    stResp = stResp & " Id=""" & iContador & """"
                    For Each xAtrib As XmlAttribute In xnodeCTa.Attributes
                        Try
                            Select Case xAtrib.Name.ToUpper
                                Case "OP"
                                    stResp = stResp & " Operacion=""" & xAtrib.InnerText & """"
                                    If xAtrib.InnerText.ToUpper = "DB" Then
                                        stResp = stResp & " Debito=""" & traerValor(xnodeCTa.Attributes("Valor"), xmlValores) & """"
                                        stResp = stResp & " Credito=""" & 0 & """"
                                    Else
                                        stResp = stResp & " Debito=""" & 0 & """"
                                        stResp = stResp & " Credito=""" & traerValor(xnodeCTa.Attributes("Valor"), xmlValores) & """"
                                    End If
                                Case "ID"
                                Case Else
                                    ' A CTA attribute named Debito, Credito or Operacion would be
                                    ' written twice when OP is present, and the LoadXml below
                                    ' rejects duplicate attributes.
                                    stResp = stResp & " " & xAtrib.Name & "=""" & traerValor(xAtrib, xmlValores) & """"
                            End Select
                        Catch ex As Exception
                        End Try
                    Next
                    iContador = iContador + 1
                    stResp = stResp & "/> "
                Next
            End If
        End If
        stResp = stResp & "</RESPUESTA>"
        ' RTASQL is the account list passed to caja_Transferencia below.
        RTASQL.LoadXml(stResp)
        Dim FchTrx As Date = Now

        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='IdTRX']") Is Nothing Then
            sIdTrx = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='IdTRX']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='codIdTRX']") Is Nothing Then
            sCodIDTrx = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='codIdTRX']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='FECHAP']") Is Nothing Then
            ' The FECHAP text is converted to a Date by VB's implicit conversion. Without FECHAP,
            ' the posting date stays at the current time.
            FchTrx = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='FECHAP']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='REF']") Is Nothing Then
            sRef = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='REF']").InnerText
        End If
        If Not xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='Valor']") Is Nothing Then
            ' The Valor text is converted implicitly to Decimal, so a non-numeric value throws
            ' here.
            dValor = xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='Valor']").InnerText
        Else
            dValor = 0
        End If

        ' xmlValores must contain a Memo ATR, because it is read without a Nothing check. The
        ' empty strings and the 0 fill the arguments this method does not use.
        xXMLAmortizacion.LoadXml(caja_Transferencia( _
                                 FchTrx _
                                            , isBeneficiario _
                                            , xmlValores.SelectSingleNode("/XMLVALORES/PARAMETROS/ATR[@ID='Memo']").InnerText _
                                            , RTASQL _
                                            , dValor _
                                            , isCuentaOrigen _
                                            , "" _
                                            , sRef _
                                            , 0 _
                                            , sIdTrx _
                                            , oCmdEjecutar _
                                            , "" _
                                            , tHerencia _
                                            , sIdSeguimiento _
                                            , isIdDiario _
                                            , isCodCtivo _
                                            , isCtivo).OuterXml)


        Return xXMLAmortizacion

    End Function

    ''' <summary>
    ''' Pays each projected payment detail of oProyPagos in list order, all within one transaction
    ''' from crearTransaccion. Each detail gets a diary transaction, a payment run through
    ''' procesarPagoTrx, and a new detail record. It commits at the end, or rolls back and returns
    ''' ERROR 1 with the message on any exception.
    ''' </summary>
    Public Function procPagosProYPagos(ByVal sValor As Decimal _
                                       , ByVal sPagaduria As String _
                                       , ByVal sUrlStorage As String _
                                       , ByVal sModeloVenta As String _
                                       , ByVal sIUEmpresa As String _
                                       , ByVal sTDocEmpresa As String _
                                       , ByVal sCuentaOrigen As String _
                                       , ByRef oProyPagos As ProyPagos _
                                       , ByVal sIdPapa As String _
                                       , Optional ByRef oProceso As ProcesosEA = Nothing _
                                       , Optional ByVal fPago As String = Nothing) As XmlDocument

        Dim xResp As New XmlDocument
        Dim xResp1 As New XmlDocument
        Dim aResp As Boolean = False
        Dim iResp As Long = 0
        Dim xResp2 As New XmlDocument
        Dim xRespXML As New XmlDocument
        Dim iMax As Long = 0
        Dim dVRestante As Decimal = sValor
        Dim oGsql As New GSQL(gsConexion)
        Dim sResp As String
        ' osSQL carries the open transaction. Every write below uses it, so everything commits or
        ' rolls back together.
        Dim osSQL As SqlClient.SqlCommand = oGsql.crearTransaccion(iResp, sResp)


        ' If no transaction could be started, the connection is closed and Nothing is returned
        ' instead of a RESPUESTA document.
        If osSQL Is Nothing Then
            oGsql.closeConnection()
            Return Nothing
        End If

        Dim oProyPagoDet As PrisaDex.ProYPagoDetalle
        Dim oProyPagoDetNuevo As PrisaDex.ProYPagoDetalle
        'REQ-008-001
        Dim iCantidadLiquidaciones As Integer
        Dim iCantidadProcesados As Decimal = 0.0

        Dim xDominio As New XmlDocument
        Dim sParametros As String
        Dim oPrestamoPago As PRSTSM

        Dim XML_add_Pagos As New XmlDocument
        Dim xSelDP As New XmlDocument

        Dim bContabilizo As Boolean = False
        Dim iAvance As Decimal

        ' A missing detail list becomes empty, so the loop does not run, the count is 0, and the
        ' transaction commits with nothing done.
        If oProyPagos.Detalle Is Nothing Then oProyPagos.Detalle = New List(Of PrisaDex.ProYPagoDetalle)
        iCantidadLiquidaciones = oProyPagos.Detalle.Count

        Try
            For Each oProyPagoDet In (oProyPagos.Detalle)

                ' The loan is loaded again by id; the new detail copies the loan's
                ' ValorCuotaTotal, not the projected detail's Valor.
                oPrestamoPago = get_OPrestamo(oProyPagoDet.IdPrestamo, tipo:="1")

                oProyPagoDetNuevo = New ProYPagoDetalle
                oProyPagoDetNuevo.IdPrestamo = oPrestamoPago.IdPrestamo
                oProyPagoDetNuevo.Valor = oPrestamoPago.ValorCuotaTotal
                oProyPagoDetNuevo.XMLTrx = ""
                oProyPagoDetNuevo.Ctivo = oProyPagos.Ctivo
                oProyPagoDetNuevo.CodCtivo = oProyPagos.CodCtivo

                If Not oPrestamoPago Is Nothing Then

                    ' sValor works as a budget that each detail's Valor consumes in order.
                    dVRestante = dVRestante - oProyPagoDet.Valor

                    ' Example: sValor 100 with details of 60, 30 and 20 pays the first two
                    ' (remaining 40, then 10). The third leaves -10 and is skipped without an
                    ' error.
                    If dVRestante >= 0 Then

                        'REQ-008-001
                        'Si no es enviada la fecha se usa la fecha del sistema
                        If fPago Is Nothing Then
                            ' FPG is the payment date in yyyy/MM/dd format, taken from fPago when
                            ' one is given and from the current date otherwise. VLR is the
                            ' detail's amount.
                            sParametros = "<PARAMETROS><ATRIBUTO ID='FPG'>" & (System.DateTime.Now).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & CDec(oProyPagoDet.Valor) & "</ATRIBUTO>" & _
                                          "<ATRIBUTO ID='AMR'>1</ATRIBUTO>" & _
                                          "<ATRIBUTO ID='AMRS'>1</ATRIBUTO>" & _
                                          "<ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO></PARAMETROS>"
                        Else
                            sParametros = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(fPago).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & CDec(oProyPagoDet.Valor) & "</ATRIBUTO>" & _
                                          "<ATRIBUTO ID='AMR'>1</ATRIBUTO>" & _
                                          "<ATRIBUTO ID='AMRS'>1</ATRIBUTO>" & _
                                          "<ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO></PARAMETROS>"
                        End If
                        xSelDP = empresa_DProductosxFondo(oPrestamoPago.Producto)
                        Dim xSelTrxPgs As XmlNode = xSelDP.SelectSingleNode("/RESPUESTA/row")
                        ' The product's TrxsPPal configuration must hold a PAGOPAGADURIA TRX with
                        ' a non-blank IDTRX; each check throws, and the throw rolls back the whole
                        ' batch.
                        xDominio.LoadXml(xSelTrxPgs.SelectSingleNode("//TrxsPPal").InnerXml)
                        If xDominio.SelectSingleNode("//TRX[@TRX='PAGOPAGADURIA']") Is Nothing Then
                            Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
                        End If
                        If xDominio.SelectSingleNode("//TRX[@TRX='PAGOPAGADURIA' and @IDTRX]") Is Nothing Then
                            Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
                        End If

                        Dim sIdTRXPPal As String = xDominio.SelectSingleNode("//TRX[@TRX='PAGOPAGADURIA']").Attributes.GetNamedItem("IDTRX").Value.Trim()
                        If sIdTRXPPal.Trim().Equals(String.Empty) Then
                            Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
                        End If

                        ' The diary entry is keyed by the PAGOPAGADURIA IDTRX, references the
                        ' borrower as TDoc-NDoc, and is linked to sIdPapa.
                        XML_add_Pagos = crearTransaccionDiario(sIdTRXPPal _
                                                               , oProyPagoDet.Valor _
                                                               , oPrestamoPago.TDoc.Trim + "-" + oPrestamoPago.NDoc.Trim _
                                                               , "PAGO PAGADURIA " + oPrestamoPago.Descripcion _
                                                               , oPrestamoPago.IdPrestamo _
                                                               , String.Empty _
                                                               , String.Empty _
                                                               , osSQL _
                                                               , "H" _
                                                               , sIdPapa _
                                                               , "0" _
                                                               , "" _
                                                               , "" _
                                                               , "" _
                                                               , "" _
                                                               , "" _
                                                               , "")


                        bContabilizo = False
                        ' procesarPagoTrx applies the payment against the loan's plan XML on the
                        ' shared transaction and reports its status in iResp.
                        procesarPagoTrx(TDocUsuarioActual, gsUsuarioActual, aoStorage.VirtualURL, oPrestamoPago.TraerPlanXML(False).OuterXml, sParametros, osSQL, iResp, False, sModeloVenta, sIUEmpresa, sTDocEmpresa, sCuentaOrigen, bContabilizo, False, False, False, False, "", "")

                        'REQ-008-001
                        '----------------------------------------------------------------------------------------------------
                        If Not oProceso Is Nothing Then
                            iCantidadProcesados = iCantidadProcesados + 1
                            ' Progress is the percentage of processed details out of all details:
                            ' for example, 1 of 4 gives 25. It is stored only when it rises above
                            ' the saved Avance, and only when oProceso is given.
                            iAvance = ((iCantidadProcesados * 100) / iCantidadLiquidaciones)
                            If iAvance > CDec(oProceso.Avance) Then
                                oProceso.Avance = iAvance
                                Me.updateProceso(oProceso)
                            End If
                        End If
                        '----------------------------------------------------------------------------------------------------

                        If iResp = 0 Then


                            ' The new detail is recorded only after a successful payment. A
                            ' non-zero status from either step throws, which ends the batch.
                            Call ProyPagoDetalle_add(oProyPagoDetNuevo, osSQL, iResp)

                            If iResp <> 0 Then
                                Throw New Exception("El pago para el prestamo " & oPrestamoPago.IdPrestamo & "no se pudo realizar")
                            End If

                        Else
                            Throw New Exception("El pago para el prestamo " & oPrestamoPago.IdPrestamo & "no se pudo realizar")
                        End If
                    End If

                    ' iMax adds up the status of each detail; the commit below happens only while
                    ' the total is 0.
                    iMax = iMax + iResp

                Else
                    Exit For
                End If

            Next

            ' This point is also reached when a loan lookup returns Nothing and the loop exits
            ' early, so the details paid before it are still committed.
            If iMax = 0 Then

                If iResp <> 0 Then
                    Throw New Exception("No es posible agregar pagos de la pagaduria")
                End If
                ' The success document has ERROR 0; the LISTA text is fixed.
                osSQL.Transaction.Commit()
                xResp2.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> Error</LISTA></RESPUESTA>")

            End If

        Catch ex As Exception
            ' Rollback undoes every diary entry, payment and detail record written in this call.
            osSQL.Transaction.Rollback()
            xResp2.LoadXml("<RESPUESTA><ERROR>1</ERROR><LISTA> " & ex.Message & "</LISTA></RESPUESTA>")
        End Try


        Return xResp2

    End Function

    ''' <summary>
    ''' Serializes oPrestamo to XML through a MemoryStream, then stores iProyPagos with
    ''' proyPagos_add. It returns the same ProyPagos, with CTIVO set to -1 when storing failed.
    ''' </summary>
    Public Function registrar_CambioProYPagos(ByVal oPrestamo As PrisaDex.Prestamos _
                                              , ByVal iProyPagos As PrisaDex.ProyPagos _
                                             ) As PrisaDex.ProyPagos

        Dim oProyPagos_RTA As ProyPagos = iProyPagos

        Dim xResp As New XmlDocument
        Dim oXMLItem As XmlSerializer
        Dim oStream As MemoryStream

        'Serializacion del objeto
        If Not oPrestamo Is Nothing Then
            oXMLItem = New XmlSerializer(GetType(PrisaDex.Prestamos))
            oStream = New MemoryStream()
            Try
                ' The stream is rewound to position 0 after serializing, because Load reads from
                ' the current position and would otherwise find nothing.
                oXMLItem.Serialize(oStream, oPrestamo)

                oStream.Flush()
                oStream.Seek(0, SeekOrigin.Begin)

                xResp.Load(oStream)
            Finally
                If Not oStream Is Nothing Then oStream.Dispose()
            End Try
        End If
        'Fin serializacion

        Dim oProyPagosRTA As XmlDocument = proyPagos_add(oProyPagos_RTA)
        Dim oResp As New AdminXml(oProyPagosRTA)

        ' ERROR is converted to a number before the comparison, so a value such as "00" also
        ' counts as success.
        If CLng(oResp.XmlTraerValor("/RESPUESTA/ERROR")) <> "0" Then
            ' CTIVO -1 is how the caller learns that storing failed, since no error document is
            ' returned.
            oProyPagos_RTA.CTIVO = -1
        End If

        Return oProyPagos_RTA

    End Function

End Class
