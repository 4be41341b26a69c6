' Applies a loan customer's credit balance (saldo a favor) and capital prepayments to the loan
' held in the class-level oPrstm, driven by XML parameter documents and a shared SqlCommand. The
' interface entry aumentarSaldoAFavor reads the product configuration and picks a methodology. For
' the ABONO methodology it first hands the payment to saldoAFavorAbono, which passes it to
' pagoAbono, and then calls saldoAFavorEstandar. pagoAbono retires whole installments from the end
' of the amortization schedule and keeps any remainder as credit, while abonoACapitalSF chooses
' between that capital path and simply recording credit. Each path stages entries in
' oPrstm.oDetalle before calling oPrstm.procesar with a transaction code; the fields idEncabezado
' and sEncabezado carry header ids and accumulated accounting XML across calls.
Imports System.Data.SqlClient
Imports PrisaDex

Partial Public Class ABCuotas
    Implements MetodPago

#Region "Métodos Publicos"


    ''' <summary>
    ''' Copies the insurance figure SC of the fund concept with SIGLA 'S' into the SegFinales
    ''' attribute of xSaldosCert. This happens only when the total payment lists SEGURO as a
    ''' discountable concept. xSaldosCert is edited in place. Any exception is caught and ignored,
    ''' so a failed lookup or a non-numeric SC leaves the document as it was.
    ''' </summary>
    Public Sub conceptosDescontadosYaPagados(ByVal xConceptos As Xml.XmlDocument, ByRef xSaldosCert As System.Xml.XmlDocument, ByVal xPagoTotal As System.Xml.XmlDocument)
        Dim sc As Double
        Try
            If Not xPagoTotal.SelectSingleNode("/PGTOTAL/CONCEPDESC/CONCEPTO[@NOMBRE='SEGURO' and @DESCONTABLE='1']") Is Nothing Then
                ' Both the concept node and its SC attribute must exist, because SelectSingleNode
                ' on the missing attribute would return Nothing and .Value would throw.
                If Not xConceptos.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@SIGLA='S']") Is Nothing AndAlso Not xConceptos.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@SIGLA='S']/@SC") Is Nothing Then
                    sc = CDbl(xConceptos.SelectSingleNode("/RESPUESTA/CONCEPTOSXFONDO[@SIGLA='S']/@SC").Value)
                    If Not xSaldosCert.SelectSingleNode("/PRSTMSSaldosCertificacion/@SegFinales") Is Nothing Then
                        xSaldosCert.SelectSingleNode("/PRSTMSSaldosCertificacion/@SegFinales").Value = sc
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raises the credit balance by dValorPago under transaction code 5013. The amount is first
    ''' added against the payment reference, then a header entry is staged in oPrstm.oDetalle,
    ''' CXP/CXC entries are generated with the "SF" flags, and finally procesar posts everything
    ''' with lIdiario as the transaction id.
    ''' </summary>
    Private Function aumentarSaldoAFavor(ByVal xParametros As System.Xml.XmlDocument, ByRef dValorPago As Decimal, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long)
        Dim sDescripcion As String
        Dim sCtivoFondo As String
        Dim lCEsp As Long
        Dim lC As Long
        Dim lIdTrx As Long
        Dim dtFecha As Date
        Dim sIUEmpresa As String
        Dim sCodOrigen As String
        Dim xRespuestaAbono As Xml.XmlDocument
        Dim oLorrinix As FRNLorrinix
        Dim sRefPago As String
        Dim sNDocAct As String
        Dim sTDocAct As String
        Dim sTDocIUEmpresa As String
        Dim bAplicaExc As Boolean


        oLorrinix = New FRNLorrinix(oPrstm.IdLorrinix)


        xRespuestaAbono = New Xml.XmlDocument

        dtFecha = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

        sNDocAct = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        sTDocAct = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        sIUEmpresa = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        sTDocIUEmpresa = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        sCodOrigen = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText

        sRefPago = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText

        bAplicaExc = False
        ' The AEX flag is present only when the parameters carry it. CBool accepts "True"/"False"
        ' or numeric text, where any non-zero number counts as true.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes("APLICA").Value) Then
                bAplicaExc = True
            End If
        End If


        ' se incrementa saldo a favor del cliente
        agregarSaldoAFavorReferencia(sRefPago, oLorrinix, dValorPago, oCmdEjecutar, lError)

        lIdTrx = lIdiario
        ' get_CtivoFondo returns an "a-b" string, for example "12-34", which is split into lC = 12
        ' and lCEsp = 34. A value without a dash makes index 1 throw.
        sCtivoFondo = oLorrinix.get_CtivoFondo("5013", oCmdEjecutar, lError)

        lC = CLng(sCtivoFondo.Split("-")(0))
        lCEsp = CLng(sCtivoFondo.Split("-")(1))

        ' idEncabezado is a class-level counter, so incrementing it before addEValor gives this
        ' header a fresh id within the instance.
        idEncabezado += 1
        oPrstm.oDetalle.addEValor(idEncabezado, "5013", CStr(dValorPago), dValorPago, oPrstm.PRSTMSSALDOS.Cpagadas, sRefPago, lIdTrx, oPrstm.IdPrestamo, CStr(lCEsp), CStr(lC))
        ' The CXP/CXC generation reads the detail that already holds the 5013 header, so it must
        ' come after addEValor and before procesar.
        oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sRefPago, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, True, True), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)

        oPrstm.oDetalle = oPrstm.oDetalle

        lIdTrx = lIdiario
        oPrstm.oDetalle = oPrstm.oDetalle

        sDescripcion = oPrstm.Descripcion + " SALDO A FAVOR "

        oPrstm.procesar("5013", lIdTrx, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

    End Function

    ''' <summary>
    ''' Implements MetodPago.aumentarSaldoAFavor. When the AEX flag is set, nothing is applied and
    ''' xContabilidad comes back unchanged. Otherwise the ABONO methodology routes the payment
    ''' through saldoAFavorAbono first, and saldoAFavorEstandar is then called with bAumentoSF
    ''' telling it whether that happened. Because dValorPago is ByRef and saldoAFavorAbono zeroes a
    ''' positive payment, saldoAFavorEstandar then receives 0.
    ''' </summary>
    Private Function aumentarSaldoAFavor(ByVal xParametros As Xml.XmlDocument, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean, ByVal dSaldoFavorIn As Decimal, ByRef xContabilidad As Xml.XmlDocument, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long, Optional ByVal bSigCuota As Boolean = False, Optional ByVal bPagCAnteriores As Boolean = False) As Xml.XmlDocument Implements MetodPago.aumentarSaldoAFavor
        Try
            Dim sMetodologiaSF As String
            Dim bAumentoSF As Boolean
            Dim oLorrinix As FRNLorrinix
            Dim bAplicaExc As Boolean


            ' Loads the product configuration once and caches it on oPrstm so later steps reuse
            ' it.
            If oPrstm.XProductoO Is Nothing Then
                oLorrinix = New FRNLorrinix(oPrstm.IdLorrinix)
                oPrstm.XProductoO = oLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
            End If

            ' xDocConf is a class field, so when no product configuration is obtained it keeps
            ' whatever an earlier call loaded.
            If Not oPrstm.XProductoO Is Nothing Then
                xDocConf = New Xml.XmlDocument
                xDocConf.LoadXml(oPrstm.XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
            ' ESTANDAR is the default when the configuration has no PAGOS/@SALDOAFAVOR attribute.
            sMetodologiaSF = "ESTANDAR"
            bAplicaExc = False
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']") Is Nothing Then
                If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes("APLICA").Value) Then
                    bAplicaExc = True
                End If
            End If
            If Not xDocConf Is Nothing Then
                If Not xDocConf.SelectSingleNode("PAGOS").Attributes("SALDOAFAVOR") Is Nothing Then
                    sMetodologiaSF = xDocConf.SelectSingleNode("PAGOS").Attributes("SALDOAFAVOR").Value
                End If
            End If
            bAumentoSF = False
            If Not bAplicaExc Then
                ' The comparison is case- and space-insensitive, so " abono " selects the ABONO
                ' path; every other value goes straight to the standard routine below.
                Select Case sMetodologiaSF.ToUpper.Trim
                    Case "ABONO"
                        saldoAFavorAbono(xParametros, dValorPago, bAplicaSF, dSaldoFavorIn, oCmdEjecutar, lError, lIdiario, bSigCuota, bPagCAnteriores)
                        bAumentoSF = True
                End Select
                saldoAFavorEstandar(xParametros, dValorPago, bAplicaSF, dSaldoFavorIn, xContabilidad, oCmdEjecutar, lError, lIdiario, bSigCuota, bPagCAnteriores, bAumentoSF)
            End If
        Catch ex As Exception
            ' Any failure is reported as error code 1000 and traced against the loan's Ctivo, and
            ' the method still returns xContabilidad.
            lError = 1000
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas aplicar saldo a favor falló " + ex.Message)
        End Try
        Return xContabilidad
    End Function

    ''' <summary>
    ''' Puts the whole positive payment into pagoAbono, then closes the loan if the remaining
    ''' balance is within the minimum tolerance. dValorPago is ByRef and is set to 0 once used.
    ''' </summary>
    Private Function saldoAFavorAbono(ByVal xParametros As Xml.XmlDocument, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean, ByVal dSaldoFavorIn As Decimal, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long, Optional ByVal bSigCuota As Boolean = False, Optional ByVal bPagCAnteriores As Boolean = False)
        Dim dtFecha As Date = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim lIdTrx As Long
        Dim sNDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Dim sTDocAct As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        Dim sIUEmpresa As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim sTDocIUEmpresa As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sCodOrigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText

        Dim oLorrinix As New FRNLorrinix(oPrstm.IdLorrinix)


        Dim rtaConfProducto As Xml.XmlDocument
        Dim xDoc As Xml.XmlDocument
        Dim rtaConfProductoT As Xml.XmlDocument

        ' Uses the cached product configuration when present, otherwise fetches it through the
        ' same command and transaction.
        If oPrstm.XProductoO Is Nothing Then
            rtaConfProducto = oLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            rtaConfProducto = oPrstm.XProductoO
        End If

        lIdTrx = lIdiario


        xDoc = New Xml.XmlDocument
        rtaConfProductoT = New Xml.XmlDocument
        xDoc.LoadXml(rtaConfProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        rtaConfProductoT.LoadXml(rtaConfProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
        Dim dV As Decimal

        ' A zero or negative payment skips the capital step, but the closing check below still
        ' runs.
        If dValorPago > 0 Then
            dV = 0
            pagoAbono(xParametros, sIUEmpresa, sTDocIUEmpresa, oCmdEjecutar, lError, CStr(lIdTrx), dValorPago, dV)
            dValorPago = 0
        End If

        ' The loan is closed when SaldoCapital + SCAK lies in [-VMINIMO, VMINIMO]. For example,
        ' with VMINIMO 100, SaldoCapital 40 and SCAK 20, the sum is 60 and the loan becomes
        ' TERMINADO. And (not AndAlso) evaluates both bounds, so retomarValor is called twice.
        If oPrstm.PRSTMSSALDOS.SaldoCapital() + oPrstm.PRSTMSSALDOS.SCAK >= -CDec(Me.retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) And oPrstm.PRSTMSSALDOS.SaldoCapital() + oPrstm.PRSTMSSALDOS.SCAK <= CDec(Me.retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) Then
            oPrstm.oDetalle = New ADetalle
            oPrstm.oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", oPrstm.IdEstado, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
            oPrstm.IdEstado = "TERMINADO"
            If dValorPago > 0 Then
                oPrstm.PRSTMSSALDOS.SaldoAFavor = CDec(dValorPago)
                oPrstm.oDetalle.addValor("SaldoAFavor", "DB", CStr(dValorPago), "", CStr(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                dValorPago = 0
            End If
            ' Posts the state change under code 0803 using a fresh ADetalle, so entries staged
            ' before are not included in this call.
            oPrstm.procesar("0803", lIdTrx, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
        End If

    End Function
    ''' <summary>
    ''' Applies dValorAbono to capital and reports the leftover through dValorSF. For a positive
    ''' amount it walks the schedule backwards from installment oPrstm.Plazo, retiring each whole
    ''' installment whose capital fits in what is left. It stops at the first installment that does
    ''' not fit or does not exist, or when nothing remains.
    ''' </summary>
    Public Function pagoAbono(ByVal xParametros As Xml.XmlDocument, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long, ByVal idDiarioCDPT As String, ByVal dValorAbono As Decimal, ByRef dValorSF As Decimal) As String
        Dim CapitalCuota As Decimal = dValorAbono
        Dim dtFecha As Date = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim guardarCapital As Boolean = True
        ' Starts at the last installment, so prepayments retire the schedule from its end.
        Dim numCuotaAplicar As Integer = oPrstm.Plazo
        Dim CapitalAbono As Decimal = 0
        Dim capitalEnElDiaAbono As Decimal = 0
        Dim interesesEnElDiaAbono As Decimal = 0
        Dim capitalAlVencer As Decimal = 0
        Dim sCtivoFondo As String
        Dim oLorrinix As New FRNLorrinix(oPrstm.IdLorrinix)
        Dim gl As Globales
        gl = Globales.GetInstance

        If CapitalCuota > 0 Then
            oPrstm.oDetalle = New ADetalle

            Do While guardarCapital = True
                If CapitalCuota > 0 Then
                    Dim nodoCAbono As Xml.XmlNode
                    nodoCAbono = oPrstm.xAmortizacionRPago.DocumentElement.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & numCuotaAplicar & "']")

                    If Not nodoCAbono Is Nothing Then

                        ' For example, an abono of 250 against installments 12, 11 and 10 with
                        ' capital 100, 100 and 120 retires 12 and 11, leaving 50. Installment 10
                        ' (120 > 50) then stops the loop.
                        CapitalAbono = CDbl(nodoCAbono.Attributes.GetNamedItem("Capital").Value)
                        If CapitalAbono > CapitalCuota Then
                            guardarCapital = False
                        Else
                            capitalEnElDiaAbono = capitalEnElDiaAbono + CDbl(nodoCAbono.Attributes.GetNamedItem("Capital").Value)
                            interesesEnElDiaAbono = interesesEnElDiaAbono + CDbl(nodoCAbono.Attributes.GetNamedItem("Interes").Value)

                            ' Only VND nodes with TipoF 'F' for this installment contribute their
                            ' CapitalAlVencimiento.
                            If Not oPrstm.xAmortizacionRPago.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & numCuotaAplicar & "' and @TipoF='F']") Is Nothing Then
                                Dim nodoKAlVencimiento As Xml.XmlNode
                                nodoKAlVencimiento = oPrstm.xAmortizacionRPago.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & numCuotaAplicar & "' and @TipoF='F']")
                                capitalAlVencer += CDbl(nodoKAlVencimiento.Attributes.GetNamedItem("CapitalAlVencimiento").Value)
                            End If
                            CapitalCuota = CapitalCuota - CapitalAbono
                            numCuotaAplicar = numCuotaAplicar - 1
                        End If
                    Else
                        guardarCapital = False
                    End If
                Else
                    guardarCapital = False
                End If
            Loop

            ' capitalEnElDiaAbono + CapitalCuota equals the original dValorAbono, so the whole
            ' abono reduces SaldoCapital and raises KPAGADO. In the example both move by 250.
            oPrstm.PRSTMSSALDOS.SaldoCapital -= (capitalEnElDiaAbono + CapitalCuota)
            oPrstm.PRSTMSSALDOS.KPAGADO += (capitalEnElDiaAbono + CapitalCuota)
            ' The leftover that did not cover a whole installment (50 in the example) replaces
            ' SaldoAFavor rather than adding to it.
            oPrstm.PRSTMSSALDOS.SaldoAFavor = CapitalCuota
            oPrstm.oDetalle.addValor("SaldoCapital", "CR", CStr(capitalEnElDiaAbono + CapitalCuota), "", CStr(capitalEnElDiaAbono + CapitalCuota), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
            oPrstm.oDetalle.addValor("SaldoAFavor", "DB", CStr(CapitalCuota), "", CStr(CapitalCuota), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
            oPrstm.oDetalle.addValor("KPAGADO", "DB", CStr(capitalEnElDiaAbono + CapitalCuota), "", CStr(capitalEnElDiaAbono + CapitalCuota), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

            oPrstm.oDetalle = oPrstm.oDetalle
            oPrstm.procesar("0803", idDiarioCDPT, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
            ' The leftover is returned to the caller through the ByRef dValorSF. No Return
            ' statement is reached, so the String result is Nothing.
            dValorSF = CapitalCuota
        Else
            ' Handles an amount of zero or less, adjusting capital by the amount corrected for
            ' interest over the days from the payment date to the end of the current period. This
            ' branch does not reset oPrstm.oDetalle, so its entries are added to whatever the
            ' detail already holds.
            Dim NoCuotasPagadasPrestamo As Integer
            Dim NoCuotasPagadasFinal As Integer
            Dim diasPagados As Integer
            Dim CapitalInicial As Double = 0
            Dim capitalfinal As Double = 0
            Dim fechaFinCuota As Date

            NoCuotasPagadasFinal = oPrstm.PRSTMSSALDOS.Cpagadas
            NoCuotasPagadasPrestamo = oPrstm.PRSTMSSALDOS.Cpagadas
            ' The period end is FechaInicial plus Cpagadas months. diasPagados is positive when
            ' the payment date falls before it.
            fechaFinCuota = oPrstm.FechaInicial.AddMonths(oPrstm.PRSTMSSALDOS.Cpagadas)
            diasPagados = DateDiff(DateInterval.Day, dtFecha, fechaFinCuota)

            ' Both products share the factor Interes/30*dias, so their difference is
            ' CapitalCuota*Interes*dias/30. For example, -100 with Interes 0.02 and 15 days gives
            ' -1, and SaldoCapital then changes by -(-100 - (-1)), an increase of 99.
            CapitalInicial = oPrstm.PRSTMSSALDOS.SaldoCapital * oPrstm.Interes / 30 * (diasPagados)
            capitalfinal = (oPrstm.PRSTMSSALDOS.SaldoCapital - CapitalCuota) * oPrstm.Interes / 30 * (diasPagados)

            oPrstm.PRSTMSSALDOS.SaldoCapital -= (CapitalCuota - (CapitalInicial - capitalfinal))
            oPrstm.PRSTMSSALDOS.KPAGADO += (CapitalCuota - (CapitalInicial - capitalfinal))

            oPrstm.oDetalle.addValor("SaldoCapital", "CR", CStr(CapitalCuota - (CapitalInicial - capitalfinal)), "", CStr(CapitalCuota - (CapitalInicial - capitalfinal)), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
            oPrstm.oDetalle.addValor("KPAGADO", "DB", CStr(CapitalCuota - (CapitalInicial - capitalfinal)), "", CStr(CapitalCuota - (CapitalInicial - capitalfinal)), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

            oPrstm.oDetalle = oPrstm.oDetalle
            oPrstm.procesar("0803", idDiarioCDPT, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
        End If
    End Function
    ''' <summary>
    ''' Decides how a payment is treated by comparing it with ValorCuotaCorriente times
    ''' NOCUOTASFAVOR. For example, with 300 and 2 the threshold is 600. A payment of 650 goes to
    ''' capital through pagoAbono, while 500 is booked as credit under code 5003. Each branch throws
    ''' when its transaction is not configured in the product's Trxs document.
    ''' </summary>
    Private Function abonoACapitalSF(ByVal xParametros As Xml.XmlDocument, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean, ByVal dSaldoFavorIn As Decimal, ByVal oCmdEjecutar As System.Data.SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long, Optional ByVal bSigCuota As Boolean = False, Optional ByVal bPagCAnteriores As Boolean = False)
        Dim dtFecha As Date
        Dim sNDocAct As String
        Dim lIdTrx As Long
        Dim dNumCuotasSFAbono As Double
        Dim sTDocAct As String
        Dim sIUEmpresa As String
        Dim sTDocIUEmpresa As String
        Dim sCodOrigen As String
        Dim oLorrinix As New FRNLorrinix(oPrstm.IdLorrinix)
        Dim sctivo As String
        Dim rtaConfProducto As New Xml.XmlDocument
        Dim xConfPagos As Xml.XmlDocument
        Dim nodoAplicarAbonoK As Xml.XmlNode
        Dim xDocTrx As Xml.XmlDocument
        Dim nodoPagosASFavor As Xml.XmlNode

        Dim lCodCtivo As Long
        Dim lCtivo As Long

        Dim sRef As String

        If oPrstm.XProductoO Is Nothing Then
            rtaConfProducto = oLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            rtaConfProducto = oPrstm.XProductoO
        End If

        xConfPagos = New Xml.XmlDocument
        xDocTrx = New Xml.XmlDocument
        xConfPagos.LoadXml(rtaConfProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xDocTrx.LoadXml(rtaConfProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

        dtFecha = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

        sNDocAct = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        sTDocAct = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        sIUEmpresa = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        sTDocIUEmpresa = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        sCodOrigen = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        lIdTrx = lIdiario

        dNumCuotasSFAbono = CDbl(retomarValor("NOCUOTASFAVOR", xParametros, oCmdEjecutar, False, False, Nothing))

        ' Reaching the threshold exactly counts as a capital payment.
        If dValorPago >= CDbl(oPrstm.ValorCuotaCorriente) * dNumCuotasSFAbono Then
            nodoAplicarAbonoK = xDocTrx.SelectSingleNode("//TRXS/TRX[@TRX='PAGOCAPITALCLIENTE' and @NIVEL='1']")
            If Not nodoAplicarAbonoK Is Nothing Then
                Dim dValor As Decimal = 0
                ' Keeps the original amount, because dValorPago is zeroed right after pagoAbono
                ' and the 5003 header below still needs the figure.
                Dim dValorAbono As Decimal = dValorPago
                pagoAbono(xParametros, sIUEmpresa, sTDocIUEmpresa, oCmdEjecutar, lError, CStr(lIdTrx), dValorPago, dValor)

                dValorPago = 0
                ' Same closing rule as in saldoAFavorAbono, with SaldoCapital + SCAK inside
                ' [-VMINIMO, VMINIMO]. If the loan is not closed, no 5003 posting is made in this
                ' branch.
                If oPrstm.PRSTMSSALDOS.SaldoCapital() + oPrstm.PRSTMSSALDOS.SCAK >= -CDec(Me.retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) And oPrstm.PRSTMSSALDOS.SaldoCapital() + oPrstm.PRSTMSSALDOS.SCAK <= CDec(Me.retomarValor("@VMINIMO", xParametros, oCmdEjecutar, False, False, Nothing)) Then
                    oPrstm.oDetalle = New ADetalle
                    oPrstm.oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", oPrstm.IdEstado, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                    oPrstm.IdEstado = "TERMINADO"
                    If dValorPago > 0 Then
                        oPrstm.PRSTMSSALDOS.SaldoAFavor = CDec(dValorPago)
                        oPrstm.oDetalle.addValor("SaldoAFavor", "DB", CStr(dValorPago), "", CStr(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        dValorPago = 0
                    End If

                    sRef = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText

                    lIdTrx = lIdiario
                    sctivo = oLorrinix.get_CtivoFondo("5003", oCmdEjecutar, lError)
                    ' This is the same "a-b" format as the 5013 entry: lCtivo is the first part, lCodCtivo
                    ' the second.
                    lCtivo = CLng(sctivo.Split("-")(0))
                    lCodCtivo = CLng(sctivo.Split("-")(1))
                    ' The header's text value carries the original abono, while its numeric amount
                    ' is the already-zeroed dValorPago.
                    idEncabezado += 1
                    oPrstm.oDetalle.addEValor(idEncabezado, "5003", CStr(dValorAbono), dValorPago, 0, sRef, lIdTrx, oPrstm.IdPrestamo, CStr(lCodCtivo), CStr(lCtivo))
                    oPrstm.procesar("5003", lIdTrx, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                End If
            Else
                Throw New Exception("No se existe configuración para Abonos a Capital")
            End If
        Else
            ' Below the threshold, the whole payment is recorded as credit under code 5003 and
            ' dValorPago is zeroed after posting.
            nodoPagosASFavor = xDocTrx.SelectSingleNode("//TRXS/TRX[@TRX='PAGOSALDOAFAVOR']")
            If Not nodoPagosASFavor Is Nothing Then
                lIdTrx = lIdiario
                oPrstm.oDetalle = New ADetalle
                sRef = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
                sctivo = oLorrinix.get_CtivoFondo("5003", oCmdEjecutar, lError)
                lCtivo = CLng(sctivo.Split("-")(0))
                lCodCtivo = CLng(sctivo.Split("-")(1))
                idEncabezado += 1
                oPrstm.oDetalle.addEValor(idEncabezado, "5003", CStr(dValorPago), dValorPago, 0, sRef, lIdTrx, oPrstm.IdPrestamo, CStr(lCodCtivo), CStr(lCtivo))
                oPrstm.oDetalle.addValor("SaldoAFavor", "DB", CStr(dValorPago), "", CStr(dValorPago), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                oPrstm.oDetalle = oPrstm.oDetalle
                oPrstm.procesar("5003", lIdTrx, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                dValorPago = 0
            Else
                Throw New Exception("No se existe configuración para Abonos a Capital")
            End If
        End If
        ' Appends the accounting header XML of the detail last held by oPrstm to the class-level
        ' sEncabezado. Which detail that is depends on the branch taken, for example pagoAbono's
        ' detail when the loan was not closed.
        sEncabezado += oPrstm.oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
    End Function

#End Region


End Class
