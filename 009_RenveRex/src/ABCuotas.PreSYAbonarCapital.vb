' Adds two members to the partial ABCuotas class: the PRE stage of the installment sweep, which
' decides what amount reaches future installments, and the MetodPago principal-payment step. preS
' reads flags from the parameter document and checks each policy with validarPolitica. It then
' calls pagarCS for future installments, optionally tags a credit balance, and always finishes
' with limpiarCS. abonarCapital changes the balances and detail of the loan held in oPrstm, and
' may close the loan before it persists the result through procesar.
Imports System.Xml
Imports System.Data.SqlClient
Imports Trace

Partial Public Class ABCuotas
    Implements MetodPago


    Private Function preS(ByVal xDoc As XmlDocument, ByVal xParametros As XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As XmlDocument
        'Validación de pagos adelantados
        Dim oPagoCuotasFuturas As XmlDocument
        Dim lPermiteMovimiento As Boolean = True
        Dim lAbonoCapital As Boolean = False
        Dim dSaldoCapital As Decimal = -1


        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Pre Entro")
        ' VLR is converted implicitly from text to Decimal, so a missing node raises
        ' NullReferenceException and non-numeric text fails the conversion.
        Dim dValorPago As Decimal = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText

        ' When ASFCUOTA applies, the loan's credit balance replaces the incoming amount. For
        ' example, VLR 500 with SaldoAFavor 120 makes the payment 120.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value = True Then
            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            dValorPago = oPrstm.PRSTMSSALDOS.SaldoAFavor
            lAbonoCapital = True
            dSaldoCapital = oPrstm.PRSTMSSALDOS.SaldoAFavor
        End If

        ' An applied ABCAPITAL flag sets the amount to 0, so the later pagarCS call for future
        ' installments receives nothing to distribute.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']").Attributes("APLICA").Value = True Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
                dValorPago = 0
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If
        End If


        '**************************************************************
        'Politica Aplica abono a capital 1 cuota futura
        '**************************************************************
        If Me.validarPolitica("PRE", "APFCAPITAL", xParametros, oCmdEjecutar, False, False, Nothing) AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']") Is Nothing Then
            ' This is reached only when the APFCAPITAL policy passes and its flag node exists,
            ' because AndAlso short-circuits. This re-query therefore cannot hit a missing node.
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']").Attributes("APLICA").Value = True Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
                dValorPago = 0
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If
        End If

        '**************************************************************
        'Politica Pago de cuotas futuras
        '**************************************************************
        If Me.validarPolitica("PRE", "APAGOFUT", xParametros, oCmdEjecutar, False, False, Nothing) AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']").Attributes("APLICA").Value = True Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Entro")
                ' The result of paying future installments becomes the document this method
                ' returns. If this policy does not apply, oPagoCuotasFuturas stays Nothing here.
                oPagoCuotasFuturas = Me.pagarCS(xDoc, xParametros, "FUTURAS", dValorPago, lPermiteMovimiento, oCmdEjecutar, lError, Nothing)
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Salio")
            End If
        End If

        '**************************************************************
        'Politica saldo a favor
        '**************************************************************
        If Me.validarPolitica("PRE", "ASFAVOR", xParametros, oCmdEjecutar, False, False, Nothing) AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']").Attributes("APLICA").Value = True Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Entro")
                ' With no future-payment result, or an empty one, the incoming document is used in
                ' its place.
                If oPagoCuotasFuturas Is Nothing Then
                    oPagoCuotasFuturas = xDoc
                End If
                If oPagoCuotasFuturas.OuterXml = "" Then
                    oPagoCuotasFuturas = xDoc
                Else
                    ' When CUOTAAPAGAR has children, the current payment amount is stored as
                    ' SAFavor on its last child. After ASFCUOTA with a balance of 120, that child
                    ' gets SAFavor="120".
                    If xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then
                        Dim oAtr As XmlAttribute
                        oAtr = oPagoCuotasFuturas.CreateAttribute("SAFavor")
                        oAtr.Value = dValorPago
                        Dim octuota As XmlNode = xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Item(xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count - 1)
                        octuota.Attributes.Append(oAtr)
                    End If
                End If
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
            End If
        End If

        ' Runs whichever policies applied, with the same FUTURAS mode and amount given to pagarCS.
        Me.limpiarCS(oPagoCuotasFuturas, xParametros, "FUTURAS", dValorPago, lPermiteMovimiento, oCmdEjecutar, lError, Nothing)


        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Pre Salio")

        ' Returns Nothing when neither APAGOFUT nor ASFAVOR applied.
        Return oPagoCuotasFuturas

    End Function

    ''' <summary>
    ''' Realiza el abono a capital al prestamo
    ''' </summary>
    ''' <returns>XmlDocument</returns>
    Private Overloads Function abonarCapital(xParametros As XmlDocument, ByRef dValorPago As Decimal, ByRef xContabilidad As XmlDocument, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, lIdiario As Long) As XmlDocument Implements MetodPago.abonarCapital
        ' The FRNKatios instance is bound to the loan and is only used to load product data when
        ' the loan has none cached.
        Dim oKatios As New FRNKatios(oPrstm.IdKatios)
        oKatios.OCPrestamo = oPrstm
        Dim dtFPagos As Date = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim XCabeceraLocal, XdetalleLocal As String
        Dim XDetalle As New XmlDocument
        Dim oADetalle As New ADetalle
        Dim XCabecera As String
        Dim Ndoc As String

        Dim Tdoc As String
        Dim IUEMP As String
        Dim TDOCIUEMP As String
        Dim CORIGEN As String
        Dim REF As String
        REF = ""
        ' REF is optional; it defaults to empty and is otherwise trimmed and upper-cased before
        ' reaching getFlagsCXPCXC.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            REF = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper()
        End If
        XCabecera = ""
        XdetalleLocal = ""
        XCabeceraLocal = ""
        ' These attributes are read without a null check, so an absent node raises
        ' NullReferenceException.
        Ndoc = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Tdoc = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        IUEMP = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        TDOCIUEMP = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        CORIGEN = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim REFCOM As String = ""
        'Consulta el producto transaccional y de pagos de la libranza
        Dim xPUsados As XmlDocument = oPrstm.XProductoO
        ' Cached product XML on the loan is preferred; otherwise it is queried through the shared
        ' command.
        If xPUsados Is Nothing Then
            xPUsados = oKatios.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        End If
        Dim xProductoTrx As New XmlDocument
        Dim xProductoPgo As New XmlDocument
        ' The first RESPUESTA row carries the Pagos and Trxs attributes as XML strings, which are
        ' parsed into two separate documents.
        xProductoPgo.LoadXml(xPUsados.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xProductoTrx.LoadXml(xPUsados.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

        ' The whole payment is subtracted before the closure check, so principal may go negative
        ' here.
        oPrstm.PRSTMSSALDOS.SaldoCapital = oPrstm.PRSTMSSALDOS.SaldoCapital - dValorPago
        '**************************************************************
        'Politica Si el saldo capital es 0, entonces se finaliza credito
        '**************************************************************

        If oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK >= -CDec(retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) And oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK <= CDec(retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) Then

            'Cambio de estado 
            oPrstm.oDetalle = New ADetalle
            ' A fresh ADetalle replaces the loan's detail, and the state change is logged with the
            ' old IdEstado before it is overwritten.
            oPrstm.oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", oPrstm.IdEstado, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
            oPrstm.IdEstado = "TERMINADO"
            'Se devuelve la plata de más,asignando el saldo disponible
            'ajuste de alcance de recursos 
            If dValorPago > 0 Then
                ' Any remaining payment is returned through the SF receivable/payable flags.
                ' Zeroing dValorPago then keeps that amount out of KPAGADO, and because the
                ' parameter is ByRef the caller also sees 0.
                oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, REF, oPrstm.PRSTMSSALDOS.Cpagadas, True, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                dValorPago = 0
            End If
        End If
        'Caso Libranza Finalizada, el saldo a favor, se pasa a pagar de la libranza
        If oPrstm.PRSTMSSALDOS.SaldoCapital < 0 Then
            ' Negative principal becomes credit. SaldoCapital -50 raises SaldoAFavor by 50 and
            ' leaves principal at 0.
            oPrstm.PRSTMSSALDOS.SaldoAFavor += -oPrstm.PRSTMSSALDOS.SaldoCapital
            oPrstm.PRSTMSSALDOS.SaldoCapital = 0
        End If

        oPrstm.PRSTMSSALDOS.KPAGADO += dValorPago
        ' This writes to oPrstm.oDetalle even when the closure branch did not replace it, so it
        ' relies on the detail the loan already holds.
        oPrstm.oDetalle.addValor("KPAGADO", "DB", dValorPago, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
        ' From here dValorPago is 0, which the caller receives through ByRef.
        dValorPago = 0

        ' dValorPago is already 0, so both entries carry zero amounts. SaldoCapitalR records the
        ' resulting principal value.
        oADetalle.addValor("SaldoCapital", "DB", dValorPago, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
        oADetalle.addValor("SaldoCapitalR", "ACTUALIZACION", oPrstm.PRSTMSSALDOS.SaldoCapital, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
        With oADetalle

            XdetalleLocal = lIdiario

            XCabeceraLocal = XCabeceraLocal & " DESTINO CARTERA"

            ' Persists the loan's changes under journal lIdiario using the caller's command, and
            ' lError receives any failure.
            oPrstm.procesar("0803", lIdiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

        End With

        ' Callers receive the newly created XmlDocument that nothing in this method loads. The
        ' effects of the payment live in oPrstm and in what procesar writes.
        Return XDetalle

    End Function

End Class
