' Applies a payment to a loan held by this partial class and returns the payment response as XML
' text. pago reads the product's payment settings, copies and normalizes the caller's ATRIBUTO
' parameters into one ATRIBUTOS string, and decides whether the payment settles the whole loan by
' checking stored certification balances and freshly calculated ones. When it is a full payoff,
' the certificate figures are reconciled component by component, stored through FRNKatios and
' embedded in the parameters. The built document then goes to an ABCuotas payment method, and
' condonation processing runs afterwards with the next header id. Instance state such as Producto,
' Ctivo, IdEstado, IdPrestamo and PRSTMSSALDOS feeds the decisions, and one SqlCommand is shared
' by every database step.
Imports System.Xml
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM
    ''' <summary>
    ''' Returns the OuterXml of the document produced by metodoa.pagar. lError is passed by
    ''' reference to the date lookup and to pagar, so it holds their error code. bAplPagoAnt is
    ''' reset to False and set True only when the last liquidation date is later than the payment
    ''' date. isAbonoCapital can be overwritten by an ABC parameter. xDoc and isCuentaOrigen are
    ''' inserted into the XML as raw text.
    ''' </summary>
    Public Function pago(xParametros As XmlDocument, bAplicaSF As Boolean, isAbonoCapital As Boolean, isPostPagoSaldo As Boolean, IUEmpresa As String, TDocIUEmpresa As String, ByVal xDoc As String, ByVal isCuentaOrigen As String, isPostPago As Boolean, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, lIdiario As Long, ByRef bAplPagoAnt As Boolean, Optional bPagoPuente As Boolean = False, Optional bPagoCAnteriores As Boolean = False, Optional sFlagsPago As String = "") As String
        ' nSobrante gathers the differences between stored certificate components and recalculated
        ' ones, and is then added to the certificate totals. It starts at 0.
        Dim nSobrante As Double
        Dim sIC As String
        Dim xRespuestaOrig As XmlDocument
        Dim xPar As XmlNode
        Trace.we7Trace.GetInstance.escribir(1, "pago ", "pago Entro")
        Dim dFechaCertificacion As Date
        Dim lPreAP As Integer = 0
        ' -1 means no recalculated payoff total is known. The payoff test below only uses
        ' salPagoTotal when it is not -1.
        Dim salPagoTotal As Decimal = -1
        Dim lAEX As Integer = 0
        Dim nIdEncabAbono As Integer
        Dim frn1 As New FRNKatios(IdKatios)
        Dim metodoa As MetodPago
        Dim FechaLiquidacion As String
        Dim sMetodoAplicado As String = ""
        ' Tolerance read from LIMPAGOTOTAL. It is subtracted from certificate totals, so a payment
        ' that falls short of the total by at most this amount still counts as a payoff.
        Dim slimPagoTotal As Decimal = 0
        Dim dAbonoCapital As Decimal = 0
        ' Set when the payoff block has run, so that block runs for at most one certificate.
        Dim HechoPCert As Boolean = False
        Dim bCondonado As Boolean = False
        Dim obDoc As New XmlDocument
        Dim xResTotal As New XmlDocument
        Dim sPagoTotalActivo As Boolean = False
        Dim xProductos As New XmlDocument
        Dim SaldosTRXCXC As XmlDocument
        Dim xCPuente As New XmlDocument
        Dim xSaldos As New XmlDocument
        Dim xRespuesta As New XmlDocument
        ' Payoff method from METPAGOTOTAL. ALDIA counts SaldoAFavor toward the payoff and passes
        ' the full parameters to getCertificadoaldia. Any other value makes the loop recalculate
        ' the certificate from its stored final figures.
        Dim sMetodo15Dias As String = "ALDIA"
        bAplPagoAnt = False
        Dim lSaldocert As Decimal

        ' xRespuestaOrig has only just been declared, so this branch always runs and loads the
        ' product's payment configuration.
        If xRespuestaOrig Is Nothing Then
            Dim xtempD As New XmlDocument
            xRespuestaOrig = New XmlDocument
            ' The cached XProductoO is used when set. Otherwise the product rows are fetched by
            ' Producto on the shared command.
            If XProductoO Is Nothing Then
                xProductos = frn1.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
            Else
                xProductos = XProductoO
            End If
            ' xPar keeps the first product row. It is later passed to getCertificadoaldia.
            xPar = xProductos.SelectSingleNode("/RESPUESTA/row")
            ' xAPLPago holds an XML string whose PAGOS element carries the METODO, LIMPAGOTOTAL
            ' and METPAGOTOTAL settings read next.
            xRespuestaOrig.LoadXml(xPar.Attributes("xAPLPago").Value)
        End If

        If Not xRespuestaOrig Is Nothing Then
            'Modificado 21062010 Met de abono
            If Not xRespuestaOrig.SelectSingleNode("PAGOS").Attributes("METODO") Is Nothing Then
                sMetodoAplicado = xRespuestaOrig.SelectSingleNode("PAGOS").Attributes("METODO").Value
            End If
            If Not xRespuestaOrig.SelectSingleNode("PAGOS").Attributes("LIMPAGOTOTAL") Is Nothing Then
                ' CDec throws if LIMPAGOTOTAL is not numeric.
                slimPagoTotal = CDec(xRespuestaOrig.SelectSingleNode("PAGOS").Attributes("LIMPAGOTOTAL").Value)
            End If
            If Not xRespuestaOrig.SelectSingleNode("PAGOS").Attributes("METPAGOTOTAL") Is Nothing Then
                sMetodo15Dias = xRespuestaOrig.SelectSingleNode("PAGOS").Attributes("METPAGOTOTAL").Value
            End If
        End If
        ' ABCuotas gets this instance, so its pagar works on this loan's state. Tracing is turned
        ' on for the payment.
        metodoa = New ABCuotas(Me)
        metodoa.bTrace = True
        Dim xparas As New XmlDocument
        Dim sParametrosEntradaTMP As String
        ' The parameter document is built by string concatenation. Inserted values are not
        ' escaped, so they must already be well-formed XML text, or LoadXml fails later.
        sParametrosEntradaTMP = "<ATRIBUTOS>"
        'parametro obligatorio
        sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").OuterXml
        sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").OuterXml
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAAPL']") Is Nothing Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAAPL']").OuterXml
        End If
        ' Only the presence of FECHAPROC matters. It marks a total payment in progress and later
        ' turns off the check that sets bAplPagoAnt.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAPROC']") Is Nothing Then
            sPagoTotalActivo = True
        Else
            sPagoTotalActivo = False
        End If
        Dim HonorAbono As Double
        ' Fees count only when HONORARIOS exists and its trimmed text is not exactly "0". A value
        ' such as "0.00" is still appended and parses to 0.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") Is Nothing OrElse xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim() = "0" Then
            HonorAbono = 0
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").OuterXml
            HonorAbono = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText, Double)
        End If

        Dim dFechaProceso As Date
        ' FPG is converted with VB date rules. The result becomes the process date for
        ' certification lookups and recalculation.
        dFechaProceso = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, Date)

        ' VLR as a Decimal. The payoff tests add it to SaldoAFavor and HonorAbono.
        dAbonoCapital = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Decimal)

        ' Acting user, company and origin account come from instance fields and arguments. They
        ' are added so pagar receives them in the same document.
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""NDOCACT"">" + sNDUsuarioActivo + "</ATRIBUTO>"
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""TDOCACT"">" + sTDUsuarioActivo + "</ATRIBUTO>"
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""IUEMP"">" + IUEmpresa + "</ATRIBUTO>"
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""TDOCIUEMP"">" + TDocIUEmpresa + "</ATRIBUTO>"
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""CORIGEN"">" + isCuentaOrigen + "</ATRIBUTO>"


        ' A blank REF is sent when the caller gives none, so pagar always finds the element.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If

        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""CORIGEN"">" + isCuentaOrigen + "</ATRIBUTO>"
        ' Storage URL from the instance field, passed through to pagar.
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""URLSTOR"">" + sUrlStorage + "</ATRIBUTO>"

        'manual o post
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then
            ' MANUAL text is rewrapped and defaults to 0 when absent.
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""MANUAL"">" + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText + "</ATRIBUTO>"
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""MANUAL"">" + CType(0, String) + "</ATRIBUTO>"
        End If
        ' POSTPA mirrors isPostPago as 1 or 0.
        If isPostPago Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""POSTPA"">" + CType(1, String) + "</ATRIBUTO>"
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""POSTPA"">" + CType(0, String) + "</ATRIBUTO>"
        End If
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']") Is Nothing Then 'POSTFECHA tarea 8090. 20140909
            sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']").OuterXml
        End If
        ' Because xDoc is inserted raw, any markup it contains becomes child nodes of XDOC.
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""XDOC"">" + xDoc + "</ATRIBUTO>"
        ' ARET uses three cases. Absent gives 1, present but blank gives 0, and otherwise the text
        ' is converted with VB Boolean rules. "True" or "1" gives 1, "False" or "0" gives 0, and
        ' other text throws.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ARET']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ARET']").InnerText.Trim() <> "" Then
                If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ARET']").InnerText, Boolean) Then
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""ARET"">1</ATRIBUTO>"
                Else
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""ARET"">0</ATRIBUTO>"
                End If
            Else
                sParametrosEntradaTMP += "<ATRIBUTO ID=""ARET"">0</ATRIBUTO>"
            End If
        Else
            sParametrosEntradaTMP += "<ATRIBUTO ID=""ARET"">1</ATRIBUTO>"
        End If

        ' AMR follows the same three-case rule as ARET.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText.Trim() <> "" Then
                If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText, Boolean) Then
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""AMR"">1</ATRIBUTO>"
                Else
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""AMR"">0</ATRIBUTO>"
                End If
            Else
                sParametrosEntradaTMP += "<ATRIBUTO ID=""AMR"">0</ATRIBUTO>"
            End If
        Else
            sParametrosEntradaTMP += "<ATRIBUTO ID=""AMR"">1</ATRIBUTO>"
        End If

        ' AMRS follows the same three-case rule as ARET.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText.Trim() <> "" Then
                If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText, Boolean) Then
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""AMRS"">1</ATRIBUTO>"
                Else
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""AMRS"">0</ATRIBUTO>"
                End If
            Else
                sParametrosEntradaTMP += "<ATRIBUTO ID=""AMRS"">0</ATRIBUTO>"
            End If
        Else
            sParametrosEntradaTMP += "<ATRIBUTO ID=""AMRS"">1</ATRIBUTO>"
        End If

        ' ASNC follows the same three-case rule as ARET.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText.Trim() <> "" Then
                If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText, Boolean) Then
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""ASNC"">1</ATRIBUTO>"
                Else
                    sParametrosEntradaTMP += "<ATRIBUTO ID=""ASNC"">0</ATRIBUTO>"
                End If
            Else
                sParametrosEntradaTMP += "<ATRIBUTO ID=""ASNC"">0</ATRIBUTO>"
            End If
        Else
            sParametrosEntradaTMP += "<ATRIBUTO ID=""ASNC"">1</ATRIBUTO>"
        End If

        ' PGTO defaults to 0 when absent.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""PGTO"">" + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText + "</ATRIBUTO>"
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""PGTO"">" + CType(0, String) + "</ATRIBUTO>"
        End If
        ' SCUOTA defaults to -1 when absent.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") Is Nothing Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""SCUOTA"">" + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText + "</ATRIBUTO>"
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""SCUOTA"">" + CType(-1, String) + "</ATRIBUTO>"
        End If

        ' A Cuotas element is copied whole, with its children, into the new document.
        If Not xParametros.DocumentElement.SelectSingleNode("Cuotas") Is Nothing Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("Cuotas").OuterXml

        End If
        ' lPreAP becomes the APLICA value of the ASFCUOTA flag when default flags are built.
        If bAplicaSF Then
            lPreAP = 1
        End If

        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If
        ' Stored certification balances for this loan at the process date. If this document holds
        ' a PRSTMSSaldosCertificacion row, the payoff path opens even when nSuma does not cover
        ' capital.
        SaldosTRXCXC = frn1.getSaldoCertificacion(CStr(Ctivo), dFechaProceso)

        ' CType formats the Decimal using the current culture.
        sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""LimitePagoTotal"">" + CType(slimPagoTotal, String) + "</ATRIBUTO>"

        Dim nSuma As Double
        ' Funds counted toward a payoff. If REF exists and is not APLSALDOS, they are VLR +
        ' SaldoAFavor. Otherwise bAplicaSF gives SaldoAFavor alone, ALDIA gives VLR + SaldoAFavor,
        ' and any other method gives VLR alone. Example: VLR 500, SaldoAFavor 50, REF APLSALDOS,
        ' no bAplicaSF, non-ALDIA method gives nSuma 500.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim().ToUpper() <> "APLSALDOS" Then
            nSuma = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double) + PRSTMSSALDOS.SaldoAFavor 'REQ 036-06652 Manejo Saldo a Favor por TC
        Else
            If bAplicaSF Then
                nSuma = PRSTMSSALDOS.SaldoAFavor
            Else
                If sMetodo15Dias.Trim().ToUpper() = "ALDIA" Then
                    nSuma = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double) + PRSTMSSALDOS.SaldoAFavor 'REQ 036-06652 Manejo Saldo a Favor por TC
                Else
                    nSuma = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double)
                End If
            End If
        End If

        Dim bEnc As Boolean = False
        ' The payoff check requires three things: the loan is not TERMINADO; nSuma covers
        ' SaldoCapital + SCAK or a stored certificate exists; and validarMomento returns False for
        ' PREPAGO. Example: SaldoCapital 1000, SCAK 20 and nSuma 1020 pass the capital test.
        If IdEstado.Trim().ToUpper() <> "TERMINADO" AndAlso (nSuma >= PRSTMSSALDOS.SaldoCapital + PRSTMSSALDOS.SCAK OrElse Not SaldosTRXCXC.SelectSingleNode("RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing) AndAlso Not validarMomento("PREPAGO", xParametros, oCmdEjecutar, bAplicaSF) Then
            If Not SaldosTRXCXC.SelectSingleNode("RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing Then
                Dim nNodo As XmlNode
                ' bEnc becomes True if any stored certificate's ValorTotal minus slimPagoTotal is
                ' covered by VLR + SaldoAFavor + HonorAbono. Example: total 1200, limit 10, VLR
                ' 1150, SaldoAFavor 40, fees 15 gives 1205 >= 1190. The loop does not stop early.
                For Each nNodo In SaldosTRXCXC.SelectNodes("RESPUESTA/PRSTMSSaldosCertificacion")
                    lSaldocert = CType(nNodo.Attributes("ValorTotal").Value, Decimal)
                    dFechaCertificacion = CType(nNodo.Attributes("FechaGeneracion").Value, Date)
                    If Convert.ToDouble(dAbonoCapital) + PRSTMSSALDOS.SaldoAFavor + HonorAbono >= Convert.ToDouble(lSaldocert - slimPagoTotal) Then
                        bEnc = True
                    End If
                Next
                ' If no certificate was covered, the payment can still qualify by covering
                ' SaldoCapital + SCAK.
                If Not bEnc And nSuma >= PRSTMSSALDOS.SaldoCapital + PRSTMSSALDOS.SCAK Then 'REQ 051-09835
                    bEnc = True
                End If
            Else
                ' With no stored certificate, the check above was passed through the capital test,
                ' so a payoff is assumed.
                bEnc = True
            End If

            If bEnc Then
                If sMetodo15Dias.Trim().ToUpper() = "ALDIA" Then
                    ' The -1 arguments leave final interest, insurance and capital to the
                    ' calculation. Only ALDIA sends the method and the full parameter XML.
                    xResTotal = getCertificadoaldia(dFechaProceso, xPar, oCmdEjecutar, lError, -1, -1, True, sMetodo15Dias, xParametros.OuterXml, -1)
                Else
                    xResTotal = getCertificadoaldia(dFechaProceso, xPar, oCmdEjecutar, lError, -1, -1, True, "", "", -1)
                End If

                ' salPagoTotal changes only if the result has a root element carrying ValorTotal.
                ' Otherwise it stays -1.
                If Not xResTotal Is Nothing AndAlso Not xResTotal.DocumentElement Is Nothing AndAlso Not xResTotal.DocumentElement.Attributes("ValorTotal") Is Nothing Then
                    salPagoTotal = CType(xResTotal.DocumentElement.Attributes("ValorTotal").Value, Decimal)
                End If
            End If
        End If

        ' If SegFinales exists and respetaLiquidacion does not keep final insurance, that amount
        ' is removed from ValorTotal and Subtotal and zeroed. Example: 1200, 1100 and 30 become
        ' 1170, 1070 and 0. salPagoTotal follows the new total.
        If Not xResTotal Is Nothing AndAlso Not xResTotal.DocumentElement Is Nothing AndAlso Not xResTotal.DocumentElement.Attributes("SegFinales") Is Nothing Then
            If Not respetaLiquidacion(frn1, oCmdEjecutar, xParametros, xSaldos, "SEGFINAL") Then
                Dim Att As XmlAttribute
                Att = xResTotal.DocumentElement.Attributes("ValorTotal")
                Att.Value = CType(Att.Value, Double) - CType(xResTotal.DocumentElement.Attributes("SegFinales").Value, Double)
                Att = xResTotal.DocumentElement.Attributes("Subtotal")
                Att.Value = CType(Att.Value, Double) - CType(xResTotal.DocumentElement.Attributes("SegFinales").Value, Double)
                xResTotal.DocumentElement.Attributes("SegFinales").Value = CType(0, String)

                salPagoTotal = CType(xResTotal.DocumentElement.Attributes("ValorTotal").Value, Decimal)
            End If
        End If

        ' If VLR alone reaches the ValorTotal of a calculated certificate node and no stored
        ' certificate exists, SaldosTRXCXC is rebuilt around a copy of that node. The loop below
        ' then treats it as stored. ImportNode is needed because the node belongs to another
        ' document.
        If Not xResTotal Is Nothing AndAlso xResTotal.HasChildNodes AndAlso Not xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion") Is Nothing AndAlso Not xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal") Is Nothing AndAlso CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double) >= CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value, Double) Then
            If SaldosTRXCXC.DocumentElement.SelectSingleNode("//RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing Then
                SaldosTRXCXC.LoadXml("<RESPUESTA/>")
                SaldosTRXCXC.DocumentElement.SelectSingleNode("//RESPUESTA").AppendChild(SaldosTRXCXC.ImportNode(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion"), True))
            End If
        End If


        ' Payoff details are attached only for a loan that is not TERMINADO and has a certificate
        ' row, stored or copied above.
        If Not SaldosTRXCXC.SelectSingleNode("RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing AndAlso IdEstado.Trim().ToUpper() <> "TERMINADO" Then
            Dim nnodoCert As XmlNode
            For Each nnodoCert In SaldosTRXCXC.SelectNodes("RESPUESTA/PRSTMSSaldosCertificacion")
                lSaldocert = CType(nnodoCert.Attributes("ValorTotal").Value, Decimal)
                dFechaCertificacion = CType(nnodoCert.Attributes("FechaGeneracion").Value, Date)
                xRespuestaOrig = New XmlDocument
                ' The certificate from liquidation is looked up again on each pass, with the
                ' process date cut to the day. A non-Nothing result alone triggers the payoff
                ' block.
                xRespuestaOrig = frn1.getCert_FromLiq(CStr(Ctivo), CDate(dFechaProceso.ToString("yyyy/MM/dd")))

                ' The block runs at most once: when getCert_FromLiq returned a document, or when
                ' VLR plus HonorAbono reaches the stored total, or the recalculated salPagoTotal
                ' when that is not -1, less LIMPAGOTOTAL. SaldoAFavor is not added here, unlike
                ' the gate above.
                If Not HechoPCert AndAlso ((Convert.ToDouble(dAbonoCapital) + HonorAbono >= Convert.ToDouble(lSaldocert - slimPagoTotal) Or (salPagoTotal <> -1 AndAlso Convert.ToDouble(dAbonoCapital) + HonorAbono >= Convert.ToDouble(salPagoTotal - slimPagoTotal))) Or Not xRespuestaOrig Is Nothing) Then 'REQ 051-09835 se establece estado para pago total
                    ' REFPT marks the payment as a total payment, and SPAGOTOTALCERT carries the
                    ' matching certificate node as its content.
                    sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""REFPT"">PAGOTOTAL</ATRIBUTO>"
                    sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""SPAGOTOTALCERT"">" + nnodoCert.OuterXml + "</ATRIBUTO>"
                    HechoPCert = True
                    Dim intFinal As Double = 0
                    Dim segFinal As Double = 0
                    Dim saldoCapital As Double = 0

                    ' For methods other than ALDIA, the certificate is recalculated from the
                    ' stored final interest, final insurance and capital, and xResTotal is
                    ' replaced. ALDIA keeps the result computed earlier.
                    If sMetodo15Dias.Trim().ToUpper() <> "ALDIA" Then
                        If Not nnodoCert.Attributes.GetNamedItem("IntFinales") Is Nothing Then
                            intFinal = CDbl(nnodoCert.Attributes.GetNamedItem("IntFinales").Value)
                        End If
                        If Not nnodoCert.Attributes.GetNamedItem("SegFinales") Is Nothing Then
                            segFinal = CDbl(nnodoCert.Attributes.GetNamedItem("SegFinales").Value)
                        End If
                        If Not nnodoCert.Attributes.GetNamedItem("SaldoCapital") Is Nothing Then
                            saldoCapital = CDbl(nnodoCert.Attributes.GetNamedItem("SaldoCapital").Value)
                        End If

                        xResTotal = getCertificadoaldia(dFechaProceso, xPar, oCmdEjecutar, lError, intFinal, segFinal, False, "", "", saldoCapital)
                    End If

                    ' xSaldos is cleared before the respeta checks, which receive it on each call.
                    xSaldos = Nothing
                    ' If xResTotal was never filled, it has no root, so reconciliation and
                    ' SPAGOTOTAL are skipped.
                    If Not xResTotal.DocumentElement Is Nothing Then
                        ' Reconciliation: when stored CXC is to be kept, the stored value replaces
                        ' the calculated one and the difference goes into nSobrante. Example:
                        ' stored 80 and calculated 70 add 10 and set CXC to 80.
                        If Not nnodoCert.Attributes.GetNamedItem("CXC") Is Nothing AndAlso respetaLiquidacion(frn1, oCmdEjecutar, xParametros, xSaldos, "CXC") Then
                            nSobrante = nSobrante + CType(nnodoCert.Attributes.GetNamedItem("CXC").Value, Double) - CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXC").Value, Double)
                            xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXC").Value = nnodoCert.Attributes.GetNamedItem("CXC").Value
                        End If
                        ' Final interest is kept from the certificate if either the liquidation
                        ' rule or the certification rule for INTFINAL says so.
                        If Not nnodoCert.Attributes.GetNamedItem("IntFinales") Is Nothing AndAlso (respetaLiquidacion(frn1, oCmdEjecutar, xParametros, xSaldos, "INTFINAL") Or respetaCertificacion(frn1, oCmdEjecutar, xParametros, xSaldos, "INTFINAL")) Then
                            nSobrante = nSobrante + CType(nnodoCert.Attributes.GetNamedItem("IntFinales").Value, Double) - CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("IntFinales").Value, Double)
                            xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("IntFinales").Value = nnodoCert.Attributes.GetNamedItem("IntFinales").Value
                        End If
                        ' Same final-insurance removal as above, applied here to the certificate
                        ' node inside xResTotal.
                        If Not xResTotal Is Nothing AndAlso Not xResTotal.DocumentElement Is Nothing AndAlso Not xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion") Is Nothing AndAlso Not respetaLiquidacion(frn1, oCmdEjecutar, xParametros, xSaldos, "SEGFINAL") Then
                            Dim Att As XmlNode
                            Att = xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal")
                            Att.Value = CType(Att.Value, Double) - CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SegFinales").Value, Double)
                            Att = xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal")
                            Att.Value = CType(Att.Value, Double) - CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SegFinales").Value, Double)
                            xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SegFinales").Value = CType(0, String)
                        End If
                        ' GCobranza and CXCInteresesAnticipados are always taken from the stored
                        ' certificate when present, with no respeta check.
                        If Not nnodoCert.Attributes.GetNamedItem("GCobranza") Is Nothing Then
                            nSobrante = nSobrante + CType(nnodoCert.Attributes.GetNamedItem("GCobranza").Value, Double) - CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("GCobranza").Value, Double)
                            xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("GCobranza").Value = nnodoCert.Attributes.GetNamedItem("GCobranza").Value
                        End If
                        If Not nnodoCert.Attributes.GetNamedItem("CXCInteresesAnticipados") Is Nothing AndAlso Not xResTotal.DocumentElement Is Nothing Then
                            nSobrante = nSobrante + CType(nnodoCert.Attributes.GetNamedItem("CXCInteresesAnticipados").Value, Double) - CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXCInteresesAnticipados").Value, Double)
                            xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXCInteresesAnticipados").Value = nnodoCert.Attributes.GetNamedItem("CXCInteresesAnticipados").Value
                        End If
                        ' Stored SaldoCapital is kept only when respetaCertificacion allows
                        ' CAPITAL.
                        If Not nnodoCert.Attributes.GetNamedItem("SaldoCapital") Is Nothing AndAlso respetaCertificacion(frn1, oCmdEjecutar, xParametros, xSaldos, "CAPITAL") Then
                            nSobrante = nSobrante + CType(nnodoCert.Attributes.GetNamedItem("SaldoCapital").Value, Double) - CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCapital").Value, Double)
                            xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCapital").Value = nnodoCert.Attributes.GetNamedItem("SaldoCapital").Value
                        End If
                        ' Subtotal, SaldoCorriente and ValorTotal all rise by nSobrante, so the
                        ' totals match the components just replaced. nSobrante is not reset per
                        ' certificate, but this block runs for one certificate at most.
                        xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal").Value = CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal").Value, Double) + nSobrante
                        xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCorriente").Value = CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCorriente").Value, Double) + nSobrante
                        xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value = CType(xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value, Double) + nSobrante


                        ' When liquidation returned a certificate, SPAGOTOTAL carries the stored
                        ' node. Otherwise it carries the reconciled calculated document.
                        If Not xRespuestaOrig Is Nothing Then
                            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""SPAGOTOTAL"">" + nnodoCert.OuterXml + "</ATRIBUTO>"
                        Else
                            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""SPAGOTOTAL"">" + xResTotal.OuterXml + "</ATRIBUTO>"
                        End If
                    End If
                End If
            Next
        End If
        ' The certificate is saved and sent as CERTALDIA only when the document root itself is
        ' PRSTMSSaldosCertificacion with a ValorTotal above 0. The absolute path does not match a
        ' nested node.
        If Not xResTotal Is Nothing AndAlso xResTotal.HasChildNodes AndAlso Not xResTotal.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion") Is Nothing AndAlso Not xResTotal.SelectSingleNode("/PRSTMSSaldosCertificacion/@ValorTotal") Is Nothing AndAlso CType(xResTotal.SelectSingleNode("/PRSTMSSaldosCertificacion/@ValorTotal").Value, Double) > 0 Then
            frn1.addSaldoCertificacion(xResTotal)
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""CERTALDIA"">" + xResTotal.OuterXml + "</ATRIBUTO>"
        End If
        ' APLICAPAGOTOTAL tells pagar whether the payoff block ran.
        If HechoPCert Then
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""APLICAPAGOTOTAL"">1</ATRIBUTO>"
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""APLICAPAGOTOTAL"">0</ATRIBUTO>"
        End If


        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ABC']") Is Nothing Then
            ' ABC overrides the isAbonoCapital argument. It is read from InnerXml and converted
            ' with VB Boolean rules, so other text throws.
            isAbonoCapital = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ABC']").InnerXml, Boolean)
        End If
        ' A capital payment with MABC sends TIPO ABONOCAPITAL and the requested initial method.
        ' Every other case sends empty TIPO and METODOINICIAL, so the element is always present.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MABC']") Is Nothing AndAlso isAbonoCapital Then
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MABC']") Is Nothing Then
                sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""MABC"">" _
                                                              + "<ABONO>" _
                                                              + "<TIPO>ABONOCAPITAL</TIPO>" _
                                                              + "<METODOINICIAL>" _
                                                              + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MABC']").InnerText _
                                                              + "</METODOINICIAL>" _
                                                              + "</ABONO>" _
                                                              + "</ATRIBUTO>"
            Else
                sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""MABC"">" _
                                                              + "<ABONO>" _
                                                              + "<TIPO>ABONOCAPITAL</TIPO>" _
                                                              + "<METODOINICIAL></METODOINICIAL>" _
                                                              + "</ABONO>" _
                                                              + "</ATRIBUTO>"
            End If
        Else
            sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""MABC"">" _
                                                          + "<ABONO>" _
                                                          + "<TIPO></TIPO>" _
                                                          + "<METODOINICIAL></METODOINICIAL>" _
                                                          + "</ABONO>" _
                                                          + "</ATRIBUTO>"
        End If


        ' AEX becomes 1 only when its text converts to True. lAEX feeds the AEX flag.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AEX']") Is Nothing Then
            If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AEX']").InnerXml, Boolean) Then
                lAEX = 1
            End If
        End If

        ' bCondonado is still False at this point, so exactly one FLAGS element is always
        ' appended.
        If Not bCondonado Then
            If IdEstado.Trim().ToUpper() = "TERMINADO" Then
                ' A TERMINADO loan gets only the ASFAVOR flag. sFlagsPago and the default flags
                ' are ignored.
                sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""FLAGS""><FLAG  NOMBRE=""ASFAVOR"" APLICA=""1"" /></ATRIBUTO>"
                bCondonado = True
            Else
                ' Caller flags are appended after the ASFCUOTA flag from lPreAP and the AEX flag from lAEX.
                If sFlagsPago <> "" Then
                    Dim sFlagxDefecto As String
                    sFlagxDefecto = "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" + CType(lPreAP, String) + """ />"
                    sFlagxDefecto &= "<FLAG  NOMBRE=""AEX"" APLICA=""" + CType(lAEX, String) + """ />" 'se cambia el nombre del flag precancelacion por AEX tarea 8753. 20140801
                    sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""FLAGS"">" + sFlagxDefecto + sFlagsPago + "</ATRIBUTO>"
                Else
                    Dim sFlagsxDefecto As String
                    ' With no caller flags, getFlagsDefecto builds the set from lPreAP,
                    ' isAbonoCapital, lAEX and the parameters.
                    sFlagsxDefecto = getFlagsDefecto(lPreAP, isAbonoCapital, Nothing, lAEX, xParametros)
                    sParametrosEntradaTMP = sParametrosEntradaTMP + "<ATRIBUTO ID=""FLAGS"">" + sFlagsxDefecto + "</ATRIBUTO>"
                End If
            End If
        End If

        sParametrosEntradaTMP = sParametrosEntradaTMP + "</ATRIBUTOS>"

        ' Throws XmlException if any inserted text broke well-formedness.
        xparas.LoadXml(sParametrosEntradaTMP)

        ' The last transaction date is looked up, narrowed by COMPROBANTE when given. lError
        ' reports a failed lookup.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']") Is Nothing Then
            FechaLiquidacion = frn1.prestamo_getFechaUltTRX(IdPrestamo, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']").InnerText.Trim(), lError, sIC)
        Else
            FechaLiquidacion = frn1.prestamo_getFechaUltTRX(IdPrestamo, "", lError, sIC)
        End If

        ' Runs only after a successful lookup that returned a date and when FECHAPROC is absent. A
        ' payment dated before the last liquidation sets bAplPagoAnt for the caller.
        If lError = 0 AndAlso Not FechaLiquidacion Is Nothing AndAlso FechaLiquidacion <> "" AndAlso Not sPagoTotalActivo Then
            Dim dFechaLiquid As Date
            dFechaLiquid = CType(FechaLiquidacion, Date)
            If Not xparas.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") Is Nothing AndAlso dFechaLiquid > CType(xparas.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, Date) Then '20141119 tarea 8157
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText.Trim() <> "0" Then
                End If
                bAplPagoAnt = True
            End If
        End If
        ' The payment is applied with the built parameters on the shared command and diary id.
        ' lError receives pagar's result.
        xRespuesta = metodoa.pagar(xparas, oCmdEjecutar, lError, lIdiario)
        ' Condonation gets the next header id as text. Example: VIdEncabezado 57 gives "58".
        nIdEncabAbono = metodoa.VIdEncabezado + 1
        ' Condonation runs after the payment, so it sees the rows pagar wrote on the same command.
        procesarCondonacionLiquidacion(oCmdEjecutar, lError, lIdiario, CStr(nIdEncabAbono), xParametros)
        ' The caller's VLR receives whatever VLR text the built document holds after pagar.
        xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = xparas.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText
        Trace.we7Trace.GetInstance.escribir(1, "pago ", "pago Salio")
        Return xRespuesta.OuterXml
    End Function

End Class
