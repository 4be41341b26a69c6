' Applies one payment to a loan held by this partial class and returns the accounting document it
' builds, serialized as XML. It reads the amount and date from the parameter document and loads
' the product's payment rules and transaction templates. It then follows one of three paths: a
' direct capital payment, a post-payment balance that goes straight to aplicarSaldoAFavor, or the
' instalment path. The instalment path fetches the due instalments, picks a transaction template
' and distributes the amount over each instalment it applies. Along the way it updates the shared
' PRSTMSSALDOS balances and oDetalle, and calls procesar for each posting.
Imports System
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Partial Public Class PRSTSM

#Region "Atributos"

#End Region

#Region "Metodos"

    ''' <summary>
    ''' xParametros must carry ATRIBUTO nodes with ID VLR and FPG. isAbonoCapital is tested before
    ''' isPostPagoSaldo, so it wins when both are set. lError is the error code that the ofrnK calls
    ''' and procesar receive by reference. The result is xPagoTotal.OuterXml, which stays
    ''' "&lt;PAGO/&gt;" on paths that build no accounting document.
    ''' </summary>
    Function pagoV1(ByVal xParametros As XmlDocument, ByVal bAplicaSF As Boolean, ByVal isAbonoCapital As Boolean, ByVal isPostPagoSaldo As Boolean, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal xDoc As String, ByVal isCuentaOrigen As String, ByVal isPostPago As Boolean, ByVal oCmdEjecutar As SqlCommand,
                    ByRef lError As Long, Optional ByVal bPagoPuente As Boolean = False, Optional ByVal bPagoCAnteriores As Boolean = False) As String

        ' bTrace is fixed to True, so both trace writes below run on every call.
        Dim bTrace As Boolean = True
        Dim sEstado As String

        If (bTrace) Then Trace.we7Trace.GetInstance.escribir(1, "Libranza " & Ctivo, "Pago Entro")
        Dim vlrAPagar As Decimal
        ' A missing VLR node raises a NullReferenceException, and text CDec cannot parse makes it
        ' throw; both happen before any balance changes.
        vlrAPagar = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        Dim fpg As Date
        ' FPG is the payment date. It is compared with FechaInicial to choose the path and is
        ' later stored as FechaUltimoPago for every instalment applied.
        fpg = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        If (bTrace) Then Trace.we7Trace.GetInstance.escribir(1, "Libranza " & Ctivo & " Pago Fecha " & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, "Pago")
        ' ofrnK gives access to the fund-level queries and postings, and OCPrestamo points it back
        ' at this loan.
        Dim ofrnK As FRNLorrinix = New FRNLorrinix(gsIdLorrinix) With {.OCPrestamo = Me}
        Dim xProductos As XmlDocument = New XmlDocument
        Dim xPagoTotal As XmlDocument = New XmlDocument
        ' Starting from an empty PAGO root means the Return at the end always has a document, even
        ' when no template was loaded.
        xPagoTotal.LoadXml("<PAGO/>")
        Dim idDiarioPagoCorriente As String = ""
        Dim idDiarioPagoTotal As String = ""

        ' A product document already held in XProductoO is reused; only when it is Nothing is it
        ' queried through the current command.
        If (XProductoO Is Nothing) Then
            xProductos = ofrnK.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xProductos = XProductoO
        End If
        Dim xReglas As XmlDocument = New XmlDocument
        Dim xTrxs As XmlDocument = New XmlDocument

        ' The product row stores the payment rules and the transaction templates as XML text
        ' inside its Pagos and Trxs attributes. Each is parsed into its own document, and a
        ' missing row or attribute throws here.
        xReglas.LoadXml(xProductos.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xTrxs.LoadXml(xProductos.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
        ' MTAMORA and NOCUOTASAFAVOR are required rules, and a missing one throws. NOCUOTASAFAVOR
        ' is converted implicitly from text to Integer.
        Dim sMetodologiaM As String = xReglas.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
        Dim iNoCuotasSF As Integer = xReglas.DocumentElement.SelectSingleNode("Regla[@ID='NOCUOTASAFAVOR']").Attributes.GetNamedItem("Valor").Value
        Dim bAplicaSFCuota As Boolean = False
        ' APLICASFCUOTA is optional and defaults to False when the rule is absent.
        If xReglas.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']") IsNot Nothing Then
            bAplicaSFCuota = CBool(xReglas.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']").Attributes.GetNamedItem("Valor").Value)
        End If
        ' The value -1 is kept unless the payment comes from the balance in favour; it is passed
        ' unchanged to aplicarSaldoAFavor.
        Dim decOriginalVlrAPagar As Decimal = -1
        Dim sIdTipoCuotas As String = String.Empty
        Dim sIdMetodoCuotas As String = String.Empty
        Dim oGlobales As Globales = Globales.GetInstance

        ' When paying from the balance in favour, the VLR from the parameters is discarded and
        ' SaldoAFavor becomes both the amount and the original amount.
        If (bAplicaSF) Then
            vlrAPagar = PRSTMSSALDOS.SaldoAFavor
            decOriginalVlrAPagar = PRSTMSSALDOS.SaldoAFavor
        End If

        Dim bMetodoCliente As Boolean = True

        Dim iCuota As Integer = 0

        ' iCuota takes Cpagadas only while SCActual is nonzero; otherwise it stays 0 for the
        ' barrerConcepto calls.
        If (Not PRSTMSSALDOS.SCActual = 0) Then
            iCuota = PRSTMSSALDOS.Cpagadas
        End If

        ' For a capital payment of 200,000 on a SaldoCapital of 1,000,000, the balance becomes
        ' 800,000. The change is recorded as a DB on SaldoCapital plus an update of SaldoCapitalR.
        If (isAbonoCapital) Then
            oDetalle = New ADetalle()
            Me.PRSTMSSALDOS.SaldoCapital = Me.PRSTMSSALDOS.SaldoCapital - CDbl(vlrAPagar)
            ' The date shown is FechaInicial moved Cpagadas - 1 months; with Cpagadas = 3 that is
            ' FechaInicial plus two months.
            oDetalle.addValor("SaldoCapital", "DB", vlrAPagar, "", PRSTMSSALDOS.Cpagadas, CStr(FechaInicial.AddMonths(PRSTMSSALDOS.Cpagadas - 1)), "", "", "0", "")
            oDetalle.addValor("SaldoCapitalR", "ACTUALIZACION", PRSTMSSALDOS.SaldoCapital, "", Me.iCuota, CStr(FechaInicial.AddMonths(PRSTMSSALDOS.Cpagadas - 1)), "", "", "0", "")
            oDetalle = oDetalle
            ' The fund sequence comes back as text, and the digits before the first dash are taken
            ' as the diary id. For example, "4512-A" gives 4512, and text without a dash is
            ' converted whole.
            Dim sCtivo As String = ofrnK.get_CtivoFondo("0806", oCmdEjecutar, lError)
            idDiarioPagoCorriente = CLng(sCtivo.Split("-"c)(0))
            Dim sGlosaC As String = Descripcion & " DESTINO CARTERA"
            Dim xContabilidad As XmlDocument = New XmlDocument
            ' The posting is built with a zero value, and the current SaldoAFavor is passed
            ' alongside.
            xContabilidad = ofrnK.aplicarContabilidadE("0806", sGlosaC, Decimal.Zero, sNDUsuarioActivo, sTDUsuarioActivo, Me, oCmdEjecutar, lError, "GIRO", xTrxs, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, fpg, xParametros, Nothing, PRSTMSSALDOS.SaldoAFavor, "0")
            ' Any nonzero lError stops the capital payment before procesar runs.
            If (lError <> 0) Then
                Throw New Exception(lError)
            End If
            ' procesar receives the IdDiario returned by the accounting response, not the id read
            ' from the fund sequence above.
            Me.procesar("0806", xContabilidad.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes.Item("IdDiario").Value, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

        ElseIf isPostPagoSaldo Then
            ' A post-payment balance bypasses the instalment logic completely. The whole amount
            ' goes to aplicarSaldoAFavor with its last two flags False.
            Me.aplicarSaldoAFavor(vlrAPagar, iNoCuotasSF, bAplicaSF, decOriginalVlrAPagar, oCmdEjecutar, lError, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, fpg, xParametros, False, False)
        Else
            Dim bCuotaAPagoCuotaAnteriores As Boolean

            ' The instalment path is skipped only when the payment date is before FechaInicial and
            ' APLICASFCUOTA is off. In that case the full amount falls through to the closing
            ' aplicarSaldoAFavor call.
            If (fpg < Me.FechaInicial AndAlso Not bAplicaSFCuota) Then
                bCuotaAPagoCuotaAnteriores = False
            Else
                bCuotaAPagoCuotaAnteriores = True
            End If

            If (bCuotaAPagoCuotaAnteriores) Then
                ' A zero or negative amount skips all instalment work and reaches the closing
                ' aplicarSaldoAFavor call unchanged.
                If (vlrAPagar > 0) Then

                    Dim oPagoPu As XmlDocument = New XmlDocument

                    ' The returned document lists the instalments due under CUOTAAPAGAR; its child
                    ' count decides between the instalment loop and the no-instalment branch.
                    oPagoPu = ofrnK.get_OPrestamoPagoTrx(sTDUsuarioActivo, sNDUsuarioActivo, sUrlStorage, xDoc, xParametros.OuterXml, oCmdEjecutar, lError, Nothing, Nothing, False)

                    ' When no instalment is due, only SFD books the amount here. For any other
                    ' IdLorrinix the full amount reaches the closing aplicarSaldoAFavor call.
                    If (oPagoPu.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0) Then
                        ' The type and method strings handed here are the values the template
                        ' lookups below match on. A False result throws the mixed type and method
                        ' exception further down.
                        If (validarTipoCuotas(oPagoPu, sIdTipoCuotas, sIdMetodoCuotas)) Then
                            Dim xNodoTrx As XmlNode

                            'validacion para los pagos de operacines del convenio
                            Dim nrecaudo As Integer = 0
                            ' The collection case needs exactly one Pagos/Pago node whose Accion
                            ' attribute equals @CRECAUDO, compared without regard to case.
                            If xParametros.DocumentElement.SelectNodes("Pagos/Pago").Count = 1 AndAlso
                               ((Not xParametros.DocumentElement.SelectNodes("Pagos/Pago")(0).Attributes.GetNamedItem("Accion") Is Nothing) AndAlso
                               xParametros.DocumentElement.SelectNodes("Pagos/Pago")(0).Attributes.GetNamedItem("Accion").Value.ToUpper.Equals("@CRECAUDO")) Then
                                'valida si es una cuenta con recaudo para validar la trx 
                                nrecaudo = 1
                            End If

                            ' The Integer flag is read as a Boolean, so 1 takes the collection
                            ' branch and 0 does not.
                            If (nrecaudo) Then 'pago para cuentas con recaudo
                                Dim sCuenta As String
                                Dim KDueñoCaudo As String
                                Dim sKAsociada As String
                                Dim KDueñoPrestamo As String

                                sCuenta = xParametros.DocumentElement.SelectNodes("Pagos/Pago")(0).Attributes.GetNamedItem("Cuenta").Value
                                Dim TipoPago As String
                                ' TIPOPAGO is required only on this collection path; a missing
                                ' node throws.
                                TipoPago = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TIPOPAGO']").InnerText


                                'Determina el kasociada dueños de la cuenta o producto al cual se hace el recaudo 
                                KDueñoCaudo = ofrnK.get_CuentaId(sCuenta).SelectSingleNode("RESPUESTA/Cuentas").Attributes.Item("KAsociada").Value

                                ' KAsociada on the product row identifies the company that owns
                                ' the loan, and it is trimmed before being compared in the XPath.
                                KDueñoPrestamo = xProductos.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("KAsociada").Value.Trim

                                ' The method is always "3" for collection payments. Only the type
                                ' changes: FONDO for fund payments, otherwise the owning company's
                                ' KAsociada.
                                If TipoPago = "FONDO" Then
                                    sIdTipoCuotas = "FONDO"
                                    sIdMetodoCuotas = "3"
                                Else
                                    sIdTipoCuotas = KDueñoPrestamo
                                    sIdMetodoCuotas = "3"
                                End If


                                sKAsociada = xProductos.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("KAsociada").Value.Trim
                                ' The template must match both the originating company and the
                                ' collecting company, at level '*'.
                                xNodoTrx = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='" & sIdTipoCuotas & "' and @METODO='" & sIdMetodoCuotas & "' and @NIVEL='*' and @EMPORIGINADORA='" & KDueñoPrestamo & "' and  @EMPRECAUDA='" & KDueñoCaudo & "' ]")
                            Else

                                ' When more than one instalment is due, the level '*' template is
                                ' used; a single due instalment uses the level '1' template.
                                If (oPagoPu.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 1) Then
                                    xNodoTrx = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='" & sIdTipoCuotas & "' and @METODO='" & sIdMetodoCuotas & "' and @NIVEL='*' ]")
                                Else
                                    xNodoTrx = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='" & sIdTipoCuotas & "' and @METODO='" & sIdMetodoCuotas & "' and @NIVEL='1'  ]")
                                End If
                            End If

                            ' When no template matches, the payment is refused with an exception
                            ' instead of being posted.
                            If xNodoTrx IsNot Nothing Then
                                ' Every instalment applied in the loop below shares this one
                                ' accounting document and this one diary id.
                                xPagoTotal = Me.crearXmlPagoContabilidad(xNodoTrx.OuterXml)
                                Dim sCtivo As String = ofrnK.get_CtivoFondo("0806", oCmdEjecutar, lError)
                                idDiarioPagoTotal = CLng(sCtivo.Split("-"c)(0))
                                xPagoTotal.DocumentElement.Attributes.GetNamedItem("Diario").Value = idDiarioPagoTotal
                                Dim xContabilidad As XmlDocument = New XmlDocument
                                Dim xNodoPago As XmlNode
                                Dim iNoControlcuotaT As Integer
                                Dim iNoControlcuota As Integer
                                Dim bAplicarPagoCuota As Boolean
                                Dim dValorACapitalizarFondo As Decimal
                                ' Both counters start at Cpagadas. iNoControlcuota grows by one
                                ' for each applied instalment whose state is not 5 and is written
                                ' back to Cpagadas after each one.
                                iNoControlcuota = Me.PRSTMSSALDOS.Cpagadas
                                iNoControlcuotaT = Me.PRSTMSSALDOS.Cpagadas
                                bMetodoCliente = True

                                For Each oNodo As XmlNode In oPagoPu.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
                                    oDetalle = New ADetalle()
                                    ' Only states 1, 3, 4 and 5 can be applied; an instalment in
                                    ' any other state is left untouched.
                                    Dim iEstado As Integer = oNodo.Attributes.GetNamedItem("Estado").Value
                                    bAplicarPagoCuota = False
                                    Select Case iEstado
                                        Case 3, 1 '3 cuota Actualizacion
                                            ' States 1, 3 and 5 are applied only while more than
                                            ' 1000 remains. With 800 left, for example, the
                                            ' instalment is skipped.
                                            If vlrAPagar > 1000 Then
                                                bAplicarPagoCuota = True
                                            End If

                                        Case 5
                                            If vlrAPagar > 1000 AndAlso iEstado = 5 Then
                                                bAplicarPagoCuota = True
                                            End If
                                    End Select

                                    ' A state 4 instalment needs the remaining amount to reach
                                    ' ValorCuotaTotal and must not be a post-payment.
                                    If vlrAPagar >= ValorCuotaTotal AndAlso vlrAPagar > 1000 AndAlso iEstado = 4 AndAlso Not isPostPago Then
                                        bAplicarPagoCuota = True

                                    End If

                                    ' When paying from the balance in favour, a state 4 instalment
                                    ' is applied even if the amount does not cover
                                    ' ValorCuotaTotal.
                                    If bAplicaSF AndAlso vlrAPagar > 1000 AndAlso iEstado = 4 AndAlso Not isPostPago Then
                                        bAplicarPagoCuota = True
                                    End If
                                    If bAplicarPagoCuota Then
                                        ' The amount is captured before distribution, so the Total
                                        ' detail records what was available on entry to this
                                        ' instalment.
                                        dValorACapitalizarFondo = vlrAPagar
                                        ' Each applied instalment gets its own payment node,
                                        ' seeded with that instalment's CAPFONDO value and placed
                                        ' under TRXIngreso.
                                        xNodoPago = Me.crearNodoPagoContabilidad(xPagoTotal, oNodo.Attributes.GetNamedItem("CAPFONDO").Value)
                                        xPagoTotal.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(xNodoPago)
                                        ' PIncorporacion is the amount as a percentage of the full
                                        ' instalment: 500,000 against a ValorCuotaTotal of 250,000
                                        ' gives 200.
                                        Me.PIncorporacion = (vlrAPagar / ValorCuotaTotal) * 100
                                        ' The mora step runs first, then the concepts in this
                                        ' fixed sequence. All of them share vlrAPagar, xNodoPago
                                        ' and the current oDetalle, so reordering them changes the
                                        ' sequence in which concepts are handled for the
                                        ' instalment.
                                        aplicarMetodologiaMora(sMetodologiaM, oNodo, vlrAPagar, bAplicaSF, bMetodoCliente, xNodoPago, True)
                                        barrerConcepto("TotalSanciones", bAplicaSF, iCuota, bMetodoCliente, oNodo, vlrAPagar, xNodoPago, False)
                                        barrerConcepto("Aporte", bAplicaSF, iCuota, bMetodoCliente, oNodo, vlrAPagar, xNodoPago, False)
                                        barrerConcepto("Seguro", bAplicaSF, iCuota, bMetodoCliente, oNodo, vlrAPagar, xNodoPago, False)
                                        barrerConcepto("Aval", bAplicaSF, iCuota, bMetodoCliente, oNodo, vlrAPagar, xNodoPago, False)
                                        barrerConcepto("Interes", bAplicaSF, iCuota, bMetodoCliente, oNodo, vlrAPagar, xNodoPago, False)
                                        barrerConcepto("Capital", bAplicaSF, iCuota, bMetodoCliente, oNodo, vlrAPagar, xNodoPago, False)
                                        oDetalle.addValor("Total", "ACTUALIZACION", dValorACapitalizarFondo, "", CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value), oNodo.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")

                                        ' A KPAGADO detail exists only if a capital amount was
                                        ' recorded for this instalment. At this point SaldoCapital
                                        ' has not yet been reduced for it.
                                        If oDetalle.getXMLActualizacion.SelectSingleNode("DETALLES/DETALLE[@NOMBRE='KPAGADO']") IsNot Nothing Then
                                            ' With SaldoCapital 900, Capital 100 and KPAGADO 40,
                                            ' the reconstructed value is 960. If CapitalSolicitado
                                            ' is 950, the plain SaldoCapital of 900 is recorded
                                            ' instead.
                                            If PRSTMSSALDOS.SaldoCapital + CDec(oNodo.Attributes.GetNamedItem("Capital").Value) - CDbl(oDetalle.getXMLActualizacion.SelectSingleNode("DETALLES/DETALLE[@NOMBRE='KPAGADO']").Attributes("VALOR").Value) > CapitalSolicitado Then
                                                oDetalle.addValor("SaldoCapitalR", "ACTUALIZACION", PRSTMSSALDOS.SaldoCapital, "", CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value), oNodo.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                                            Else
                                                oDetalle.addValor("SaldoCapitalR", "ACTUALIZACION", PRSTMSSALDOS.SaldoCapital + CDec(oNodo.Attributes.GetNamedItem("Capital").Value) - CDbl(oDetalle.getXMLActualizacion.SelectSingleNode("DETALLES/DETALLE[@NOMBRE='KPAGADO']").Attributes("VALOR").Value), "", CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value), oNodo.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                                            End If

                                        End If
                                        ' A state 5 instalment is paid without counting as a paid
                                        ' instalment and without lowering SaldoCapital.
                                        If iEstado <> 5 Then
                                            iNoControlcuota = iNoControlcuota + 1
                                            oDetalle.addValor("CPagadas", "DB", 1, "", CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value), oNodo.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                                            ' SaldoCapital drops by the instalment's full Capital
                                            ' attribute, not by the KPAGADO amount.
                                            Me.PRSTMSSALDOS.SaldoCapital = Me.PRSTMSSALDOS.SaldoCapital - CDec(oNodo.Attributes.GetNamedItem("Capital").Value)
                                            oDetalle.addValor("SaldoCapital", "CR", CDec(oNodo.Attributes.GetNamedItem("Capital").Value), "", CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value), oNodo.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                                        End If
                                        ' The detail stores the new sum of the four SCA components
                                        ' and carries the previous SCActual as its second value,
                                        ' before SCActual is overwritten.
                                        oDetalle.addValor("SCActual", "ACTUALIZACION", PRSTMSSALDOS.SCAK + PRSTMSSALDOS.SCAI + PRSTMSSALDOS.SCAS + PRSTMSSALDOS.SCAA, PRSTMSSALDOS.SCActual, CInt(oNodo.Attributes.GetNamedItem("NoCuota").Value), oNodo.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                                        PRSTMSSALDOS.SCActual = PRSTMSSALDOS.SCAK + PRSTMSSALDOS.SCAI + PRSTMSSALDOS.SCAS + PRSTMSSALDOS.SCAA
                                        PRSTMSSALDOS.Cpagadas = iNoControlcuota
                                        ' These balance fields are rewritten on every applied
                                        ' instalment, so after the loop they reflect the last one.
                                        PRSTMSSALDOS.FechaUltimoPago = fpg
                                        Dim sGlosaC As String = Descripcion & " CUOTA " & oNodo.Attributes.GetNamedItem("NoCuota").Value & Nombre
                                        xNodoPago.Attributes.GetNamedItem("Memo").Value = sGlosaC
                                        ' Each applied instalment is processed immediately with
                                        ' the shared diary id, using the oDetalle built for that
                                        ' instalment.
                                        Me.procesar("0806", idDiarioPagoTotal, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                                    End If

                                Next
                                ' Only for SFD is any amount left after the loop posted here. It
                                ' goes through pagoAbono after the template is switched to level
                                ' '*'.
                                If IdLorrinix.ToUpper.Equals("SFD") Then
                                    If vlrAPagar > 0 Then
                                        ' The current TRX template is removed before the level '*'
                                        ' one is imported, so the document keeps a single TRX
                                        ' child.
                                        xPagoTotal.DocumentElement.RemoveChild(xPagoTotal.DocumentElement.SelectSingleNode("TRX"))
                                        xPagoTotal.DocumentElement.AppendChild(xPagoTotal.ImportNode(xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGO' and @TIPO='" & sIdTipoCuotas & "' and @METODO='" & sIdMetodoCuotas & "' and @NIVEL='*' ]"), True))
                                        Dim dSaldoAFav As Decimal
                                        xNodoPago = Me.crearNodoPagoContabilidad(xPagoTotal, 0)
                                        xPagoTotal.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(xNodoPago)
                                        ' vlrAPagar is zeroed after pagoAbono, so the closing
                                        ' aplicarSaldoAFavor call receives nothing for SFD.
                                        pagoAbono(xParametros, IUEmpresa, TDocIUEmpresa, oCmdEjecutar, lError, idDiarioPagoTotal, xNodoPago, vlrAPagar, dSaldoAFav)
                                        vlrAPagar = 0
                                        ' A positive dSaldoAFav is posted on a separate node
                                        ' marked PAGOSALDOFAVOR, which carries the same figure in
                                        ' all three totals.
                                        If dSaldoAFav > Decimal.Zero Then
                                            xNodoPago = Me.crearNodoPagoContabilidad(xPagoTotal, 0)
                                            xPagoTotal.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(xNodoPago)
                                            xNodoPago.Attributes.GetNamedItem("OperacionC").Value = "PAGOSALDOFAVOR"
                                            xNodoPago.Attributes.GetNamedItem("SFavorABC").Value = dSaldoAFav
                                            xNodoPago.Attributes.GetNamedItem("TotalC").Value = dSaldoAFav
                                            xNodoPago.Attributes.GetNamedItem("TotalCCorriente").Value = dSaldoAFav
                                        End If
                                    End If
                                    ' A paid-off loan gets a fresh detail that moves IdEstado from
                                    ' its old value to TERMINADO, and then one more procesar call.
                                    If Me.PRSTMSSALDOS.SaldoCapital <= 0.0 Then
                                        oDetalle = New ADetalle()
                                        oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", IdEstado, 0, Date.Now, "", "", "0", "")
                                        IdEstado = "TERMINADO"
                                        Me.procesar("0806", idDiarioPagoTotal, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                                    End If
                                End If

                                ' This runs for every IdLorrinix once the instalment loop
                                ' finishes, not only for SFD.
                                ofrnK.updEstadoTRX(oCmdEjecutar, IdLorrinix, IdPrestamo, lError, sEstado)
                            Else
                                Throw New Exception("No se existe configuración para el tipo de pago")
                            End If
                        Else
                            Throw New Exception("No se permite hacer pagos de diferente Tipo y Metodo")
                        End If
                    Else
                        ' With no instalments due, only SFD books the amount here. If
                        ' ValorCuotaCorriente is 300,000 and NOCUOTASAFAVOR is 2, an amount of
                        ' 600,000 or more goes to capital, and anything less is stored as a
                        ' balance in favour.
                        If IdLorrinix.ToUpper.Equals("SFD") Then
                            Dim xNodoTrx As XmlNode
                            If vlrAPagar >= (ValorCuotaCorriente * iNoCuotasSF) Then
                                ' The level '1' PAGOCAPITALCLIENTE template is required; without
                                ' it the capital payment is refused.
                                xNodoTrx = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGOCAPITALCLIENTE' and @NIVEL='1']")
                                If xNodoTrx IsNot Nothing Then
                                    Dim dValorPagoCSF As Decimal
                                    dValorPagoCSF = Decimal.Zero

                                    xPagoTotal = Me.crearXmlPagoContabilidad(xNodoTrx.OuterXml)
                                    Dim sCtivo As String = ofrnK.get_CtivoFondo("0806", oCmdEjecutar, lError)
                                    idDiarioPagoTotal = CLng(sCtivo.Split("-"c)(0))
                                    xPagoTotal.DocumentElement.Attributes.GetNamedItem("Diario").Value = idDiarioPagoTotal
                                    Dim xNodoPago As XmlNode
                                    xNodoPago = Me.crearNodoPagoContabilidad(xPagoTotal, 0)
                                    xPagoTotal.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(xNodoPago)
                                    ' pagoAbono receives the whole amount, and vlrAPagar is
                                    ' cleared afterwards so the closing call adds nothing more.
                                    pagoAbono(xParametros, IUEmpresa, TDocIUEmpresa, oCmdEjecutar, lError, idDiarioPagoTotal, xNodoPago, vlrAPagar, dValorPagoCSF)
                                    vlrAPagar = 0
                                    If dValorPagoCSF > Decimal.Zero Then
                                        ' A leftover dValorPagoCSF swaps the template for the
                                        ' level '*' one and posts the leftover as PAGOSALDOFAVOR.
                                        xPagoTotal.DocumentElement.RemoveChild(xPagoTotal.DocumentElement.SelectSingleNode("TRX"))
                                        xPagoTotal.DocumentElement.AppendChild(xPagoTotal.ImportNode(xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGOCAPITALCLIENTE' and @NIVEL='*' ]"), True))
                                        ' NIVEL is set to '*' explicitly on the imported TRX.
                                        xPagoTotal.DocumentElement.SelectSingleNode("TRX").Attributes.GetNamedItem("NIVEL").Value = "*"
                                        xNodoPago = Me.crearNodoPagoContabilidad(xPagoTotal, 0)
                                        xPagoTotal.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(xNodoPago)
                                        xNodoPago.Attributes.GetNamedItem("OperacionC").Value = "PAGOSALDOFAVOR"
                                        xNodoPago.Attributes.GetNamedItem("SFavorABC").Value = dValorPagoCSF
                                        xNodoPago.Attributes.GetNamedItem("TotalC").Value = dValorPagoCSF
                                        xNodoPago.Attributes.GetNamedItem("TotalCCorriente").Value = dValorPagoCSF
                                    End If
                                    If Me.PRSTMSSALDOS.SaldoCapital <= 0.0 Then
                                        oDetalle = New ADetalle()
                                        oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", IdEstado, 0, Date.Now, "", "", "0", "")
                                        IdEstado = "TERMINADO"
                                        Me.procesar("0806", idDiarioPagoTotal, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                                    End If
                                Else
                                    Throw New Exception("No se existe configuración para Abonos a Capital")
                                End If
                            Else
                                ' Amounts below the threshold use the PAGOSALDOAFAVOR template,
                                ' and the amount is posted entirely as a balance in favour.
                                xNodoTrx = xTrxs.SelectSingleNode("//TRXS/TRX[@TRX='PAGOSALDOAFAVOR']")
                                If xNodoTrx IsNot Nothing Then
                                    xPagoTotal = Me.crearXmlPagoContabilidad(xNodoTrx.OuterXml)
                                    Dim sCtivo As String = ofrnK.get_CtivoFondo("0806", oCmdEjecutar, lError)
                                    idDiarioPagoTotal = CLng(sCtivo.Split("-"c)(0))
                                    xPagoTotal.DocumentElement.Attributes.GetNamedItem("Diario").Value = idDiarioPagoTotal
                                    Dim xNodoPago As XmlNode
                                    xNodoPago = Me.crearNodoPagoContabilidad(xPagoTotal, 0)
                                    xPagoTotal.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(xNodoPago)
                                    ' The node's three totals are set to the whole amount.
                                    xNodoPago.Attributes.GetNamedItem("SFavorABC").Value = vlrAPagar
                                    xNodoPago.Attributes.GetNamedItem("TotalC").Value = vlrAPagar
                                    xNodoPago.Attributes.GetNamedItem("TotalCCorriente").Value = vlrAPagar
                                    ' The node's grandparent is updated next. Its SFavorABC is
                                    ' replaced, while TotalC and TotalCCorriente are increased: a
                                    ' TotalC of "0" plus 150,000 becomes 150000.
                                    xNodoPago.ParentNode.ParentNode.Attributes.GetNamedItem("SFavorABC").Value = vlrAPagar
                                    xNodoPago.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value = xNodoPago.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value + vlrAPagar
                                    xNodoPago.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value = xNodoPago.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value + vlrAPagar
                                    oDetalle = New ADetalle()
                                    ' The balance-in-favour movement is recorded as a DB against
                                    ' the current Cpagadas, dated with the payment date.
                                    oDetalle.addValor("SaldoAFavor", "DB", vlrAPagar, "", Me.PRSTMSSALDOS.Cpagadas, fpg, "", "", "0", "")
                                    oDetalle = oDetalle
                                    Me.procesar("0806", idDiarioPagoTotal, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                                    ' The amount is cleared after processing so the closing
                                    ' aplicarSaldoAFavor call does not book it a second time.
                                    vlrAPagar = 0
                                Else
                                    Throw New Exception("No se existe configuración para Abonos a Capital")
                                End If
                            End If

                        End If

                    End If
                End If
            End If
            'Aplicar Pago A Saldo A Favor
            Me.aplicarSaldoAFavor(vlrAPagar, iNoCuotasSF, bAplicaSF, decOriginalVlrAPagar, oCmdEjecutar, lError, IUEmpresa, TDocIUEmpresa, xDoc, isCuentaOrigen, fpg, xParametros, bMetodoCliente, bPagoCAnteriores)

        End If


        ' Callers get the serialized accounting document, or the bare PAGO root when no template
        ' was loaded.
        Return xPagoTotal.OuterXml
    End Function

#End Region

End Class
