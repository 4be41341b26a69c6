' Prepares a loan prepayment and hands it to the ABCuotas payment method. It gathers the request
' attributes from xParametros, the product's payment settings and the loan's balances into one
' ATRIBUTOS document. Along the way it compares stored balance certifications with the amount
' offered to decide whether the payment settles the loan in full. When needed it regenerates an
' up-to-date certificate through getCertificadoaldia and saves it with addSaldoCertificacion. It
' also replaces the payment date when the loan already has a later transaction, and reports that
' through bAplPagoAnt. The payment method's prePago is called only when an up-to-date certificate
' with a positive total was produced; otherwise an empty RESPUESTA is returned.
Option Strict Off

Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient


Partial Public Class PRSTSM



    ''' <summary>
    ''' Returns the XML produced by the payment method's prePago, or an empty RESPUESTA when no
    ''' up-to-date certificate was generated. lError is filled by the helper calls. bAplPagoAnt
    ''' tells the caller whether the payment date was replaced because of a later transaction.
    ''' isAbonoCapital can be overridden by an ABC attribute in the request.
    ''' </summary>
    Public Function prePago(ByVal xParametros As XmlDocument, ByVal bAplicaSF As Boolean, ByVal isAbonoCapital As Boolean, ByVal isPostPagoSaldo As Boolean, ByVal IUEmpresa As String, _
                            ByVal TDocIUEmpresa As String, ByVal xDoc As String, ByVal isCuentaOrigen As String, _
                            ByVal isPostPago As Boolean, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long, ByRef bAplPagoAnt As Boolean, Optional ByVal bPagoPuente As Boolean = False, Optional ByVal bPagoCAnteriores As Boolean = False, Optional ByVal sFlagsPago As String = "") As String


        Trace.we7Trace.GetInstance.escribir(1, "prePago ", "prePago Entro")
        Dim dFechaAplica As Date
        Dim dHonorario As Double, dMulti As Decimal
        Dim dSaldoAFavor As Decimal
        Dim bPagoTotalAnterior, bGenCertAldia, bAmExtra As Boolean
        Dim iAPSF, iAMExtra As Integer
        Dim dLimPagoTotal As Decimal
        Dim dVlrPago As Double
        Dim dFPgoReferencia As Date
        Dim ExtraInteresCorrientes, dSumaSegFinales, dSumaMoraC As Double
        Dim fpgTRX As Date
        Dim sError As String
        ' All product lookups, certification lookups, the certificate save and the
        ' last-transaction query below go through this one object.
        Dim oKatios As FRNKatios = New FRNKatios(Me.IdKatios)
        Dim oPM As MetodPago
        Dim sDocTrx As String
        Dim sMetodoPago As String = ""
        Dim bPagoTotalAldia As Boolean = False
        Dim bPagoTotalPuente As Boolean = False
        Dim sAP, sDocVarParam As String
        Dim xResultadoCalculoCertALDia As XmlDocument = New XmlDocument
        Dim xDocPS As XmlDocument = New XmlDocument
        Dim xPagoCuotas As XmlDocument = New XmlDocument
        Dim xAP, xAtributos, xSaldosTotales, xPS, xRta As XmlDocument
        Dim bAplicaSaldoCausado As Boolean = False
        ' Defaults to ALDIA when the product omits METPAGOTOTAL. This choice decides both how the
        ' payment value is summed and how the certificate is regenerated.
        Dim sMetodPagoTotal As String = "ALDIA"
        Dim bPagoContraFirma As Boolean = False
        Dim xnProducto As XmlNode

        ' Reset at entry so it stays False on every return path unless the date adjustment near
        ' the end runs.
        bAplPagoAnt = False

        ' xAP was just declared without a value, so this block always runs. XProductoO, when
        ' already set on the instance, is used instead of querying the product.
        If xAP Is Nothing Then

            xPS = New XmlDocument
            xAP = New XmlDocument

            If XProductoO Is Nothing Then
                xDocPS = oKatios.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
            Else
                xDocPS = XProductoO
            End If

            ' xnProducto is also passed to every getCertificadoaldia call. The row must carry
            ' xAPLPago and PagoTotal attributes, or the attribute access and LoadXml below throw.
            xnProducto = xDocPS.SelectSingleNode("/RESPUESTA/row")

            xAP.LoadXml(xnProducto.Attributes("xAPLPago").Value)

            xPagoCuotas.LoadXml(xnProducto.Attributes("PagoTotal").Value)

            ' A PTOTAL entry with AUMENTASF='1' marks the product so that the total-payment check
            ' below runs even when the amount does not cover capital.
            If Not xPagoCuotas Is Nothing AndAlso Not xPagoCuotas.SelectSingleNode("PGTOTAL/PTOTAL[@AUMENTASF='1']") Is Nothing Then
                bPagoContraFirma = True
            End If

        End If

        If Not xAP Is Nothing Then
            ' Each setting is optional. A missing LIMPAGOTOTAL leaves the limit at 0, so
            ' certification totals must be met exactly, and a missing METPAGOTOTAL keeps ALDIA.
            If Not xAP.SelectSingleNode("PAGOS").Attributes("METODO") Is Nothing Then
                sMetodoPago = xAP.SelectSingleNode("PAGOS").Attributes("METODO").Value
            End If
            If Not xAP.SelectSingleNode("PAGOS").Attributes("LIMPAGOTOTAL") Is Nothing Then
                dLimPagoTotal = CType(xAP.SelectSingleNode("PAGOS").Attributes("LIMPAGOTOTAL").Value, Decimal)
            End If
            If Not xAP.SelectSingleNode("PAGOS").Attributes("METPAGOTOTAL") Is Nothing Then
                sMetodPagoTotal = xAP.SelectSingleNode("PAGOS").Attributes("METPAGOTOTAL").Value
            End If
        End If

        ' ABCuotas is the payment method that finally receives the assembled attributes, and
        ' bTrace turns on its tracing.
        oPM = New ABCuotas(Me)
        oPM.bTrace = True



        xAtributos = New XmlDocument
        ' sAP accumulates the ATRIBUTOS document as a string that is parsed only once, at the end,
        ' so every appended piece must be well-formed XML. VLR and FPG are required, because a
        ' missing node throws on OuterXml.
        sAP = "<ATRIBUTOS>"
        sAP += xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").OuterXml
        sAP += xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").OuterXml
        ' Only the presence of FECHAPROC matters. It later stops the payment date from being moved
        ' to match the last transaction.
        bAplicaSaldoCausado = Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAPROC']") Is Nothing

        dHonorario = 0
        ' Honorarios are forwarded and counted in the coverage sums only when present and not "0"
        ' after trimming. For example, " 0 " is skipped, while "15000" gives dHonorario 15000.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") Is Nothing AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim = "0" Then
            sAP += xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").OuterXml
            dHonorario = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText, Double)
        End If

        dFechaAplica = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, Date)
        ' dSaldoAFavor holds the amount offered in VLR, not the loan's stored balance in favor,
        ' which comes from PRSTMSSALDOS.SaldoAFavor.
        dSaldoAFavor = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Decimal)

        ' These values are inserted as raw text, so characters such as < or & in them would make
        ' the final LoadXml fail.
        sAP += "<ATRIBUTO ID=""NDOCACT"">" & sNDUsuarioActivo & "</ATRIBUTO>"
        sAP += "<ATRIBUTO ID=""TDOCACT"">" & sTDUsuarioActivo & "</ATRIBUTO>"
        sAP += "<ATRIBUTO ID=""IUEMP"">" & IUEmpresa & "</ATRIBUTO>"
        sAP += "<ATRIBUTO ID=""TDOCIUEMP"">" & TDocIUEmpresa & "</ATRIBUTO>"
        sAP += "<ATRIBUTO ID=""CORIGEN"">" & isCuentaOrigen & "</ATRIBUTO>"
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            sAP += xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            sAP += "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If
        sAP += "<ATRIBUTO ID=""CORIGEN"">" & isCuentaOrigen & "</ATRIBUTO>"
        sAP += "<ATRIBUTO ID=""URLSTOR"">" & sUrlStorage & "</ATRIBUTO>"

        'Para confirmar si es manual o no.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then
            ' Defaults to "0". The date adjustment near the end treats any trimmed value other
            ' than "0" as a manual payment.
            sAP += "<ATRIBUTO ID=""MANUAL"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText & "</ATRIBUTO>"
        Else
            sAP += "<ATRIBUTO ID=""MANUAL"">" & "0" & "</ATRIBUTO>"
        End If

        If isPostPago Then
            ' POSTPA carries the isPostPago argument as 1 or 0.
            sAP += "<ATRIBUTO ID=""POSTPA"">1</ATRIBUTO>"
        Else
            sAP += "<ATRIBUTO ID=""POSTPA"">" & "0" & "</ATRIBUTO>"
        End If


        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']") Is Nothing Then
            sAP += xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']").OuterXml
        End If


        sAP += "<ATRIBUTO ID=""XDOC"">" & xDoc & "</ATRIBUTO>"

        ' AMR, AMRS and ASNC follow one rule: absent gives 1, present but blank gives 0, otherwise
        ' the text is converted to Boolean. For example, "True" gives 1 and "False" gives 0; text
        ' that does not convert throws.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText.Trim <> "" Then
                If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText, Boolean) Then
                    sAP += "<ATRIBUTO ID=""AMR"">1</ATRIBUTO>"
                Else
                    sAP += "<ATRIBUTO ID=""AMR"">0</ATRIBUTO>"
                End If
            Else
                sAP += "<ATRIBUTO ID=""AMR"">0</ATRIBUTO>"
            End If
        Else
            sAP += "<ATRIBUTO ID=""AMR"">1</ATRIBUTO>"
        End If
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText.Trim <> "" Then
                If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText, Boolean) Then
                    sAP += "<ATRIBUTO ID=""AMRS"">1</ATRIBUTO>"
                Else
                    sAP += "<ATRIBUTO ID=""AMRS"">0</ATRIBUTO>"
                End If
            Else
                sAP += "<ATRIBUTO ID=""AMRS"">0</ATRIBUTO>"
            End If
        Else
            sAP += "<ATRIBUTO ID=""AMRS"">1</ATRIBUTO>"
        End If

        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']") Is Nothing Then
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText.Trim <> "" Then
                If CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ASNC']").InnerText, Boolean) Then
                    sAP += "<ATRIBUTO ID=""ASNC"">1</ATRIBUTO>"
                Else
                    sAP += "<ATRIBUTO ID=""ASNC"">0</ATRIBUTO>"
                End If
            Else
                sAP += "<ATRIBUTO ID=""ASNC"">0</ATRIBUTO>"
            End If
        Else
            sAP += "<ATRIBUTO ID=""ASNC"">1</ATRIBUTO>"
        End If

        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
            ' PGTO is passed through, defaulting to "0".
            sAP += "<ATRIBUTO ID=""PGTO"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText & "</ATRIBUTO>"
        Else
            sAP += "<ATRIBUTO ID=""PGTO"">" & "0" & "</ATRIBUTO>"
        End If

        'SCUOTA
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") Is Nothing Then
            ' SCUOTA defaults to "-1" when the request names none.
            sAP += "<ATRIBUTO ID=""SCUOTA"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText & "</ATRIBUTO>"
        Else
            sAP += "<ATRIBUTO ID=""SCUOTA"">" & "-1" & "</ATRIBUTO>"
        End If

        'cuotas 
        If Not xParametros.DocumentElement.SelectSingleNode("Cuotas") Is Nothing Then
            ' The whole Cuotas element from the request is copied into the attributes.
            sAP += xParametros.DocumentElement.SelectSingleNode("Cuotas").OuterXml
        End If

        ' iAPSF becomes the ASFCUOTA flag value, or is passed to getFlagsDefecto.
        If bAplicaSF Then
            iAPSF = 1
        End If

        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            sAP += xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            sAP += "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If

        ' Certifications stored for this loan at the apply date. The loops below read ValorTotal
        ' and FechaGeneracion from each PRSTMSSaldosCertificacion row.
        xSaldosTotales = oKatios.getSaldoCertificacion(CStr(Ctivo), dFechaAplica)

        ' Written even when the product gave no limit, in which case it is 0.
        sAP += "<ATRIBUTO ID=""LimitePagoTotal"">" & dLimPagoTotal & "</ATRIBUTO>"

        ' Example with VLR 500 and a stored balance in favor of 20: REF absent or APLSALDOS gives
        ' 520. Any other REF with bAplicaSF gives 20 only. Otherwise ALDIA gives 520 and any other
        ' method gives 500.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing OrElse xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper = "APLSALDOS" Then
            dVlrPago = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double) + PRSTMSSALDOS.SaldoAFavor
        Else
            If bAplicaSF Then
                dVlrPago = CType(PRSTMSSALDOS.SaldoAFavor, Double)
            Else
                If sMetodPagoTotal.Trim.ToUpper = "ALDIA" Then
                    dVlrPago = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double) + PRSTMSSALDOS.SaldoAFavor
                Else
                    dVlrPago = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double)
                End If

            End If
        End If

        bPagoTotalAnterior = False
        ' The total-payment check runs for loans not TERMINADO when dVlrPago reaches SaldoCapital
        ' plus SCAK, or certifications exist, or the product is AUMENTASF. validarMomento must
        ' also return False for PREPAGO. In VB, Not binds looser than =, so the third test is true
        ' when bPagoContraFirma is True.
        If (IdEstado.Trim.ToUpper <> "TERMINADO" AndAlso (dVlrPago >= Me.PRSTMSSALDOS.SaldoCapital + Me.PRSTMSSALDOS.SCAK OrElse Not xSaldosTotales.SelectSingleNode("RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing OrElse Not bPagoContraFirma = False)) AndAlso Not validarMomento("PREPAGO", xParametros, oCmdEjecutar, bAplicaSF) Then

            If Not xSaldosTotales.SelectSingleNode("RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing Then
                For Each xDatosCertTotales As XmlNode In xSaldosTotales.SelectNodes("RESPUESTA/PRSTMSSaldosCertificacion")
                    dMulti = CType(xDatosCertTotales.Attributes("ValorTotal").Value, Decimal)
                    dFPgoReferencia = CType(xDatosCertTotales.Attributes("FechaGeneracion").Value, Date)
                    ' The offered amount, the stored balance in favor and honorarios must reach
                    ' ValorTotal minus the limit. For example, 900 + 50 + 0 = 950 meets 1000 - 60
                    ' = 940, so a total payment is assumed.
                    If CType(dSaldoAFavor, Double) + PRSTMSSALDOS.SaldoAFavor + dHonorario >= CType(dMulti - dLimPagoTotal, Double) Then
                        bPagoTotalAnterior = True
                    End If
                Next
            Else
                'Si no existe una certificacion anterior solo se genera la certificacion al dia
                'y se continua con el pago al dia, sin buscar saldos anteriores
                bPagoTotalAnterior = True
            End If

            ' ALDIA asks getCertificadoaldia to liquidate with the method name and the full
            ' request. Any other method gets a plain certificate built with the default -1
            ' arguments, which the loop below may rebuild.
            If bPagoTotalAnterior Then

                'aqui se regeneran los saldos para obtener lo saldos al dia
                If sMetodPagoTotal.Trim.ToUpper = "ALDIA" Then
                    'se realiza el pago total al dia con intereses corrientes e intereses moratorios
                    xResultadoCalculoCertALDia = getCertificadoaldia(dFechaAplica, xnProducto, oCmdEjecutar, lError, -1, -1, True, sMetodPagoTotal, xParametros.OuterXml, -1)

                Else
                    'no se liquida el pago total anterior
                    xResultadoCalculoCertALDia = getCertificadoaldia(dFechaAplica, xnProducto, oCmdEjecutar, lError, -1, -1, False, "", "", -1)
                End If

            End If

        End If

        ' When a certificate was produced and the requested VLR alone covers its ValorTotal, it is
        ' appended to the certification list so the loop below can select it. If no stored
        ' certification existed, the list is first reset to an empty RESPUESTA root.
        If Not xResultadoCalculoCertALDia Is Nothing AndAlso xResultadoCalculoCertALDia.HasChildNodes AndAlso Not xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion") Is Nothing AndAlso
        Not xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal") Is Nothing AndAlso
        CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText, Double) >= CType(xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value, Double) Then
            If xSaldosTotales.DocumentElement.SelectSingleNode("//RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing Then
                xSaldosTotales.LoadXml("<RESPUESTA/>")
            End If
            xSaldosTotales.DocumentElement.SelectSingleNode("//RESPUESTA").AppendChild(xSaldosTotales.ImportNode(xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion"), True))
        End If


        If Not xSaldosTotales.SelectSingleNode("RESPUESTA/PRSTMSSaldosCertificacion") Is Nothing AndAlso Not IdEstado.Trim.ToUpper = "TERMINADO" Then

            ' Only the first qualifying certification is used, because bPagoTotalAldia blocks
            ' later matches. Unlike the earlier check, this sum leaves out the stored balance in
            ' favor: VLR 950 with limit 60 against ValorTotal 1000 qualifies, but with limit 0 it
            ' does not.
            For Each xDatosCertTotales As XmlNode In xSaldosTotales.SelectNodes("RESPUESTA/PRSTMSSaldosCertificacion")
                dMulti = CType(xDatosCertTotales.Attributes("ValorTotal").Value, Decimal)
                dFPgoReferencia = CType(xDatosCertTotales.Attributes("FechaGeneracion").Value, Date)

                If Not bPagoTotalAldia AndAlso CType(dSaldoAFavor, Double) + dHonorario >= CType(dMulti - dLimPagoTotal, Double) Then

                    ' REFPT marks the total payment, and SPAGOTOTALCERT embeds the matched
                    ' certification row as a child element.
                    sAP += "<ATRIBUTO ID=""REFPT"">" & "PAGOTOTAL" & "</ATRIBUTO>" 'ACA ES CUANDO SE HACE EL PAGO TOTAL A LA FECHA DE PAGO
                    sAP += "<ATRIBUTO ID=""SPAGOTOTALCERT"">" & xDatosCertTotales.OuterXml & "</ATRIBUTO>"


                    bPagoTotalAldia = True
                    ExtraInteresCorrientes = 0
                    dSumaSegFinales = 0

                    ' For methods other than ALDIA, the certificate is rebuilt carrying the
                    ' matched row's IntFinales and SegFinales, which are 0 when absent.
                    If Not sMetodPagoTotal.Trim.ToUpper = "ALDIA" Then
                        'no se liquida el pago total anterior
                        If Not xDatosCertTotales.Attributes.GetNamedItem("IntFinales") Is Nothing Then
                            ExtraInteresCorrientes = CType(xDatosCertTotales.Attributes.GetNamedItem("IntFinales").Value, Double)
                        End If

                        If Not xDatosCertTotales.Attributes.GetNamedItem("SegFinales") Is Nothing Then
                            dSumaSegFinales = CType(xDatosCertTotales.Attributes.GetNamedItem("SegFinales").Value, Double)
                        End If

                        xResultadoCalculoCertALDia = getCertificadoaldia(dFechaAplica, xnProducto, oCmdEjecutar, lError, ExtraInteresCorrientes, dSumaSegFinales, False, "", "", -1)

                    End If


                    ' The stored row's GCobranza and CXCInteresesAnticipados replace the fresh
                    ' ones. Their differences (stored minus fresh) are summed in dSumaMoraC and
                    ' added to Subtotal, SaldoCorriente and ValorTotal. For example, stored 30
                    ' against fresh 20 gives 10, which turns ValorTotal 1000 into 1010. The fresh
                    ' certificate must carry these attributes, or .Value throws.
                    If Not xResultadoCalculoCertALDia.DocumentElement Is Nothing Then

                        'valida interes moratorio
                        If Not xDatosCertTotales.Attributes.GetNamedItem("GCobranza") Is Nothing Then
                            dSumaMoraC += CType(xDatosCertTotales.Attributes.GetNamedItem("GCobranza").Value, Double) - CType(xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("GCobranza").Value, Double)
                            xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("GCobranza").Value = xDatosCertTotales.Attributes.GetNamedItem("GCobranza").Value
                        End If

                        If Not xDatosCertTotales.Attributes.GetNamedItem("CXCInteresesAnticipados") Is Nothing AndAlso Not xResultadoCalculoCertALDia.DocumentElement Is Nothing Then
                            dSumaMoraC += CType(xDatosCertTotales.Attributes.GetNamedItem("CXCInteresesAnticipados").Value, Double) - _
                                CType(xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXCInteresesAnticipados").Value, Double)
                            xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("CXCInteresesAnticipados").Value = xDatosCertTotales.Attributes.GetNamedItem("CXCInteresesAnticipados").Value
                        End If

                        'calcula valores nuevos..
                        xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal").Value = CType(xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("Subtotal").Value, Double) + dSumaMoraC
                        xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCorriente").Value = CType(xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("SaldoCorriente").Value, Double) + dSumaMoraC
                        xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value = CType(xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value, Double) + dSumaMoraC

                        ' SPAGOTOTAL embeds the adjusted certificate document.
                        sAP += "<ATRIBUTO ID=""SPAGOTOTAL"">" & xResultadoCalculoCertALDia.OuterXml & "</ATRIBUTO>"

                    End If

                End If
            Next
        End If


        ' The absolute path needs PRSTMSSaldosCertificacion as the certificate's document element.
        ' Only with a positive ValorTotal is it stored and sent as CERTALDIA, and bGenCertAldia
        ' then decides whether the payment method runs at all.
        If Not xResultadoCalculoCertALDia Is Nothing AndAlso xResultadoCalculoCertALDia.HasChildNodes AndAlso Not xResultadoCalculoCertALDia.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion") Is Nothing AndAlso
              Not xResultadoCalculoCertALDia.SelectSingleNode("/PRSTMSSaldosCertificacion/@ValorTotal") Is Nothing AndAlso CType(xResultadoCalculoCertALDia.SelectSingleNode("/PRSTMSSaldosCertificacion/@ValorTotal").Value, Double) > 0 Then

            oKatios.addSaldoCertificacion(xResultadoCalculoCertALDia)
            sAP += "<ATRIBUTO ID=""CERTALDIA"">" & xResultadoCalculoCertALDia.OuterXml & "</ATRIBUTO>"
            bGenCertAldia = True
        End If

        If bPagoTotalAldia Then
            ' Tells the payment method whether the loop above selected a total payment.
            sAP += "<ATRIBUTO ID=""APLICAPAGOTOTAL"">1</ATRIBUTO>"
        Else
            sAP += "<ATRIBUTO ID=""APLICAPAGOTOTAL"">0</ATRIBUTO>"
        End If

        'Amortizacion a Capital
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ABC']") Is Nothing Then
            ' ABC overrides the isAbonoCapital argument before it reaches getFlagsDefecto.
            isAbonoCapital = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ABC']").InnerXml, Boolean)
        End If
        'Amortizacion  Extraordinaria
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AEX']") Is Nothing Then
            ' AEX becomes iAMExtra, which is used in the explicit AEX flag or passed to
            ' getFlagsDefecto.
            bAmExtra = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AEX']").InnerXml, Boolean)
            If bAmExtra Then
                iAMExtra = 1
            End If
        End If

        ' bPagoTotalPuente is still False here, so FLAGS is always added. A TERMINADO loan gets
        ' only ASFAVOR. Otherwise, a non-empty sFlagsPago is appended after ASFCUOTA and AEX, or
        ' getFlagsDefecto builds the flags.
        If Not bPagoTotalPuente Then


            If IdEstado.Trim.ToUpper = "TERMINADO" Then
                sAP += "<ATRIBUTO ID=""FLAGS""><FLAG  NOMBRE=""ASFAVOR"" APLICA=""1"" /></ATRIBUTO>"
                bPagoTotalPuente = True

            Else

                If sFlagsPago <> "" Then
                    sDocVarParam = "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" & iAPSF & """ />"
                    sDocVarParam &= "<FLAG  NOMBRE=""AEX"" APLICA=""" & iAMExtra & """ />"
                    sAP += "<ATRIBUTO ID=""FLAGS"">" & sDocVarParam & sFlagsPago & "</ATRIBUTO>"

                Else

                    sAP += "<ATRIBUTO ID=""FLAGS"">" & getFlagsDefecto(iAPSF, isAbonoCapital, Nothing, iAMExtra, xParametros) & "</ATRIBUTO>"

                End If
            End If

        End If

        ' Closes the root. The single LoadXml below throws if any appended fragment was malformed.
        sAP += "</ATRIBUTOS>"

        'FECHA ULT TRX
        xAtributos.LoadXml(sAP)
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']") Is Nothing Then
            ' The last transaction date comes back as a string, optionally scoped to the
            ' COMPROBANTE, with failures reported in lError and sError.
            sDocTrx = oKatios.prestamo_getFechaUltTRX(IdPrestamo, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='COMPROBANTE']").InnerText.Trim, lError, sError)
        Else
            sDocTrx = oKatios.prestamo_getFechaUltTRX(IdPrestamo, "", lError, sError)
        End If


        ' Skipped when the lookup failed or returned nothing, or when FECHAPROC was sent. Only the
        ' FPG in xAtributos changes; dFechaAplica, already used for the certificates, keeps the
        ' requested date.
        If lError = 0 AndAlso Not sDocTrx Is Nothing AndAlso Not sDocTrx = "" AndAlso Not bAplicaSaldoCausado Then

            fpgTRX = CType(sDocTrx, Date)

            ' Example with FPG on day 10 and the last transaction on day 15: a manual payment with
            ' FECHAAPL on day 20 gets day 20, while FECHAAPL on day 12 gives day 15. A non-manual
            ' payment gets today. Dates are written as yyyy/MM/dd.
            If Not xAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") Is Nothing AndAlso fpgTRX > CType(xAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, Date) Then
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText.Trim = "0" Then
                    If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAAPL']") Is Nothing AndAlso fpgTRX < CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAAPL']").InnerText, Date) Then
                        xAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText = CType(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAAPL']").InnerText, Date).ToString("yyyy/MM/dd")
                    Else
                        xAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText = fpgTRX.ToString("yyyy/MM/dd")

                    End If
                Else
                    xAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText = CType(Now, Date).ToString("yyyy/MM/dd")
                End If

                ' Tells the caller through the ByRef flag that the payment was placed at or after
                ' the last transaction instead of the requested date.
                bAplPagoAnt = True

            End If

        End If

        'Saldos al dia
        If bGenCertAldia Then
            xRta = New XmlDocument

            ' Hands the assembled attributes to the payment method with the shared command and
            ' diario id. VLR is then copied back into xParametros, so the caller sees whatever
            ' value xAtributos holds after the call.
            xRta = oPM.prePago(xAtributos, oCmdEjecutar, lError, lIdiario)
            xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = xAtributos.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText

            ' The exit trace is written only on this path.
            Trace.we7Trace.GetInstance.escribir(1, "prePago ", "prePago Salio")

            Return xRta.OuterXml
        Else
            ' Without an up-to-date certificate, the payment method is not called and an empty
            ' RESPUESTA is returned.
            Return "<RESPUESTA></RESPUESTA>"
        End If


    End Function
End Class
