' Reverses a loan journal entry. For each header of the original journal it rebuilds a detail
' transaction with the debit and credit sides swapped, winds the loan's balances, state properties
' and per-concept totals back, and hands the header to procesar under the reverse journal id. Data
' comes as XML from the FRNLorrinix business object (product rules, loan concepts, header rows and
' detail rows) and flows into PRSTMSSALDOS, instance properties, the concepts document and an
' ADetalle builder. The concepts document is edited in place across all headers, so later lines
' and every procesar call see the totals left by earlier lines. Errors come back through the ByRef
' lError and dError pair, and lError must be 0 on entry for any work to happen.
Imports System.Xml
Imports System.Xml.Serialization

Imports PrisaDex
Imports System.Data.SqlClient
Imports IDAutomation.BarCode.LinearBarCode
Imports Fachada

Partial Public Class PRSTSM

    ''' <summary>
    ''' sIdDiario is the journal being reversed and sIdDiarioRV is the journal id stamped on the
    ''' reversal. oCmdEjecutar is the command shared by every business call, so all reads and writes
    ''' go through one connection. The function has no Return statement, so its String result is
    ''' always Nothing. Callers read lError and dError instead, where 4000 marks any exception
    ''' caught below.
    ''' </summary>
    Public Function procesarReverso(ByVal sIdDiario As String, ByVal isConexion As String,
                                    ByVal oCmdEjecutar As SqlCommand, ByVal sIdTRX As String,
                                    ByVal sIdDiarioRV As String,
                                    Optional ByRef lError As Long = 0L,
                                    Optional ByRef dError As String = "") As String

        Dim oDetalleTrx As New ADetalle
        Dim oGSQL As New GSQL(isConexion)
        ' All data access goes through this one business object, keyed by gsIdLorrinix, and the
        ' same instance serves every header and line.
        Dim oNegocio As New FRNLorrinix(gsIdLorrinix)


        Dim oCmd As New SqlClient.SqlParameter

        Dim cOrdenPagosMora As String = String.Empty

        Dim bTipo As Boolean

        Dim xFConceptos As XmlDocument
        Dim xCConceptos As New XmlDocument

        Dim xProducto As New XmlDocument
        Dim xProductoCobro As XmlDocument
        ' A product document already cached on the instance in XProductoO is reused; otherwise it
        ' is fetched for Me.Producto with the shared command.
        If XProductoO Is Nothing Then
            xProducto = oNegocio.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xProducto = XProductoO
        End If


        xProductoCobro = New XmlDocument
        ' The product row may carry a Pagos attribute holding a nested rules document. Its MTAMORA
        ' rule value, tested below as "1", "2" or "3", decides how default-interest totals are
        ' reversed. Without Pagos, cOrdenPagosMora stays empty and none of those cases fires. This
        ' step runs before the Try, so a Pagos document without an MTAMORA rule throws to the
        ' caller instead of setting lError.
        If xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos") IsNot Nothing Then
            xProductoCobro.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
            cOrdenPagosMora = xProductoCobro.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
        End If


        Dim bCta2 As Boolean = False


        xFConceptos = New XmlDocument

        ' Becomes True once an adjustment line reports failure, is never reset, and is passed to
        ' every later procesar call.
        Dim bError_Codigo_Concepto As Boolean = False

        ' Starts as an empty RESPUESTA root. addCPagadasAJ fills it for adjustment lines, and it
        ' is passed to every procesar call.
        xCConceptos.LoadXml("<RESPUESTA/>")

        Try


            ' Current concept rows for the loan. Their SC, PAGADO and TOTAL attributes are
            ' rewritten in place below, so this document carries running totals across all headers
            ' and lines.
            xFConceptos = DirectCast(oNegocio.get_VConceptosPrestamo(Me.IdPrestamo, oCmdEjecutar), XmlDocument)


            ' lError is the caller's incoming value. A nonzero code skips the whole reversal
            ' without touching dError.
            If lError = 0 Then

                Dim iContador As Integer
                Dim iItem As Integer


                Dim xCtaDoc As XmlDocument

                Dim xDetalleEncabezado As XmlDocument

                ' Each PRSTMSENC node is one header of the original journal. iItem holds their
                ' count so the last header can be flagged for procesar.
                xDetalleEncabezado = DirectCast(oNegocio.get_DetallePrestamoEncabezado(sIdDiario, oCmdEjecutar), XmlDocument)
                iItem = xDetalleEncabezado.DocumentElement.SelectNodes("PRSTMSENC").Count

                For Each xNodeEncab As XmlNode In xDetalleEncabezado.DocumentElement.SelectNodes("PRSTMSENC")
                    ' Once procesar or a business call sets lError, the remaining headers are
                    ' skipped. iContador then never reaches iItem, so no call is marked as the
                    ' last one.
                    If lError = 0 Then
                        oDetalleTrx = New ADetalle

                        Dim dNombreCuentaEncabezado As String = "<CONCEPTOS>"

                        ' Attribute text is converted implicitly to Long and Decimal. A missing
                        ' attribute or non-numeric text throws and ends in the catch with lError
                        ' 4000.
                        Dim iCtivoEncabezado As Long = xNodeEncab.Attributes.GetNamedItem("Ctivo").Value.Trim
                        Dim lCodCTivoEncabezado As Long = xNodeEncab.Attributes.GetNamedItem("CodCtivo").Value.Trim

                        ' IdTrx and IdEncabezado identify the original transaction and header. The
                        ' header id also selects the detail rows fetched next.
                        Dim dIdTRX As String = xNodeEncab.Attributes.GetNamedItem("IdTrx").Value.Trim
                        Dim dIdEncabezado As String = xNodeEncab.Attributes.GetNamedItem("IdEncabezado").Value.Trim
                        Dim dReferenciaK As String = xNodeEncab.Attributes.GetNamedItem("Referencia").Value.Trim

                        Dim dValorEncab As Decimal = xNodeEncab.Attributes.GetNamedItem("Valor").Value.Trim

                        ' The header is added again with its original amount, the reference
                        ' prefixed by "RV ", and bound to the reverse journal sIdDiarioRV.
                        oDetalleTrx.addEValor(dIdEncabezado, dIdTRX, dValorEncab, 0D, 0, "RV " & dReferenciaK, sIdDiarioRV, IdPrestamo, lCodCTivoEncabezado, iCtivoEncabezado)


                        'Detalle del encabezado qe se va a reversar...

                        xCtaDoc = DirectCast(oNegocio.get_DetallePrestamo(sIdDiario, dIdEncabezado, oCmdEjecutar), XmlDocument)

                        For Each xdNodeL As XmlNode In xCtaDoc.DocumentElement.SelectNodes("PrstmsDetalle")
                            ' These working values are reset for every line. dValor holds the
                            ' debit, dValorS the credit, and iValor the signed amount applied to
                            ' balances. bCta1 marks a state-restore line instead of an amount
                            ' line.
                            Dim dValor As Double = 0
                            Dim iValor As Double = 0
                            Dim dValorS As Double = 0
                            Dim iCuota As Integer = 0


                            Dim bCta1 As Boolean = False

                            Dim dNombreCuenta As String = String.Empty
                            Dim dvActual As String = String.Empty
                            Dim dvAnterior As String = String.Empty


                            ' Ends as DB, CR or ACTUALIZACION and is posted with the line.
                            Dim dTipo As String

                            ' Only lines whose Impuesto attribute is missing, empty or "0" are
                            ' reversed. A line with any other tax marker is skipped entirely: it
                            ' is neither applied to balances nor posted.
                            If (xdNodeL.Attributes.GetNamedItem("Impuesto") IsNot Nothing AndAlso (xdNodeL.Attributes.GetNamedItem("Impuesto").Value.Trim = "" Or xdNodeL.Attributes.GetNamedItem("Impuesto").Value.Trim = "0")) _
                               Or xdNodeL.Attributes.GetNamedItem("Impuesto") Is Nothing Then


                                If xdNodeL.Attributes.GetNamedItem("NombreCuenta") IsNot Nothing Then
                                    dNombreCuenta = xdNodeL.Attributes.GetNamedItem("NombreCuenta").Value

                                    ' An original credit is reversed as a debit and enters the
                                    ' balances as a positive amount.
                                    If xdNodeL.Attributes.GetNamedItem("Credito") IsNot Nothing Then


                                        dTipo = "DB"

                                        dValorS = xdNodeL.Attributes.GetNamedItem("Credito").Value
                                        If dValorS <> 0 Then
                                            iValor = dValorS

                                        End If

                                    End If

                                    ' An original debit is reversed as a credit and enters the
                                    ' balances negated. dTipo becomes CR when the debit is nonzero
                                    ' or there was no credit, so a line with both amounts zero
                                    ' starts as CR. Example: Credito 200 and Debito 0 give DB and
                                    ' iValor 200; Credito 0 and Debito 150 give CR and iValor
                                    ' -150; when both are nonzero the debit decides both the type
                                    ' and the amount.
                                    If xdNodeL.Attributes.GetNamedItem("Debito") IsNot Nothing Then


                                        dValor = xdNodeL.Attributes.GetNamedItem("Debito").Value
                                        If dValor <> 0 OrElse dValorS = 0 Then dTipo = "CR"
                                        If dValor <> 0 Then
                                            iValor = dValor * -1
                                        End If


                                    End If

                                    ' Account names are matched case-insensitively. State
                                    ' accounts, shown by a line with both amounts zero, restore
                                    ' the previous value from EAnterior and keep Estado as the
                                    ' current one. Balance accounts add the signed iValor to
                                    ' PRSTMSSALDOS or to instance totals.
                                    Select Case dNombreCuenta.ToUpper
                                        Case "DBCPAGADASVENTA"

                                            ' A zero-amount line is a state snapshot. bCta1
                                            ' switches the posting at the end of the loop to
                                            ' record the previous and current values instead of an
                                            ' amount.
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If
                                            ' Called for every DBCPAGADASVENTA line. For a line
                                            ' with amounts, dvActual is still empty when it is
                                            ' passed here.
                                            oNegocio.updateReversoCuotaVentaXFondo(dvActual, IdPrestamo, oCmdEjecutar)

                                        Case "FECHAULTIMOPAGO"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If

                                            ' dvAnterior is filled only for zero-amount lines. For
                                            ' lines with amounts, IsDate fails and the date is
                                            ' left unchanged.
                                            If IsDate(dvAnterior) Then PRSTMSSALDOS.FechaUltimoPago = CDate(dvAnterior)

                                        Case "FECHAINICIAL"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If

                                            If IsDate(dvAnterior) Then Me.FechaInicial = CDate(dvAnterior)

                                        Case "SCACTUAL"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If

                                            ' IsNumeric guards the restore, so an empty or
                                            ' non-numeric previous value leaves SCActual
                                            ' unchanged.
                                            If IsNumeric(dvAnterior) Then PRSTMSSALDOS.SCActual = dvAnterior

                                        Case "PARAMETROS"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If


                                            ' This assignment has no check. Whatever text
                                            ' EAnterior held replaces Parametros, and on a line
                                            ' with amounts the empty dvAnterior is assigned.
                                            Me.Parametros = dvAnterior

                                        Case "SALDODESEMBOLSADO"
                                            ' iValor is positive for a reversed credit and
                                            ' negative for a reversed debit. For example, an
                                            ' original SALDOCAPITAL line with Debito 100 lowers
                                            ' SaldoCapital by 100.
                                            Me.SaldoDesembolsado += iValor

                                        Case "SALDOCAPITAL"
                                            PRSTMSSALDOS.SaldoCapital += iValor

                                        Case "CPAGADAS"
                                            PRSTMSSALDOS.Cpagadas += iValor

                                        Case "CPAGADASAJ"
                                            If xdNodeL.Attributes.GetNamedItem("Memo") IsNot Nothing Then
                                                ' addCPagadasAJ receives the Memo text, the signed
                                                ' amount, the adjustment document and bTipo. bTipo
                                                ' is assigned nowhere else in this method. When it
                                                ' is False after the call, bError_Codigo_Concepto
                                                ' becomes True and stays True for every later
                                                ' header.
                                                addCPagadasAJ(xdNodeL.Attributes.GetNamedItem("Memo").Value, iValor, xCConceptos, bTipo)
                                                If Not bTipo Then bError_Codigo_Concepto = True  '' Este Es el If de Negativo - Positivo para quitar la Cuenta de Ajuste.
                                            End If
                                        Case "CCAUSADAS"
                                            PRSTMSSALDOS.Ccausadas += iValor


                                        Case "CPAGADASF"
                                            PRSTMSSALDOS.CPagadasF += iValor

                                        Case "SALDOAFAVOR"
                                            PRSTMSSALDOS.SaldoAFavor += iValor


                                        Case "SKFONDEADOR"
                                            PRSTMSSALDOS.SKFondeador += iValor


                                        Case "SALDOTITULOS"
                                            PRSTMSSALDOS.SaldoTitulos += iValor

                                        Case "VALORCUOTACORRIENTE"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If

                                            If IsNumeric(dvAnterior) Then Me.ValorCuotaCorriente = dvAnterior

                                        Case "VALORCUOTATOTAL"

                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If

                                            If IsNumeric(dvAnterior) Then Me.ValorCuotaTotal = dvAnterior

                                        Case "INTERES"

                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If

                                            ' CDbl and CInt run only after IsNumeric accepts the
                                            ' text, so the conversion cannot fail here.
                                            If IsNumeric(dvAnterior) Then Me.Interes = CDbl(dvAnterior)

                                        Case "PLAZO"

                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                            End If

                                            If IsNumeric(dvAnterior) Then Me.Plazo = CInt(dvAnterior)


                                        Case "IDESTADO"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                ' For these state accounts the property is assigned
                                                ' only inside the zero-amount branch, so a line with
                                                ' amounts leaves it unchanged.
                                                Me.IdEstado = dvAnterior
                                            End If
                                        Case "SUBESTADO"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                Me.SubEstado = dvAnterior
                                            End If

                                        Case "TDOCFONDEADOR"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                Me.TDocFondeador = dvAnterior
                                            End If

                                        Case "NDOCFONDEADOR"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                Me.NDocFondeador = dvAnterior
                                            End If

                                        Case "IDPROYECTOVENTA"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                Me.IdProyectoVenta = dvAnterior
                                            End If

                                        Case "IDCUENTAORDEN"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                Me.IdCuentaOrden = dvAnterior
                                            End If

                                        Case "CODCTIVOCOMPRA"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                Me.CodCtivoCompra = dvAnterior
                                            End If

                                        Case "CTIVOCOMPRA"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                Me.CtivoCompra = dvAnterior
                                            End If

                                        Case "CPAGADASFVC"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                ' The VC variants overwrite the balance with the
                                                ' previous value instead of adding iValor.
                                                PRSTMSSALDOS.CPagadasF = dvAnterior
                                            End If


                                        Case "SKFONDEADORVC"
                                            If dValor = 0 AndAlso dValorS = 0 Then
                                                dTipo = "ACTUALIZACION"
                                                bCta1 = True

                                                If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                PRSTMSSALDOS.SKFondeador = dvAnterior
                                            End If


                                        Case "TPROCESOS"

                                            ' A TPROCESOS line triggers the process reversal keyed
                                            ' by the new journal, the original journal and the
                                            ' incoming transaction id.
                                            reversarTProcesos(sIdDiarioRV, sIdDiario, sIdTRX)

                                        Case "IDPROCPAGOLIQUIDACION"
                                            ' The Estado attribute is read without a null check.
                                            ' If it is missing the call throws, and the catch
                                            ' reports lError 4000.
                                            oNegocio.reversarPagoLiquidacion(oCmdEjecutar, lError, xdNodeL.Attributes.GetNamedItem("Estado").Value, Me.gsIdPrestamo)


                                        Case "FCONFIRMACION"

                                            ' This loop is not limited to the current line. Every
                                            ' IdDiario line of the same header has its Estado
                                            ' passed on, so a header with several FCONFIRMACION
                                            ' lines repeats these calls.
                                            For Each xdNodeD As XmlNode In xCtaDoc.DocumentElement.SelectNodes("PrstmsDetalle[@NombreCuenta='IdDiario']")
                                                oNegocio.reversarFechaConfirmacion(oCmdEjecutar, lError, xdNodeD.Attributes.GetNamedItem("Estado").Value)
                                            Next

                                        Case "IDGENLIQUIDACION"

                                            oNegocio.reversarGeneracionLiquidacion(oCmdEjecutar, lError, xdNodeL.Attributes.GetNamedItem("Estado").Value, Me.gsIdPrestamo)

                                        ' The remaining names are either per-concept accounts
                                        ' matched in xFConceptos or loan charges matched in
                                        ' PrestamosCargos.
                                        Case Else
                                            Select Case dNombreCuenta.ToUpper
                                                Case "IMTOTAL"

                                                    ' Under MTAMORA rule "1" the amount is zeroed, so
                                                    ' default interest is neither added nor posted with
                                                    ' a value. Under "2" or "3" it is added to IMTOTAL
                                                    ' and the account is renamed IKTOTAL, so the concept
                                                    ' lookup and posting below use IKTOTAL. Any other
                                                    ' value, including empty, changes neither.
                                                    Select Case cOrdenPagosMora
                                                        Case "1"
                                                            iValor = 0
                                                        Case "2"
                                                            PRSTMSSALDOS.IMTOTAL += iValor
                                                            dNombreCuenta = "IKTOTAL"
                                                        Case "3"
                                                            PRSTMSSALDOS.IMTOTAL += iValor
                                                            dNombreCuenta = "IKTOTAL"
                                                    End Select


                                                Case "SCAI"
                                                    PRSTMSSALDOS.SCAI += iValor
                                                Case "SCAK"
                                                    PRSTMSSALDOS.SCAK += iValor
                                                Case "IPAGADO"
                                                    PRSTMSSALDOS.IPAGADO += iValor
                                                Case "KPAGADO"
                                                    PRSTMSSALDOS.KPAGADO += iValor
                                            End Select
                                            If Not dNombreCuenta.Trim.ToUpper = "IMTOTAL" AndAlso dNombreCuenta.Contains("TOTAL") AndAlso dNombreCuenta.StartsWith("I") Then
                                                Select Case cOrdenPagosMora
                                                    Case "1"
                                                        iValor = 0
                                                    Case "2"
                                                    Case "3"
                                                End Select
                                            End If
                                            bCta2 = False
                                            ' The concept is looked up in up to three tries. First
                                            ' it is matched by SIGLA after removing TOTAL, PAGADO
                                            ' and SCA: IKTOTAL gives IK, KPAGADO gives K, and SCAI
                                            ' gives I. Second it is matched by exact NOMBRE, which
                                            ' sets bCta2. Third, for TOTAL names only, TOTAL is
                                            ' removed and the first letter dropped.
                                            Dim xConceptoA As XmlNode = xFConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@SIGLA='" & dNombreCuenta.ToUpper.Replace("TOTAL", "").Replace("PAGADO", "").Replace("SCA", "") & "']")
                                            If xConceptoA Is Nothing AndAlso xFConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & dNombreCuenta.ToUpper & "']") IsNot Nothing Then
                                                xConceptoA = xFConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & dNombreCuenta.ToUpper & "']")
                                                bCta2 = True
                                            End If
                                            ' For example, IKTOTAL becomes K here. A name equal to
                                            ' TOTAL leaves an empty string, Substring(1) then
                                            ' throws, and the catch reports it.
                                            If xConceptoA Is Nothing AndAlso dNombreCuenta.ToUpper.Contains("TOTAL") Then
                                                xConceptoA = xFConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@SIGLA='" & dNombreCuenta.ToUpper.Replace("TOTAL", "").Substring(1) & "']")
                                            End If

                                            If Not xConceptoA Is Nothing Then


                                                ' The name decides which concept column changes.
                                                ' PAGADO, or any NOMBRE match, adjusts PAGADO;
                                                ' otherwise TOTAL adjusts TOTAL; otherwise SCA
                                                ' adjusts SC; anything else adjusts PAGADO. The
                                                ' order matters for names carrying several markers.
                                                ' Each branch first appends a CONCEPTO element
                                                ' showing the value after the change, then writes
                                                ' the same sum into xFConceptos.
                                                If dNombreCuenta.ToUpper.Trim.ToUpper.Contains("PAGADO") Or bCta2 Then

                                                    dNombreCuentaEncabezado &= "<CONCEPTO NOMBRE=""" & xConceptoA.Attributes("NOMBRE").Value & """ SIGLA=""" & xConceptoA.Attributes("SIGLA").Value & """ SC=""" & CDec(xConceptoA.Attributes("SC").Value) & """ PAGADO=""" & CDec(xConceptoA.Attributes("PAGADO").Value) + iValor & """ TOTAL=""" & CDec(xConceptoA.Attributes("TOTAL").Value) & """  />"

                                                    ' The attribute holds text, so VB converts it to a
                                                    ' number for += and stores the sum back as text. For
                                                    ' example, PAGADO "500" with iValor -120 becomes
                                                    ' "380".
                                                    xConceptoA.Attributes("PAGADO").Value += iValor

                                                ElseIf dNombreCuenta.ToUpper.Trim.ToUpper.Contains("TOTAL") Then

                                                    dNombreCuentaEncabezado &= "<CONCEPTO NOMBRE=""" & xConceptoA.Attributes("NOMBRE").Value & """ SIGLA=""" & xConceptoA.Attributes("SIGLA").Value & """ SC=""" & CDec(xConceptoA.Attributes("SC").Value) & """ PAGADO=""" & CDec(xConceptoA.Attributes("PAGADO").Value) & """ TOTAL=""" & CDec(xConceptoA.Attributes("TOTAL").Value) + iValor & """  />"

                                                    xConceptoA.Attributes("TOTAL").Value += iValor

                                                ElseIf dNombreCuenta.ToUpper.Trim.ToUpper.Contains("SCA") Then
                                                    dNombreCuentaEncabezado &= "<CONCEPTO NOMBRE=""" & xConceptoA.Attributes("NOMBRE").Value & """ SIGLA=""" & xConceptoA.Attributes("SIGLA").Value & """ SC=""" & CDec(xConceptoA.Attributes("SC").Value) + iValor & """ PAGADO=""" & CDec(xConceptoA.Attributes("PAGADO").Value) & """ TOTAL=""" & CDec(xConceptoA.Attributes("TOTAL").Value) & """  />"

                                                    xConceptoA.Attributes("SC").Value += iValor
                                                Else

                                                    'sin sufijo sumar al pagado

                                                    dNombreCuentaEncabezado &= "<CONCEPTO NOMBRE=""" & xConceptoA.Attributes("NOMBRE").Value & """ SIGLA=""" & xConceptoA.Attributes("SIGLA").Value & """ SC=""" & CDec(xConceptoA.Attributes("SC").Value) & """ PAGADO=""" & CDec(xConceptoA.Attributes("PAGADO").Value) + iValor & """ TOTAL=""" & CDec(xConceptoA.Attributes("TOTAL").Value) & """  />"

                                                    xConceptoA.Attributes("PAGADO").Value += iValor

                                                End If
                                            Else


                                                ' An empty PrestamosCargos list is replaced by
                                                ' lPrestamosCargosA before matching, and later lines
                                                ' then reuse that list.
                                                If PrestamosCargos.Count = 0 Then PrestamosCargos = lPrestamosCargosA

                                                ' Charges are matched by trimmed, case-insensitive
                                                ' name, and every matching charge is updated, not
                                                ' only the first.
                                                For Each pcargo As PrisaDex.PrestamosCargos In PrestamosCargos
                                                    If dNombreCuenta.ToUpper.Trim = pcargo.Nombre.ToUpper.Trim Then

                                                        If dValor = 0 AndAlso dValorS = 0 Then
                                                            dTipo = "ACTUALIZACION"
                                                            bCta1 = True

                                                            If xdNodeL.Attributes.GetNamedItem("Estado") IsNot Nothing Then dvActual = xdNodeL.Attributes.GetNamedItem("Estado").Value
                                                            If xdNodeL.Attributes.GetNamedItem("EAnterior") IsNot Nothing Then dvAnterior = xdNodeL.Attributes.GetNamedItem("EAnterior").Value
                                                            ' A previous value that is not numeric sets the
                                                            ' charge to 0. A line that carries an amount
                                                            ' leaves the charge as it is.
                                                            If IsNumeric(dvAnterior) Then pcargo.Valor = dvAnterior Else pcargo.Valor = 0
                                                        End If


                                                    End If
                                                Next


                                            End If
                                    End Select
                                End If


                                If xdNodeL.Attributes.GetNamedItem("NoCuota") IsNot Nothing Then
                                    iCuota = xdNodeL.Attributes.GetNamedItem("NoCuota").Value
                                End If

                                ' Amount lines are posted with the absolute amount, and dTipo
                                ' carries the sign. For example, iValor -150 is posted as 150 with
                                ' type CR.
                                If Not bCta1 Then
                                    If iValor < 0 Then iValor *= -1

                                    oDetalleTrx.addValor(dNombreCuenta, dTipo, iValor, "", iValor, Me.IdPrestamo, Me.gsNDoc, Me.gsTDoc, "0", "")
                                Else

                                    ' State lines are posted with the previous value, the current
                                    ' value and a zero amount.
                                    oDetalleTrx.addValor(dNombreCuenta, dTipo, dvAnterior, dvActual, 0, Me.IdPrestamo, Me.gsNDoc, Me.gsTDoc, "0", "")

                                End If
                            End If

                        Next

                        ' Counts only headers that got this far while lError stayed 0.
                        iContador += 1

                        Dim bBreakMasivos As Boolean = False
                        Dim bUnicoE As Boolean = False


                        ' Both flags are set together only for the last header, so procesar is
                        ' told which call closes the reversal.
                        If iContador = iItem Then
                            bBreakMasivos = True
                            bUnicoE = True

                        End If

                        dNombreCuentaEncabezado &= "</CONCEPTOS>"


                        ' The instance's oDetalle is pointed at this header's builder before
                        ' procesar runs. A fresh ADetalle per header keeps lines of different
                        ' headers apart.
                        oDetalle = oDetalleTrx

                        ' Each header is processed under its original transaction id and the
                        ' reverse journal. The concept list built from the already-edited
                        ' xFConceptos, the adjustment document and the concept error flag are
                        ' passed with it.
                        procesar(dIdTRX, sIdDiarioRV, oCmdEjecutar, lError, bBreakMasivos, bUnicoE, getConceptosxFondo(xFConceptos), "", xCConceptos, bError_Codigo_Concepto)

                    End If

                Next
                ' These two calls run after the loop whether or not a header set lError, because
                ' the only check was made before the loop.
                reversarPrstmsCC(sIdDiario)

                oNegocio.updEstadoTRX(oCmdEjecutar, gsIdLorrinix, Me.IdPrestamo, lError, "")
            End If


        Catch ex As Exception
            ' Any exception inside the Try, whether from a conversion, an XPath query or a
            ' business call, is reported as code 4000 with its message. Changes already made
            ' through the shared command are not undone in this method.
            lError = 4000
            dError = ex.Message
        End Try

    End Function

End Class
