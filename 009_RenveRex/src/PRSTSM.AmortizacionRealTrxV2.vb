' Builds the as-of-date amortization table of one loan as an XmlDocument rooted at PRESTAMO, by
' concatenating XML text and parsing it once at the end. getAmortizacionRealTrxV2 reads company,
' payment and product settings, then writes transaction cuotas up to PRSTMSSALDOS.Cpagadas, an
' Estado 5 cuota from PRSTMSSALDOS when SCActual is not zero, and projected cuotas from the
' current balance up to the period reached by dFechaPago (or the full term). Each cuota carries
' its mora, other charges and taxes. An optional matured-loan pass adds zero-capital months that
' carry only selected charges, and additionals and sale data close the document. Instance fields
' serve as caches between calls (sPagoCuota, sPagoDCuota, gxAmortizacionInicial, gxAdicionales,
' gxVenta, oFestivos), and gsFFestivo must hold the candidate day before each holiday test.
Imports System.Data.SqlClient
Imports System.Xml
Imports PrisaDex

Partial Public Class PRSTSM
    ''' <summary>
    ''' Returns a new XmlDocument with PRESTAMO at the root and an AmortizacionAlDia child that
    ''' holds one Cuota element per cuota. dFechaPago is the date that cuota states and mora are
    ''' measured against, and bAplicaMora turns mora on for every cuota. The OuterXml of
    ''' xXMLConfigPagos is handed to every helper call. bManual, or the Saldos property, suppresses
    ''' the summary and the trailing additionals and sale nodes. bExtracto widens the transaction
    ''' cuotas to every number from zero. bAmortizacionInicial embeds the initial schedule, and
    ''' bAplicaRetenciones is passed to each tax calculation.
    ''' </summary>
    Public Function getAmortizacionRealTrxV2(bAplicaMora As Boolean, bAplicaMoraSeguro As Boolean,
                                             dFechaPago As Date,
                                             oCmdEjecutar As SqlCommand, xXMLConfigPagos As Xml.XmlDocument,
                                             bAplicaSancion As Boolean,
                                             Optional xCuotasVenta As Xml.XmlDocument = Nothing,
                                             Optional bExtracto As Boolean = False,
                                             Optional bManual As Boolean = False,
                                             Optional bAmortizacionInicial As Boolean = False,
                                             Optional xParametros As Xml.XmlDocument = Nothing,
                                             Optional ByVal bAplicaRetenciones As Boolean = True) As Xml.XmlDocument
        ' The FRNKatios instance is built for gsIdKatios. It answers the configuration, product,
        ' holiday, additionals and sale lookups below, and it receives this loan through
        ' OCPrestamo after the calculation-mode query.
        Dim oKatios As New FRNKatios(gsIdKatios)
        Dim dInteresIncorporacion As Double = 0
        ' sConfCalculo picks the interest formula for the incorporation interest and for every
        ' mora amount below. Each comparison trims it and upper-cases it, so "lineal " and
        ' "LINEAL" reach the same case. Any value that is not listed falls back to the linear
        ' formula.
        Dim sConfCalculo As String = oKatios.getConfiguracionCalculoFinanciero
        Dim tasaMoraT As Double
        Dim dMoraDia As Double

        ' xCuotasVenta falls back first to gxVenta and then to an empty RESPUESTA/VENTA skeleton.
        ' Every later FD/VD lookup therefore has a DocumentElement to query. With the skeleton no
        ' VD node exists, so every cuota gets the Propio and CHEQUE defaults.
        If xCuotasVenta Is Nothing Then
            xCuotasVenta = gxVenta
        End If
        If xCuotasVenta Is Nothing Then
            xCuotasVenta = New Xml.XmlDocument
            xCuotasVenta.LoadXml("<RESPUESTA><VENTA></VENTA></RESPUESTA>")
        End If
        If Not xCuotasVenta Is Nothing Then
            ' A document that exists but was never loaded has an OuterXml that trims to empty and
            ' a DocumentElement of Nothing. It is replaced by the same skeleton so that the
            ' per-cuota lookups do not throw.
            If xCuotasVenta.OuterXml.Trim = "" Then
                xCuotasVenta = New Xml.XmlDocument
                xCuotasVenta.LoadXml("<RESPUESTA><VENTA></VENTA></RESPUESTA>")
            End If
        End If

        'Interes de los dias de incorporacion segun la configuracion del calculo financiero
        Select Case sConfCalculo.Trim.ToUpper
            Case "LINEAL"
                ' The linear case accrues the monthly rate over a 30-day month. With Interes 2,
                ' CapitalSolicitado 1000000 and 15 incorporation days, the result is
                ' 2/100*1000000/30*15 = 10000.
                dInteresIncorporacion = Interes / 100 * CapitalSolicitado / 30 * DiasIncorporacion
            Case "FINANCIERO"
                ' The monthly rate is compounded twelve times into an effective annual rate: a
                ' gdInteres of 2 gives 1.02^12-1, about 0.26824. This branch reads gdInteres and
                ' gdCapitalSolicitado, while the other branches read Interes and
                ' CapitalSolicitado.
                tasaMoraT = Math.Pow(gdInteres / 100 + 1, 12) - 1
                ' With no periodic payment and a present value of minus the capital, FV returns
                ' capital*(1+rate)^(days/360), and subtracting the capital leaves only the
                ' interest. For 1000000 at 0.26824 over 15 days, 1.26824^(15/360) is about
                ' 1.00995, so the result is about 9950, just under the linear 10000. When
                ' DiasIncorporacion is zero, FV is skipped and the value stays 0.
                If DiasIncorporacion <> 0 Then dInteresIncorporacion = FV(tasaMoraT, DiasIncorporacion / 360, 0, -gdCapitalSolicitado, DueDate.EndOfPeriod) - gdCapitalSolicitado
            Case Else
                dInteresIncorporacion = Interes / 100 * CapitalSolicitado / 30 * DiasIncorporacion
        End Select
        ' Every money figure in this method is rounded to oloParametros.Decimales before it is
        ' used or written. This keeps the attribute values consistent with one another.
        dInteresIncorporacion = Math.Round(dInteresIncorporacion, oloParametros.Decimales)

        ' oKatios receives a reference to this loan instance, so its later calls can read loan
        ' data from it.
        oKatios.OCPrestamo = Me
        'Las bases para la liquidacion de mora y seguro.
        Dim bAplicaMoraConf As Boolean = True
        ' bAplicaMoraS holds the CMORAT setting. When it is True, the mora base is the whole
        ' installment (capital plus interest) instead of capital only, in every branch below.
        Dim bAplicaMoraS As Boolean = False
        ' bAmortizacionCompleta holds the AMCOMPLETA flag. When it is set, the projection runs to
        ' Plazo and then continues until the balance is used up, instead of stopping at the period
        ' reached by dFechaPago.
        Dim bAmortizacionCompleta As Boolean = False
        Dim bCuentasMora As Boolean = False
        Dim bCuentasMoraS As Boolean = False
        Dim xConfigMoraYSeg As XmlDocument = New XmlDocument
        Dim dMoraPVar As Double = 0
        Dim dcapitalMora As Double = 0
        ' When xConfEmpresa is set it is used as is. Being a reference, xConfigMoraYSeg is
        ' then the same XmlDocument, so the next block loads the payment rules into a new
        ' document and the content of xConfEmpresa stays as it was.
        If xConfEmpresa Is Nothing Then
            xConfigMoraYSeg = oKatios.empresa_Configuracionv2()
        Else
            xConfigMoraYSeg = xConfEmpresa
        End If
        ' The company configuration must contain a /RESPUESTA/katios node. Otherwise
        ' SelectSingleNode returns Nothing and the attribute read on the next line throws a
        ' NullReferenceException.
        Dim xNodKatios As Xml.XmlNode = xConfigMoraYSeg.SelectSingleNode("/RESPUESTA/katios")
        Dim bMoraConSancion As Boolean = True
        If Not xNodKatios.Attributes("XMLConfigPagos") Is Nothing Then
            ' The XMLConfigPagos attribute stores an XML document as text. An ISO-8859-1
            ' declaration is placed in front of it before parsing. If the stored text carries its
            ' own declaration, LoadXml sees a second declaration and throws.
            Dim xPagosEmpresa As String = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" +
                                          Trim(xNodKatios.Attributes("XMLConfigPagos").InnerText)
            xConfigMoraYSeg = New XmlDocument
            xConfigMoraYSeg.LoadXml(xPagosEmpresa)
            ' Each CONFIG code is read only when its node exists, so any missing code keeps the
            ' default set above. VALOR must be text that CBool accepts, such as True or False, or
            ' an InvalidCastException ends the call.
            If Not xConfigMoraYSeg.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") Is Nothing Then _
                bMoraConSancion = CBool(xConfigMoraYSeg.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value)
            If Not xConfigMoraYSeg.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']") Is Nothing Then _
                bAplicaMoraConf = CBool(xConfigMoraYSeg.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']").Attributes.GetNamedItem("VALOR").Value)
            If Not xConfigMoraYSeg.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']") Is Nothing Then _
                bAplicaMoraS = CBool(xConfigMoraYSeg.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']").Attributes.GetNamedItem("VALOR").Value)
        End If
        ' An empty payment configuration has an OuterXml of "", and all three flags then keep
        ' False. Otherwise the FLAG children of its root element are found by NOMBRE. The CAPITAL
        ' and INTERES flags read their MORA attribute, and AMCOMPLETA reads APLICA.
        If xXMLConfigPagos.OuterXml <> "" Then
            If Not xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='CAPITAL']") Is Nothing Then bCuentasMora = CBool(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='CAPITAL']").Attributes.GetNamedItem("MORA").Value)
            If Not xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='INTERES']") Is Nothing Then bCuentasMoraS = CBool(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='INTERES']").Attributes.GetNamedItem("MORA").Value)
            If Not xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='AMCOMPLETA']") Is Nothing Then bAmortizacionCompleta = CBool(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='AMCOMPLETA']").Attributes.GetNamedItem("APLICA").Value)
        End If
        ' dCuotaNivelada is the level installment used for each projected cuota. For PVAR loans
        ' the initial schedule can replace it cuota by cuota.
        Dim dCuotaNivelada As Double = CDbl(Math.Round(ValorCuotaCorriente, oloParametros.Decimales))
        ' The projection starts from the current capital balance and from the count in Cpagadas.
        ' Both are rounded, so the running balance only ever loses rounded capital shares.
        Dim dSaldoPrestamo As Double = Math.Round(PRSTMSSALDOS.SaldoCapital, oloParametros.Decimales)
        Dim numCuota As Integer = PRSTMSSALDOS.Cpagadas
        ' dInteres is the interest of the first projected cuota: the balance times the monthly
        ' rate. A balance of 1000000 at an Interes of 2 gives 20000. The non-PVAR loop recomputes
        ' it after each regular cuota.
        Dim dInteres As Double = Math.Round(dSaldoPrestamo * (Interes / 100), oloParametros.Decimales)
        Dim xAmortizacionTemp As New Xml.XmlDocument
        Dim iPagoEfectuado As Decimal = 0
        Dim iPagoAdicionales As Decimal = 0
        Dim xAmortizacionCapital As String = "" ' almacena la amortizacion al dia
        Dim xAPagoDCuota As String = ""
        Dim xAPagoCCuota As String = ""
        Dim dPDCuota As Double = 0 ' para almacenar el valor de los pagos de otros cargos
        Dim xAmortizacionInicialT As Xml.XmlDocument
        ' crearAmortizacionInicial is expected to fill gxAmortizacionInicial, since the field is
        ' read straight after the call. Once the field is filled, later calls on the same instance
        ' reuse that schedule.
        If gxAmortizacionInicial Is Nothing Then
            crearAmortizacionInicial()
            xAmortizacionInicialT = gxAmortizacionInicial
        Else
            xAmortizacionInicialT = gxAmortizacionInicial
        End If
        ' sAmortizacionTablaT starts as Nothing, and VB string concatenation treats Nothing as
        ' empty, so the first += gives "<PRESTAMO>". Everything appended from here on must add up
        ' to well-formed XML, or the LoadXml near the end throws.
        Dim sAmortizacionTablaT As String
        sAmortizacionTablaT += "<PRESTAMO>"
        ' The loan summary is written only for non-manual runs while Saldos is False.
        ' GetResumenPrestamoTrx receives the caller's oCmdEjecutar, like every database helper in
        ' this method.
        If Not bManual AndAlso Not Saldos Then
            sAmortizacionTablaT += GetResumenPrestamoTrx(oCmdEjecutar, bExtracto)
        End If
        ' The initial schedule is inlined as its full OuterXml. The same document is also the
        ' lookup source for the PVAR installment and interest overrides further down.
        If bAmortizacionInicial Then sAmortizacionTablaT += xAmortizacionInicialT.OuterXml
        'obtener los pagos por cuota al dia para no calcular en cada iteracion
        Dim sAPagoCCuota As String = ""
        ' sPagoCuota and sPagoDCuota form a per-instance cache. They are computed with False only
        ' while sPagoCuota is Nothing, so repeated calls on the same object skip both queries. The
        ' projection loops overwrite sPagoDCuota cuota by cuota. A later call that finds the cache
        ' set therefore starts dPDCuota from whatever the last projected cuota left there.
        If sPagoCuota Is Nothing Then
            sPagoCuota = getPagosCuota(False, xXMLConfigPagos.OuterXml, oCmdEjecutar)
            sPagoDCuota = getDPagosCuota(False, xXMLConfigPagos.OuterXml, oCmdEjecutar)
        End If
        ' The cached charge string is kept in several copies. sAPagoCCuota is the working string
        ' that changes per cuota, xAPagoCCuota keeps the default to return to when no per-cuota
        ' override exists, and dPDCuota keeps the default other-charges amount, converted to
        ' Double.
        sAPagoCCuota = sPagoCuota
        xAPagoCCuota = sPagoCuota
        dPDCuota = sPagoDCuota
        ' The True variants are always recomputed, and they feed only the PRSTMSSALDOS cuota
        ' below. sAPagoDCuota is that cuota's other-charges amount as numeric text, and
        ' sAPagoCuota is its charge-attribute string.
        sAPagoDCuota = getDPagosCuota(True, xXMLConfigPagos.OuterXml, oCmdEjecutar)
        sAPagoCuota = getPagosCuota(True, xXMLConfigPagos.OuterXml, oCmdEjecutar)

        ' Charge strings are spliced raw into element tags, so they must be sequences of
        ' name="value" attributes. Here the default string decorates the AmortizacionAlDia element
        ' itself.
        sAmortizacionTablaT += "<AmortizacionAlDia " + sAPagoCCuota + " >"
        Dim dValorMoraC As Double = 0
        Dim dMoraAcumulada As Double = 0
        Dim dDiasMoraC As Double = 0
        Dim bActualizarCapital As Boolean = False
        Dim bPendietePeriodosMorac As Boolean = False
        Dim dCorrienteAcumulada As Double = 0
        Dim dCarteraMora As Double = 0
        Dim dMoraSAcumulada As Double = 0

        ' Days360 supplies the 30/360 day counts that only the FINANCIERO mora formula uses.
        Dim oDays360t As New Days360
        ' PARA saber si el dia del pago, caido a festivo, se debe cambiar de fecha.
        Dim bFechasHabiles As Boolean = False
        Dim xConfTipoProdTrx As New XmlDocument
        Dim xConfigProductoTrx As New XmlDocument
        'Cargar la configuracion del Producto
        If XProductoO Is Nothing Then
            ' Product settings come from XProductoO when it is set, and otherwise from a query for
            ' Producto. Their row carries the xAPLPago XML and the Mora rate.
            xConfTipoProdTrx = oKatios.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xConfTipoProdTrx = XProductoO
        End If
        ' Each guard short-circuits. A missing row, a missing xAPLPago attribute or a missing
        ' PAGOS/DHABILES attribute leaves bFechasHabiles False, and no mora start date is then
        ' moved to a business day.
        If Not xConfTipoProdTrx Is Nothing AndAlso xConfTipoProdTrx.SelectSingleNode("/RESPUESTA/row") IsNot Nothing AndAlso xConfTipoProdTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago") IsNot Nothing Then
            xConfigProductoTrx = New XmlDocument
            xConfigProductoTrx.LoadXml(xConfTipoProdTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
        End If
        'Verifica si en la configuracion del producto esta activo el parametro de dias habiles
        If Not xConfigProductoTrx Is Nothing AndAlso Not xConfigProductoTrx.SelectSingleNode("PAGOS") Is Nothing AndAlso Not xConfigProductoTrx.SelectSingleNode("PAGOS").Attributes("DHABILES") Is Nothing Then
            bFechasHabiles = CBool(xConfigProductoTrx.SelectSingleNode("PAGOS").Attributes("DHABILES").Value)
        End If
        'Si ese parametro es True entonces carga los festivos a una lista
        If bFechasHabiles Then
            ' Holidays are loaded only when business days are switched on. Every oFestivos.Exists
            ' call below sits inside an If bFechasHabiles block, so the list is not touched
            ' otherwise.
            oFestivos = oKatios.get_Festivos
        End If
        ' sConceptosC is cleared on entry and again just before the return, so no value from a
        ' previous run reaches the helpers called here.
        sConceptosC = Nothing
        If XProductoO Is Nothing Then
            xConfTipoProdTrx = oKatios.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xConfTipoProdTrx = XProductoO
        End If
        ' IMora, the product mora rate, is read unconditionally, so a /RESPUESTA/row node with a
        ' Mora attribute must exist or the call throws. IMora drives the LINEAL, FINANCIERO and
        ' default mora formulas. MORAANUAL uses the loan's Interes instead.
        IMora = CDbl(xConfTipoProdTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Mora").Value)
        If bExtracto Then
            Dim nConta As Integer = PRSTMSSALDOS.Cpagadas
            ' In statement mode a transaction cuota is written for every number from 0 through
            ' Cpagadas inclusive. With Cpagadas at 3, that makes four calls, for 0, 1, 2 and 3.
            For i As Integer = 0 To nConta
                sAmortizacionTablaT += prestamo_getTRXCuotaTrxV2(i, IdPrestamo, oCmdEjecutar, xCuotasVenta,
                                xXMLConfigPagos.OuterXml, xAmortizacionInicialT, iPagoEfectuado, xAmortizacionCapital, iPagoAdicionales, xAPagoDCuota, bExtracto)
            Next
            ' gxTrxCuotaT is cleared after the transaction cuotas in both branches. Whatever the
            ' calls left in it therefore does not carry over into the next call.
            gxTrxCuotaT = Nothing
        Else
            ' Outside statement mode only the cuota numbered Cpagadas is written, and only when it
            ' lies between 1 and Plazo. With Cpagadas at 0, nothing is written here.
            If PRSTMSSALDOS.Cpagadas >= 1 AndAlso PRSTMSSALDOS.Cpagadas <= Plazo Then
                sAmortizacionTablaT += prestamo_getTRXCuotaTrxV2(PRSTMSSALDOS.Cpagadas, IdPrestamo, oCmdEjecutar, xCuotasVenta,
                      xXMLConfigPagos.OuterXml, xAmortizacionInicialT, iPagoEfectuado, xAmortizacionCapital, iPagoAdicionales, xAPagoDCuota, bExtracto)
            End If
            gxTrxCuotaT = Nothing
        End If

        ' dtFechaActual starts at Date.MinValue. It is the date mora counts from, and it is also
        ' the date handed to the payment helpers.
        Dim dtFechaActual As Date
        Dim dFechaDAPaso As Date
        Dim xConfNodeTemp As XmlNode
        ' When SCActual is not zero, one more Cuota with Estado 5 is built directly from
        ' PRSTMSSALDOS. It uses SCAK as capital and SCAI as interest, for cuota number Cpagadas.
        If PRSTMSSALDOS.SCActual <> 0 Then
            ' dtFechaActual is still Date.MinValue here, so this test always holds and both dates
            ' start at FechaUltimoPago. dFechaDAPaso keeps that value for the restore after the
            ' mora calculation.
            If dtFechaActual <= PRSTMSSALDOS.FechaUltimoPago Then
                dtFechaActual = PRSTMSSALDOS.FechaUltimoPago
                dFechaDAPaso = dtFechaActual
            End If
            'para reasignar la fecha del ultimo pago
            If PRSTMSSALDOS.FechaUltimoPago < FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") Then
                dtFechaActual = FechaInicial.AddMonths(numCuota)
            Else
                dtFechaActual = PRSTMSSALDOS.FechaUltimoPago
            End If

            sAmortizacionTablaT += "<Cuota "
            sAmortizacionTablaT += " Estado=""5"""
            sAmortizacionTablaT += " NoCuota=""" & PRSTMSSALDOS.Cpagadas & """"
            sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
            sAmortizacionTablaT += " Capital=""" & CDbl(Math.Round(PRSTMSSALDOS.SCAK, oloParametros.Decimales)) & """"
            sAmortizacionTablaT += " Interes=""" & CDbl(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales)) & """"
            sAmortizacionTablaT += " CuotaCorriente=""" & CDbl(Math.Round(PRSTMSSALDOS.SCAI + PRSTMSSALDOS.SCAK, oloParametros.Decimales)) & """"
            sAmortizacionTablaT += " Saldo=""" & CDbl(Math.Round(PRSTMSSALDOS.SaldoCapital, oloParametros.Decimales)) & """"
            sAmortizacionTablaT += " FechaPago=""" & PRSTMSSALDOS.FechaUltimoPago.ToString("yyyy/MM/dd") & """"

            ' Mora is computed only when the caller asks for it and capital is still owed on this
            ' cuota (SCAK > 0).
            If bAplicaMora AndAlso PRSTMSSALDOS.SCAK > 0 Then
                ' This is the same-month rule. While ARMORA is on, a payment 20 days after the due
                ' day but in the same calendar month gives no mora. A payment two days into the
                ' next month does get mora.
                If Not (bAplicaMoraConf AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))) Then
                    If bAplicaMoraS Then
                        ' Under CMORAT the base includes the owed interest. With SCAK 50000 and
                        ' SCAI 10000, the base is 60000 instead of 50000.
                        dCarteraMora = Math.Round(PRSTMSSALDOS.SCAI + PRSTMSSALDOS.SCAK, oloParametros.Decimales)
                    Else
                        dCarteraMora = PRSTMSSALDOS.SCAK
                    End If
                    ' dDiasMoraC starts as calendar days from the last payment date to dFechaPago.
                    ' The FINANCIERO case replaces it with a 30/360 count from dtFechaActual.
                    dDiasMoraC = DateDiff(DateInterval.Day, PRSTMSSALDOS.FechaUltimoPago, dFechaPago)

                    'Validar si el parametro fechas habiles esta activo
                    If bFechasHabiles Then
                        ' The candidate day is pushed to a business day. A Sunday moves on one
                        ' day, a Saturday two, and a holiday one, repeating until no rule matches.
                        ' A Saturday followed by a Monday holiday therefore ends on Tuesday.
                        Dim dFHabilF As Date = dtFechaActual
                        ' gsFFestivo is moved in step with dFHabilF before every holiday test.
                        ' buscaFestivo receives only the list items, so this shared field is the
                        ' only way this method passes it the candidate day.
                        gsFFestivo = dtFechaActual
                        While dFHabilF.DayOfWeek = DayOfWeek.Sunday OrElse
                              dFHabilF.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                            If dFHabilF.DayOfWeek = DayOfWeek.Sunday Then
                                dFHabilF = dFHabilF.AddDays(1)
                                gsFFestivo = dFHabilF
                            ElseIf dFHabilF.DayOfWeek = DayOfWeek.Saturday Then
                                dFHabilF = dFHabilF.AddDays(2)
                                gsFFestivo = dFHabilF
                            ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                                dFHabilF = dFHabilF.AddDays(1)
                                gsFFestivo = dFHabilF
                            End If
                        End While
                        dFechaDAPaso = dtFechaActual
                        ' The shifted day is used only when it reaches dFechaPago. Then the mora
                        ' days become zero or negative, and a negative amount is written as 0
                        ' below, so a payment on the next business day after a weekend due date
                        ' carries no mora.
                        If dFHabilF >= dFechaPago Then
                            dtFechaActual = dFHabilF
                        ElseIf IdKatios.Trim.ToUpper = "FSM" And dFHabilF = dFechaPago Then
                            dtFechaActual = dFHabilF
                        End If
                    End If
                    Select Case sConfCalculo.Trim.ToUpper
                        Case "LINEAL"
                            ' The linear mora charges the monthly IMora over a 30-day month for
                            ' each calendar day. A base of 100000 at IMora 3 for 10 days gives
                            ' 100000*0.03/30*10 = 1000.
                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                        Case "FINANCIERO"
                            ' IMora is compounded twelve times into an effective annual rate, so
                            ' IMora 3 gives 1.03^12-1, about 0.42576.
                            tasaMoraT = Math.Pow(IMora / 100 + 1, 12) - 1
                            ' FV grows the base by (1+annual)^(days360/360), and the base is then
                            ' subtracted. For 30 days this is exactly 1.03, so 100000 accrues
                            ' 3000. For 15 days it is 1.03^0.5, about 1.014889, which gives 1489
                            ' against a linear 1500.
                            dValorMoraC = Math.Round(FV(tasaMoraT, oDays360t.Days360(dtFechaActual, dFechaPago) / 360, 0, -dCarteraMora, DueDate.EndOfPeriod) - dCarteraMora, oloParametros.Decimales)
                            dDiasMoraC = oDays360t.Days360(dtFechaActual, dFechaPago)
                        Case "MORAANUAL"
                            ' MORAANUAL compounds the loan's own Interes, not IMora, into an
                            ' annual rate. It then derives a per-day factor using the fixed
                            ' exponent in the code, scales it by 1.5, and charges it per calendar
                            ' day on the base.
                            tasaMoraT = Math.Pow(Interes / 100 + 1, 12) - 1
                            dMoraDia = (Math.Pow(1 + tasaMoraT, 0.0027397260273972603) - 1) * 1.5
                            dValorMoraC = Math.Round(dMoraDia * dCarteraMora * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                        Case Else
                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                    End Select
                    ' dtFechaActual goes back to dFechaDAPaso, so the business-day shift changes
                    ' only the mora amount. Without business days the helpers below see
                    ' FechaUltimoPago. With business days they see the later of payment date and
                    ' due date. When mora is off, this restore does not run and they see the
                    ' later-of date.
                    dtFechaActual = dFechaDAPaso

                    ' DiasMoraC and DiasMoraTotal both carry dDiasMoraC here. ValorMoraC writes a
                    ' negative amount as 0. ValorMoraTotal and CuotaTotal further down use the
                    ' unclamped dValorMoraC.
                    sAmortizacionTablaT += " DiasMoraC= """ & dDiasMoraC & """"
                    sAmortizacionTablaT += " DiasMoraTotal= """ & dDiasMoraC & """"
                    If dValorMoraC < 0 Then
                        sAmortizacionTablaT += " ValorMoraC= """ & 0 & """"
                    Else
                        sAmortizacionTablaT += " ValorMoraC= """ & dValorMoraC & """"
                    End If
                Else
                    'Mora Desactivada
                    sAmortizacionTablaT += " DiasMoraC= ""0"""
                    sAmortizacionTablaT += " ValorMoraC= ""0"""
                    ' With mora off, dDiasMoraC is zeroed so the payment helpers receive zero
                    ' days. dValorMoraC keeps its initial 0, so ValorMoraTotal and CuotaTotal add
                    ' nothing for mora.
                    dDiasMoraC = 0
                End If
            Else
                'Mora Desactivada
                sAmortizacionTablaT += " DiasMoraC= ""0"""
                sAmortizacionTablaT += " ValorMoraC= ""0"""
                dDiasMoraC = 0
            End If
            ' Se calculan los pagos parciales que representan los pagos a cuentas adicionales para cada cuota
            Dim xPagosAdicionaleT As String = sAPagoCuota
            ' aplPagosMetodologia receives sAPagoCuota and can rewrite it. The string is saved
            ' first, the rewritten one is appended after the helper's returned attributes, and
            ' then the saved copy is put back.
            sAmortizacionTablaT += aplPagosMetodologia(True, xXMLConfigPagos,
                                                       dFechaPago, dtFechaActual,
                                                       numCuota, dDiasMoraC,
                                                       xXMLConfigPagos.OuterXml, PRSTMSSALDOS.SCAK, PRSTMSSALDOS.SCAI, sAPagoCuota, oCmdEjecutar)
            ' The amount returned by aplPagosDMetodologia is converted to Double. It enters
            ' CuotaTotal next to mora and the other charges.
            dMoraSAcumulada = CDbl(aplPagosDMetodologia(True, xXMLConfigPagos,
                                                        dFechaPago, dtFechaActual,
                                                        numCuota, dDiasMoraC,
                                                        xXMLConfigPagos.OuterXml, PRSTMSSALDOS.SCAK, PRSTMSSALDOS.SCAI, oCmdEjecutar))

            sAmortizacionTablaT += sAPagoCuota ' Se concatena la cadena con los adicionales pagados
            sAPagoCuota = xPagosAdicionaleT ' restablece la cadena inicial
            ' The numeric text in sAPagoDCuota is converted to Double in the sum. With SCAK 50000,
            ' SCAI 10000, other charges 2000, mora 1000 and a helper amount of 300,
            ' dCorrienteAcumulada is 63300.
            dCorrienteAcumulada = Math.Round(PRSTMSSALDOS.SCAK + PRSTMSSALDOS.SCAI + sAPagoDCuota + dValorMoraC + dMoraSAcumulada, oloParametros.Decimales)
            sAmortizacionTablaT += " ValorMoraTotal= """ & dValorMoraC & """"
            ' getImpuestosValor is computed from the rounded interest, the default charge string,
            ' the retention flag and a MORA attribute, and its result is subtracted. With taxes of
            ' 400, the 63300 above becomes a CuotaTotal of 62900. The same value is also written
            ' as Impuestos.
            sAmortizacionTablaT += " CuotaTotal=""" & dCorrienteAcumulada - getImpuestosValor(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales) _
                                        , sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
            sAmortizacionTablaT += " Impuestos= """ & getImpuestosValor(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
            ' The sale lookup finds the VD under FD whose Cuota attribute equals this cuota
            ' number. TVenta takes its parent's Nombre and TTitulo its TipoDocumento.
            ' SecurityElement.Escape turns characters such as &, < and quotes into entities so the
            ' names cannot break the XML text. With no match, the defaults Propio and CHEQUE are
            ' written.
            xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & PRSTMSSALDOS.Cpagadas & "']")
            If Not xConfNodeTemp Is Nothing Then
                sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes("Nombre").Value) & """"
                sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
            Else
                sAmortizacionTablaT += " TVenta= ""Propio"""
                sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
            End If
            ' Decimal.Parse needs sAPagoDCuota to be numeric text in the current culture's format.
            ' Anything else throws a FormatException and ends the call.
            sAmortizacionTablaT += " TotalOtrosCargos= """ & Math.Round(Decimal.Parse(sAPagoDCuota),
                                                              oloParametros.Decimales) & """"
            sAmortizacionTablaT += "> "
            ' The element's children are the tax node, followed by the partial payments that
            ' getPagoTrxParcialV2 returns for cuota Cpagadas.
            sAmortizacionTablaT += getImpuestosNodo(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """")
            sAmortizacionTablaT += getPagoTrxParcialV2(PRSTMSSALDOS.Cpagadas, xCuotasVenta, xXMLConfigPagos.OuterXml, oCmdEjecutar)
            sAmortizacionTablaT += "</Cuota>"

        End If

        ' iEstadoCuota holds the state of a projected cuota that is not overdue: 1 while it lies
        ' before the period reached by dFechaPago, and 4 for the cuota of that period. Overdue
        ' cuotas write 3 directly.
        Dim iEstadoCuota As Integer = 0
        Dim nPNoCuota As Integer = 0
        ' getPeriodosCartera is handed nPNoCuota and must leave in it the period count reached by
        ' dFechaPago from FechaInicial. Nothing else sets nPNoCuota before its use below.
        getPeriodosCartera(FechaInicial, dFechaPago, nPNoCuota)
        If bAmortizacionCompleta Then nPNoCuota = Plazo
        ' The +1 makes the limit inclusive of the next cuota. With Cpagadas at 2 and a period
        ' count of 4, nPNoCuota becomes 5. Under AMCOMPLETA it becomes Plazo+1.
        nPNoCuota += 1
        ' PVAR loans take their installment and interest for each cuota from the initial schedule,
        ' and their interest is not recomputed from the balance. Every other loan type recomputes
        ' the interest after each regular cuota.
        Select Case IdTipoPrestamo
            Case "PVAR"
                ' Each pass writes at most one Cuota. A closing branch sets the balance to zero,
                ' and the regular branch reduces it by the rounded capital share, so the loop ends
                ' either on a zero balance or through the Exit While checks.
                While dSaldoPrestamo > 0

                    ' The mora amounts are reset for each cuota, so a cuota that is not overdue
                    ' writes and sums a mora of zero.
                    dValorMoraC = 0
                    dMoraAcumulada = 0
                    numCuota += 1
                    ' hmCargosString, keyed by cuota number, can replace the charge-attribute
                    ' string for a single cuota. Otherwise the default kept in xAPagoCCuota is
                    ' used.
                    If Not hmCargosString Is Nothing AndAlso hmCargosString.ContainsKey(numCuota) Then
                        sAPagoCCuota = hmCargosString.Item(numCuota)
                    Else
                        sAPagoCCuota = xAPagoCCuota
                    End If

                    ' hmCargosValor does the same for the other-charges amount, which otherwise
                    ' falls back to dPDCuota.
                    If Not hmCargosValor Is Nothing AndAlso hmCargosValor.ContainsKey(numCuota) Then
                        sPagoDCuota = hmCargosValor.Item(numCuota)
                    Else
                        sPagoDCuota = dPDCuota
                    End If
                    ' This check is the stop rule. With nPNoCuota at 5 and Cpagadas at 2, cuotas 3
                    ' and 4 get state 1 and cuota 5 gets state 4 and sets bActualizarCapital. The
                    ' next pass, for cuota 6, exits before writing. Under AMCOMPLETA no exit
                    ' occurs, and later cuotas keep state 4.
                    If bActualizarCapital And Not bAmortizacionCompleta Then
                        Exit While
                    ElseIf nPNoCuota - numCuota = 0 Then
                        iEstadoCuota = 4
                        bActualizarCapital = True
                    ElseIf nPNoCuota - numCuota < 0 Then
                        If Not bAmortizacionCompleta Then
                            Exit While
                        End If
                    Else
                        iEstadoCuota = 1
                    End If
                    'Actualiza el valor de la cuota y del interes con la amortizacion inicial
                    If Not xAmortizacionInicialT.SelectSingleNode("/AmortizacionInicial/Cuota[@NoCuota='" & numCuota & "']/@CuotaCorriente") Is Nothing Then dCuotaNivelada = xAmortizacionInicialT.SelectSingleNode("/AmortizacionInicial/Cuota[@NoCuota='" & numCuota & "']/@CuotaCorriente").Value
                    If Not xAmortizacionInicialT.SelectSingleNode("/AmortizacionInicial/Cuota[@NoCuota='" & numCuota & "']/@Interes") Is Nothing Then dInteres = xAmortizacionInicialT.SelectSingleNode("/AmortizacionInicial/Cuota[@NoCuota='" & numCuota & "']/@Interes").Value
                    'Se controla para que no cuente algun saldo negativo por alguna inconsistencia
                    If ((dSaldoPrestamo - (dCuotaNivelada - dInteres)) < dTopeAmortiza AndAlso (dSaldoPrestamo - (dCuotaNivelada - dInteres)) > -dTopeAmortiza) Then

                        ' The charge string is saved here so that it can be put back after this
                        ' cuota's helpers may have rewritten it.
                        Dim xAPagoCuotaT As String = sAPagoCCuota ' almacena los valores de los adicionales del mes
                        sAmortizacionTablaT += "<Cuota "
                        ' A cuota is overdue when its due date lies before dFechaPago by at least
                        ' one calendar day. It then gets state 3 and mora. A cuota due on the
                        ' payment day or later gets iEstadoCuota, zero-mora attributes, and no
                        ' payment-helper calls.
                        If DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) > 0 Then
                            sAmortizacionTablaT += " Estado=""3"""
                            If bAplicaMora Then
                                If Not (bAplicaMoraConf AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))) Then
                                    If bAplicaMoraS Then
                                        ' The mora base comes from the level installment (with
                                        ' CMORAT) or from the installment minus interest. It does
                                        ' not use the residual-adjusted capital written below.
                                        dCarteraMora = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                                    Else
                                        dCarteraMora = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                                    End If
                                    ' Mora for a projected cuota counts from its own due date, not
                                    ' from the last payment.
                                    dDiasMoraC = DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago)
                                    dtFechaActual = FechaInicial.AddMonths(numCuota)

                                    'Validar si el parametro fechas habiles esta activo
                                    If bFechasHabiles Then
                                        ' Same business-day shift as in the PRSTMSSALDOS cuota:
                                        ' Sunday +1, Saturday +2, holiday +1, until a business day
                                        ' is reached, with gsFFestivo following the candidate day.
                                        Dim dFHabilF As Date = dtFechaActual
                                        gsFFestivo = dtFechaActual
                                        While dFHabilF.DayOfWeek = DayOfWeek.Sunday OrElse
                                              dFHabilF.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                                            If dFHabilF.DayOfWeek = DayOfWeek.Sunday Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            ElseIf dFHabilF.DayOfWeek = DayOfWeek.Saturday Then
                                                dFHabilF = dFHabilF.AddDays(2)
                                                gsFFestivo = dFHabilF
                                            ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            End If
                                        End While
                                        dFechaDAPaso = dtFechaActual
                                        If dFHabilF >= dFechaPago Then
                                            dtFechaActual = dFHabilF
                                        ElseIf IdKatios.Trim.ToUpper = "FSM" Then
                                            dtFechaActual = dFHabilF
                                        End If
                                    End If
                                    ' Together with the branch above, this keeps the shifted day
                                    ' only when it lands on or after dFechaPago, which leaves zero
                                    ' or negative days. Otherwise mora counts from the original
                                    ' due date.
                                    If bFechasHabiles AndAlso dtFechaActual < dFechaPago Then
                                        dtFechaActual = dFechaDAPaso
                                    End If
                                    Select Case sConfCalculo.Trim.ToUpper
                                        Case "LINEAL"
                                            ' In this branch the linear mora counts calendar days
                                            ' from the unshifted due date, so the business-day
                                            ' shift has no effect on it. The FINANCIERO and
                                            ' MORAANUAL cases use dtFechaActual.
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago), oloParametros.Decimales)
                                        Case "FINANCIERO"
                                            tasaMoraT = Math.Pow(IMora / 100 + 1, 12) - 1
                                            ' For FINANCIERO, dDiasMoraC becomes a 30/360 count,
                                            ' while DiasMoraC below still writes calendar days
                                            ' from the due date. The two can differ: 31 calendar
                                            ' days, for example, count as 30.
                                            dDiasMoraC = oDays360t.Days360(dtFechaActual, dFechaPago)
                                            dValorMoraC = Math.Round(FV(tasaMoraT, dDiasMoraC / 360, 0, -dCarteraMora, DueDate.EndOfPeriod) - dCarteraMora, oloParametros.Decimales)
                                        Case "MORAANUAL"
                                            tasaMoraT = Math.Pow(Interes / 100 + 1, 12) - 1
                                            dMoraDia = (Math.Pow(1 + tasaMoraT, 0.0027397260273972603) - 1) * 1.5
                                            dValorMoraC = Math.Round(dMoraDia * dCarteraMora * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                        Case Else
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago), oloParametros.Decimales)
                                    End Select
                                    ' The original due date is restored, so the helpers below see
                                    ' the unshifted date.
                                    If bFechasHabiles Then dtFechaActual = dFechaDAPaso

                                    sAmortizacionTablaT += " DiasMoraC= """ & DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) & """"
                                    sAmortizacionTablaT += " DiasMoraTotal= """ & dDiasMoraC & """"
                                    If dValorMoraC < 0 Then
                                        sAmortizacionTablaT += " ValorMoraC= """ & 0 & """"
                                    Else
                                        sAmortizacionTablaT += " ValorMoraC= """ & dValorMoraC & """"
                                    End If
                                Else
                                    'Mora Desactivada
                                    sAmortizacionTablaT += " DiasMoraC= ""0"""
                                    sAmortizacionTablaT += " ValorMoraC= ""0"""
                                    dDiasMoraC = 0
                                End If
                            Else
                                'Mora Desactivada
                                sAmortizacionTablaT += " DiasMoraC= ""0"""
                                sAmortizacionTablaT += " ValorMoraC= ""0"""
                                dDiasMoraC = 0
                            End If
                            ' The capital argument simplifies to the whole remaining balance, and
                            ' the interest argument to the interest minus the residual. For the
                            ' 100050 example, the helpers receive 100050 and 19950.
                            sAmortizacionTablaT += aplPagosMetodologia(False, xXMLConfigPagos,
                                                                       dFechaPago, dtFechaActual,
                                                                       numCuota, dDiasMoraC,
                                                                       xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres + (dSaldoPrestamo - (dCuotaNivelada - dInteres)), dInteres - (dSaldoPrestamo - (dCuotaNivelada - dInteres)), sAPagoCCuota, oCmdEjecutar)
                            dMoraSAcumulada = CDbl(aplPagosDMetodologia(False, xXMLConfigPagos,
                                                                        dFechaPago, dtFechaActual,
                                                                        numCuota, dDiasMoraC,
                                                                        xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres + (dSaldoPrestamo - (dCuotaNivelada - dInteres)), dInteres - (dSaldoPrestamo - (dCuotaNivelada - dInteres)), oCmdEjecutar))
                            ' ValorMoraTotal is written only for overdue cuotas in this branch. A
                            ' cuota that is not overdue writes zeroed DiasMoraS, ValorMoraS,
                            ' DiasMoraC and ValorMoraC instead.
                            sAmortizacionTablaT += " ValorMoraTotal= """ & dValorMoraC & """"
                        Else
                            sAmortizacionTablaT += " Estado=""" & iEstadoCuota & """"
                            sAmortizacionTablaT += " DiasMoraS= ""0"""
                            sAmortizacionTablaT += " ValorMoraS= ""0"""
                            sAmortizacionTablaT += " DiasMoraC= ""0"""
                            sAmortizacionTablaT += " ValorMoraC= ""0"""
                        End If
                        sAmortizacionTablaT += " NoCuota=""" & numCuota & """"
                        sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        ' Capital equals the remaining balance and Interes equals the interest
                        ' minus the residual, so CuotaCorriente stays at the level installment.
                        ' For the example, that is Capital 100050, Interes 19950 and
                        ' CuotaCorriente 120000.
                        sAmortizacionTablaT += " Capital=""" & Math.Round(dCuotaNivelada - dInteres + (dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " Interes=""" & Math.Round(dInteres - (dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " CuotaCorriente=""" & Math.Round(dCuotaNivelada, oloParametros.Decimales) & """"
                        ' The per-cuota charge attributes are appended, and the saved string is
                        ' put back before the tax calculations below use it.
                        sAmortizacionTablaT += sAPagoCCuota
                        sAPagoCCuota = xAPagoCuotaT
                        sAmortizacionTablaT += " Saldo=""" & 0 & """"
                        sAmortizacionTablaT += " FechaPago=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        ' Here CuotaTotal is the installment plus the other charges plus the
                        ' helper amount, less taxes on the adjusted interest. dValorMoraC reaches
                        ' only the MORA attribute handed to the tax calculation.
                        sAmortizacionTablaT += " CuotaTotal=""" & Math.Round(dCuotaNivelada + sPagoDCuota + dMoraSAcumulada, oloParametros.Decimales) - getImpuestosValor(Math.Round(dInteres + -(dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales) _
                                                    , sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"

                        sAmortizacionTablaT += " Impuestos= """ & getImpuestosValor(Math.Round(dInteres + -(dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
                        xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & numCuota & "']")
                        If Not xConfNodeTemp Is Nothing Then
                            sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                            sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sAmortizacionTablaT += " TVenta= ""Propio"""
                            sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
                        End If
                        ' TotalOtrosCargos is written from sPagoDCuota without rounding in this
                        ' branch.
                        sAmortizacionTablaT += " TotalOtrosCargos= """ & sPagoDCuota & """"

                        sAmortizacionTablaT += "> "
                        sAmortizacionTablaT += getImpuestosNodo(Math.Round(dInteres + -(dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """")
                        sAmortizacionTablaT += "</Cuota>"
                        ' A zero balance ends the loop after this closing cuota.
                        dSaldoPrestamo = 0

                    ElseIf dSaldoPrestamo < dCuotaNivelada - dInteres Then

                        sAmortizacionTablaT += "<Cuota "
                        sAmortizacionTablaT += " NoCuota=""" & numCuota & """"
                        sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        sAmortizacionTablaT += " Capital=""" & Math.Round(dSaldoPrestamo, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " Interes=""" & Math.Round(dInteres, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " CuotaCorriente=""" & Math.Round(dSaldoPrestamo + dInteres, oloParametros.Decimales) & """"

                        sAmortizacionTablaT += " Saldo=""" & 0 & """"
                        ' FechaPago here is this cuota's own due date, while the regular branch
                        ' writes the due date of the previous cuota.
                        sAmortizacionTablaT += " FechaPago=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"

                        dDiasMoraC = 0
                        ' The state is written before the mora block. The mora below is computed
                        ' whether or not the cuota is overdue, so a due date after dFechaPago
                        ' gives negative days and an amount that ValorMoraC writes as 0.
                        If DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) > 0 Then
                            sAmortizacionTablaT += " Estado=""3"""
                        Else
                            sAmortizacionTablaT += " Estado=""" & iEstadoCuota & """"
                        End If

                        If bAplicaMora Then
                            If Not (bAplicaMoraConf AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))) Then
                                If bAplicaMoraS Then
                                    ' The base here is the short cuota itself: balance plus
                                    ' interest under CMORAT, otherwise the balance alone.
                                    dCarteraMora = Math.Round(dSaldoPrestamo + dInteres, oloParametros.Decimales)
                                Else
                                    dCarteraMora = Math.Round(dSaldoPrestamo, oloParametros.Decimales)
                                End If
                                dDiasMoraC = DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago)
                                dtFechaActual = FechaInicial.AddMonths(numCuota)

                                'Validar si el parametro fechas habiles esta activo
                                If bFechasHabiles Then
                                    Dim dFHabilF As Date = dtFechaActual
                                    gsFFestivo = dtFechaActual
                                    While dFHabilF.DayOfWeek = DayOfWeek.Sunday OrElse
                                          dFHabilF.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                                        If dFHabilF.DayOfWeek = DayOfWeek.Sunday Then
                                            dFHabilF = dFHabilF.AddDays(1)
                                            gsFFestivo = dFHabilF
                                        ElseIf dFHabilF.DayOfWeek = DayOfWeek.Saturday Then
                                            dFHabilF = dFHabilF.AddDays(2)
                                            gsFFestivo = dFHabilF
                                        ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                                            dFHabilF = dFHabilF.AddDays(1)
                                            gsFFestivo = dFHabilF
                                        End If
                                    End While
                                    dFechaDAPaso = dtFechaActual
                                    If dFHabilF >= dFechaPago Then
                                        dtFechaActual = dFHabilF
                                    ElseIf IdKatios.Trim.ToUpper = "FSM" Then
                                        dtFechaActual = dFHabilF
                                    End If
                                End If
                                ' As in the closing branch, the shifted day survives only when it
                                ' reaches dFechaPago. Otherwise mora counts from the due date.
                                If bFechasHabiles AndAlso dtFechaActual < dFechaPago Then
                                    dtFechaActual = dFechaDAPaso
                                End If
                                Select Case sConfCalculo.Trim.ToUpper
                                    Case "LINEAL"
                                        ' Unlike the closing branch, every formula here, linear
                                        ' included, counts from dtFechaActual, so a kept
                                        ' business-day shift also lowers the linear mora.
                                        dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                    Case "FINANCIERO"
                                        tasaMoraT = Math.Pow(IMora / 100 + 1, 12) - 1
                                        dValorMoraC = Math.Round(FV(tasaMoraT, oDays360t.Days360(dtFechaActual, dFechaPago) / 360, 0, -dCarteraMora, DueDate.EndOfPeriod) - dCarteraMora, oloParametros.Decimales)
                                    Case "MORAANUAL"
                                        tasaMoraT = Math.Pow(Interes / 100 + 1, 12) - 1
                                        dMoraDia = (Math.Pow(1 + tasaMoraT, 0.0027397260273972603) - 1) * 1.5
                                        dValorMoraC = Math.Round(dMoraDia * dCarteraMora * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                    Case Else
                                        dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                End Select
                                If bFechasHabiles Then dtFechaActual = dFechaDAPaso

                                sAmortizacionTablaT += " DiasMoraC= """ & dDiasMoraC & """"
                                sAmortizacionTablaT += " DiasMoraTotal= """ & dDiasMoraC & """"
                                If dValorMoraC < 0 Then
                                    sAmortizacionTablaT += " ValorMoraC= """ & 0 & """"
                                Else
                                    sAmortizacionTablaT += " ValorMoraC= """ & dValorMoraC & """"
                                End If
                            Else
                                'Mora Desactivada
                                sAmortizacionTablaT += " DiasMoraC= ""0"""
                                sAmortizacionTablaT += " ValorMoraC= ""0"""
                                dDiasMoraC = 0
                            End If
                        Else
                            'Mora Desactivada
                            sAmortizacionTablaT += " DiasMoraC= ""0"""
                            sAmortizacionTablaT += " ValorMoraC= ""0"""
                            dDiasMoraC = 0
                        End If
                        Dim xPagosAdicionaleT As String = sAPagoCCuota
                        ' The payment helpers are called for this branch whether or not the cuota
                        ' is overdue. They receive the balance as capital and the full interest.
                        sAmortizacionTablaT += aplPagosMetodologia(False, xXMLConfigPagos,
                                                                   dFechaPago, dtFechaActual,
                                                                   numCuota, dDiasMoraC,
                                                                   xXMLConfigPagos.OuterXml, dSaldoPrestamo, dInteres, sAPagoCCuota, oCmdEjecutar)
                        dMoraSAcumulada = CDbl(aplPagosDMetodologia(False, xXMLConfigPagos,
                                                                    dFechaPago, dtFechaActual,
                                                                    numCuota, dDiasMoraC,
                                                                    xXMLConfigPagos.OuterXml, dSaldoPrestamo, dInteres, oCmdEjecutar))

                        sAmortizacionTablaT += " ValorMoraTotal= """ & dValorMoraC & """"
                        sAmortizacionTablaT += sAPagoCCuota
                        sAPagoCCuota = xPagosAdicionaleT

                        'FIN DEL PROCESO PAGOS ADICIONALES
                        dCorrienteAcumulada = Math.Round(dSaldoPrestamo + dInteres + sPagoDCuota + dMoraSAcumulada, oloParametros.Decimales)
                        sAmortizacionTablaT += " CuotaTotal=""" & dCorrienteAcumulada - getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales) _
                                                  , sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
                        sAmortizacionTablaT += " Impuestos= """ & getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"

                        xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & numCuota & "']")
                        If Not xConfNodeTemp Is Nothing Then
                            sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                            sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sAmortizacionTablaT += " TVenta= ""Propio"""
                            sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
                        End If
                        sAmortizacionTablaT += " TotalOtrosCargos= """ & sPagoDCuota & """"
                        sAmortizacionTablaT += "> "
                        sAmortizacionTablaT += getImpuestosNodo(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """")

                        sAmortizacionTablaT += "</Cuota>"
                        ' The balance is zeroed because the short cuota has charged all of it.
                        dSaldoPrestamo = 0

                    Else
                        ' A regular cuota pays the capital share and leaves a balance. A balance
                        ' of 1000000, an installment of 120000 and interest of 20000 give Capital
                        ' 100000 and a Saldo of 900000.
                        Dim dCarteraCuota As Decimal
                        Dim xAPagoCuotaT As String = sAPagoCCuota ' almacena los valores de los adicionales del mes
                        sAmortizacionTablaT += "<Cuota "
                        sAmortizacionTablaT += " NoCuota=""" & numCuota & """"

                        sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        sAmortizacionTablaT += " Capital=""" & Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " Interes=""" & Math.Round(dInteres, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " CuotaCorriente=""" & Math.Round(dCuotaNivelada, oloParametros.Decimales) & """"

                        sAmortizacionTablaT += " Saldo=""" & Math.Round(dSaldoPrestamo - (dCuotaNivelada - dInteres), oloParametros.Decimales) & """"
                        ' FechaPago is written as the due date of the previous cuota, not of this
                        ' one.
                        sAmortizacionTablaT += " FechaPago=""" & FechaInicial.AddMonths(numCuota - 1).ToString("yyyy/MM/dd") & """"
                        dDiasMoraC = 0
                        ' Only overdue cuotas compute mora and call the payment helpers. A cuota
                        ' that is not overdue gets zero-mora attributes, and no helper runs for
                        ' it.
                        If DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) > 0 Then
                            sAmortizacionTablaT += " Estado=""3"""
                            'Mora activada y los dias mora calculados solo si la mora no esta desactivada
                            If bAplicaMora Then
                                If Not (bAplicaMoraConf AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))) Then
                                    If bAplicaMoraS Then
                                        dCarteraMora = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                                    Else
                                        dCarteraMora = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                                    End If
                                    dDiasMoraC = DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago)
                                    dtFechaActual = FechaInicial.AddMonths(numCuota)

                                    'Validar si el parametro fechas habiles esta activo
                                    If bFechasHabiles Then
                                        Dim dFHabilF As Date = dtFechaActual
                                        gsFFestivo = dtFechaActual
                                        While dFHabilF.DayOfWeek = DayOfWeek.Sunday OrElse
                                              dFHabilF.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                                            If dFHabilF.DayOfWeek = DayOfWeek.Sunday Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            ElseIf dFHabilF.DayOfWeek = DayOfWeek.Saturday Then
                                                dFHabilF = dFHabilF.AddDays(2)
                                                gsFFestivo = dFHabilF
                                            ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            End If
                                        End While
                                        dFechaDAPaso = dtFechaActual
                                        If dFHabilF >= dFechaPago Then
                                            dtFechaActual = dFHabilF
                                        ElseIf IdKatios.Trim.ToUpper = "FSM" Then
                                            dtFechaActual = dFHabilF
                                        End If
                                    End If
                                    If bFechasHabiles AndAlso dtFechaActual < dFechaPago Then
                                        dtFechaActual = dFechaDAPaso
                                    End If
                                    Select Case sConfCalculo.Trim.ToUpper
                                        Case "LINEAL"
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                        Case "FINANCIERO"
                                            tasaMoraT = Math.Pow(IMora / 100 + 1, 12) - 1
                                            dDiasMoraC = oDays360t.Days360(dtFechaActual, dFechaPago)
                                            dValorMoraC = Math.Round(FV(tasaMoraT, dDiasMoraC / 360, 0, -dCarteraMora, DueDate.EndOfPeriod) - dCarteraMora, oloParametros.Decimales)
                                        Case "MORAANUAL"
                                            tasaMoraT = Math.Pow(Interes / 100 + 1, 12) - 1
                                            dMoraDia = (Math.Pow(1 + tasaMoraT, 0.0027397260273972603) - 1) * 1.5
                                            dValorMoraC = Math.Round(dMoraDia * dCarteraMora * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                        Case Else
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                    End Select
                                    If bFechasHabiles Then dtFechaActual = dFechaDAPaso

                                    sAmortizacionTablaT += " DiasMoraC= """ & dDiasMoraC & """"
                                    sAmortizacionTablaT += " DiasMoraTotal= """ & dDiasMoraC & """"
                                    If dValorMoraC < 0 Then
                                        sAmortizacionTablaT += " ValorMoraC= """ & 0 & """"
                                    Else
                                        sAmortizacionTablaT += " ValorMoraC= """ & dValorMoraC & """"
                                    End If
                                Else
                                    'Mora Desactivada
                                    sAmortizacionTablaT += " DiasMoraC= ""0"""
                                    sAmortizacionTablaT += " ValorMoraC= ""0"""
                                    dDiasMoraC = 0
                                End If
                            Else
                                'Mora Desactivada
                                sAmortizacionTablaT += " DiasMoraC= ""0"""
                                sAmortizacionTablaT += " ValorMoraC= ""0"""
                                dDiasMoraC = 0
                            End If
                            Dim dCarteraCapital As Decimal
                            If bAplicaMoraS Then
                                dCarteraCapital = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                            Else
                                dCarteraCapital = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                            End If
                            ' The helpers receive the unadjusted capital share and interest of the
                            ' level installment.
                            sAmortizacionTablaT += aplPagosMetodologia(False, xXMLConfigPagos,
                                                                       dFechaPago, dtFechaActual,
                                                                       numCuota, dDiasMoraC,
                                                                       xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres, dInteres, sAPagoCCuota, oCmdEjecutar)
                            ' Se obtiene el corriente.
                            dMoraSAcumulada = CDbl(aplPagosDMetodologia(False, xXMLConfigPagos,
                                                                        dFechaPago, dtFechaActual,
                                                                        numCuota, dDiasMoraC,
                                                                        xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres, dInteres, oCmdEjecutar))
                        Else
                            sAmortizacionTablaT += " Estado=""" & iEstadoCuota & """"
                            sAmortizacionTablaT += " DiasMoraC= ""0"""
                            sAmortizacionTablaT += " ValorMoraC= ""0"""
                            sAmortizacionTablaT += " DiasMoraS= ""0"""
                            sAmortizacionTablaT += " ValorMoraS= ""0"""
                        End If

                        ' In this branch the charge attributes come before ValorMoraTotal.
                        ' ValorMoraTotal is written even for a cuota that is not overdue, where it
                        ' is 0 because of the reset at the top of the pass.
                        sAmortizacionTablaT += sAPagoCCuota
                        sAmortizacionTablaT += " ValorMoraTotal= """ & dValorMoraC & """"
                        sAPagoCCuota = xAPagoCuotaT
                        If bAplicaMoraS Then
                            dCarteraCuota = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                        Else
                            dCarteraCuota = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                        End If
                        ' CuotaTotal here is the installment plus the other charges plus the
                        ' helper amount, less taxes on dInteres.
                        dCorrienteAcumulada = Math.Round(dCuotaNivelada + sPagoDCuota + dMoraSAcumulada, oloParametros.Decimales)
                        sAmortizacionTablaT += " CuotaTotal= """ & dCorrienteAcumulada - getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales) _
                                                            , sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"

                        sAmortizacionTablaT += " Impuestos= """ & getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
                        xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & numCuota & "']")
                        If Not xConfNodeTemp Is Nothing Then
                            sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                            sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sAmortizacionTablaT += " TVenta= ""Propio"""
                            sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
                        End If
                        sAmortizacionTablaT += " TotalOtrosCargos= """ & Math.Round(sPagoDCuota, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += "> "
                        sAmortizacionTablaT += getImpuestosNodo(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """")

                        sAmortizacionTablaT += "</Cuota>"
                        ' The balance drops by the rounded capital share. PVAR does not recompute
                        ' dInteres here, so unless the initial schedule gives an Interes for the
                        ' next cuota, the same interest repeats.
                        dSaldoPrestamo -= Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                    End If
                End While
            Case Else 'para todas las cuotas diferentes al tipo variable
                ' This loop has the same states, branches and attributes as the PVAR loop. The
                ' installment stays fixed, and the interest is recomputed from the balance after
                ' each regular cuota.
                While dSaldoPrestamo > 0
                    dValorMoraC = 0
                    dMoraAcumulada = 0
                    numCuota += 1
                    'para llevar el encabezado de los abonos a capital a cada cuota.
                    If Not hmCargosString Is Nothing AndAlso hmCargosString.ContainsKey(numCuota) Then
                        sAPagoCCuota = hmCargosString.Item(numCuota)
                    Else
                        sAPagoCCuota = xAPagoCCuota
                    End If

                    If Not hmCargosValor Is Nothing AndAlso hmCargosValor.ContainsKey(numCuota) Then
                        sPagoDCuota = hmCargosValor.Item(numCuota)
                    Else
                        sPagoDCuota = dPDCuota
                    End If

                    ' This stop rule is the same as in the PVAR loop. Here AndAlso is used, while
                    ' the PVAR loop uses And; both operands are plain Booleans, so the result is
                    ' the same.
                    If bActualizarCapital AndAlso Not bAmortizacionCompleta Then
                        Exit While
                    ElseIf nPNoCuota - numCuota = 0 Then
                        iEstadoCuota = 4
                        bActualizarCapital = True
                    ElseIf nPNoCuota - numCuota < 0 Then
                        If Not bAmortizacionCompleta Then
                            Exit While
                        End If
                    Else
                        iEstadoCuota = 1
                    End If

                    'Se controla para que no cuente algun saldo negativo por alguna inconsistencia
                    If ((dSaldoPrestamo - (dCuotaNivelada - dInteres)) < dTopeAmortiza AndAlso (dSaldoPrestamo - (dCuotaNivelada - dInteres)) > -dTopeAmortiza) Then

                        Dim xAPagoCuotaT As String = sAPagoCCuota ' almacena los valores de los adicionales del mes
                        sAmortizacionTablaT += "<Cuota "
                        ' A cuota that is not yet overdue skips mora and the payment helpers, and
                        ' writes state 1 or 4.
                        If DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) > 0 Then
                            sAmortizacionTablaT += " Estado=""3"""
                            If bAplicaMora Then
                                If Not (bAplicaMoraConf AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))) Then
                                    If bAplicaMoraS Then
                                        dCarteraMora = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                                    Else
                                        dCarteraMora = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                                    End If
                                    dDiasMoraC = DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago)
                                    dtFechaActual = FechaInicial.AddMonths(numCuota)

                                    'Validar si el parametro fechas habiles esta activo
                                    If bFechasHabiles Then
                                        Dim dFHabilF As Date = dtFechaActual
                                        gsFFestivo = dtFechaActual
                                        While dFHabilF.DayOfWeek = DayOfWeek.Sunday OrElse
                                              dFHabilF.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                                            If dFHabilF.DayOfWeek = DayOfWeek.Sunday Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            ElseIf dFHabilF.DayOfWeek = DayOfWeek.Saturday Then
                                                dFHabilF = dFHabilF.AddDays(2)
                                                gsFFestivo = dFHabilF
                                            ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            End If
                                        End While
                                        dFechaDAPaso = dtFechaActual
                                        If dFHabilF >= dFechaPago Then
                                            dtFechaActual = dFHabilF
                                        ElseIf IdKatios.Trim.ToUpper = "FSM" Then
                                            dtFechaActual = dFHabilF
                                        End If
                                    End If
                                    If bFechasHabiles AndAlso dtFechaActual < dFechaPago Then
                                        dtFechaActual = dFechaDAPaso
                                    End If
                                    Select Case sConfCalculo.Trim.ToUpper
                                        Case "LINEAL"
                                            ' In this branch the linear mora counts from
                                            ' dtFechaActual, so a business-day shift that reaches
                                            ' dFechaPago brings it to zero or below.
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                        Case "FINANCIERO"
                                            tasaMoraT = Math.Pow(IMora / 100 + 1, 12) - 1
                                            ' For FINANCIERO, DiasMoraC and DiasMoraTotal both
                                            ' carry the 30/360 count in this branch, because
                                            ' dDiasMoraC is written for both.
                                            dDiasMoraC = oDays360t.Days360(dtFechaActual, dFechaPago)
                                            dValorMoraC = Math.Round(FV(tasaMoraT, dDiasMoraC / 360, 0, -dCarteraMora, DueDate.EndOfPeriod) - dCarteraMora, oloParametros.Decimales)
                                        Case "MORAANUAL"
                                            tasaMoraT = Math.Pow(Interes / 100 + 1, 12) - 1
                                            dMoraDia = (Math.Pow(1 + tasaMoraT, 0.0027397260273972603) - 1) * 1.5
                                            dValorMoraC = Math.Round(dMoraDia * dCarteraMora * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                        Case Else
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                    End Select
                                    If bFechasHabiles Then dtFechaActual = dFechaDAPaso

                                    sAmortizacionTablaT += " DiasMoraC= """ & dDiasMoraC & """"
                                    sAmortizacionTablaT += " DiasMoraTotal= """ & dDiasMoraC & """"
                                    If dValorMoraC < 0 Then
                                        sAmortizacionTablaT += " ValorMoraC= """ & 0 & """"
                                    Else
                                        sAmortizacionTablaT += " ValorMoraC= """ & dValorMoraC & """"
                                    End If
                                Else
                                    'Mora Desactivada
                                    sAmortizacionTablaT += " DiasMoraC= ""0"""
                                    sAmortizacionTablaT += " ValorMoraC= ""0"""
                                    dDiasMoraC = 0
                                End If
                            Else
                                'Mora Desactivada
                                sAmortizacionTablaT += " DiasMoraC= ""0"""
                                sAmortizacionTablaT += " ValorMoraC= ""0"""
                                dDiasMoraC = 0
                            End If
                            ' As in the PVAR closing branch, the helpers receive the whole balance
                            ' as capital and the interest minus the residual.
                            sAmortizacionTablaT += aplPagosMetodologia(False, xXMLConfigPagos,
                                                                       dFechaPago, dtFechaActual,
                                                                       numCuota, dDiasMoraC,
                                                                       xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres + (dSaldoPrestamo - (dCuotaNivelada - dInteres)), dInteres - (dSaldoPrestamo - (dCuotaNivelada - dInteres)), sAPagoCCuota, oCmdEjecutar)
                            dMoraSAcumulada = CDbl(aplPagosDMetodologia(False, xXMLConfigPagos,
                                                                        dFechaPago, dtFechaActual,
                                                                        numCuota, dDiasMoraC,
                                                                        xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres + (dSaldoPrestamo - (dCuotaNivelada - dInteres)), dInteres - (dSaldoPrestamo - (dCuotaNivelada - dInteres)), oCmdEjecutar))
                            sAmortizacionTablaT += " ValorMoraTotal= """ & dValorMoraC & """"
                        Else
                            sAmortizacionTablaT += " Estado=""" & iEstadoCuota & """"
                            sAmortizacionTablaT += " DiasMoraS= ""0"""
                            sAmortizacionTablaT += " ValorMoraS= ""0"""
                            sAmortizacionTablaT += " DiasMoraC= ""0"""
                            sAmortizacionTablaT += " ValorMoraC= ""0"""
                        End If
                        sAmortizacionTablaT += " NoCuota=""" & numCuota & """"
                        sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        ' The capital share plus the residual equals the balance, so the closing
                        ' cuota clears the loan exactly while CuotaCorriente stays at the level
                        ' installment.
                        sAmortizacionTablaT += " Capital=""" & Math.Round(dCuotaNivelada - dInteres + (dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " Interes=""" & Math.Round(dInteres - (dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " CuotaCorriente=""" & Math.Round(dCuotaNivelada, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += sAPagoCCuota
                        sAPagoCCuota = xAPagoCuotaT
                        sAmortizacionTablaT += " Saldo=""" & 0 & """"
                        sAmortizacionTablaT += " FechaPago=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"

                        sAmortizacionTablaT += " CuotaTotal=""" & Math.Round(dCuotaNivelada + sPagoDCuota + dMoraSAcumulada, oloParametros.Decimales) - getImpuestosValor(Math.Round(dInteres + -(dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales) _
                                                           , sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"

                        sAmortizacionTablaT += " Impuestos= """ & getImpuestosValor(Math.Round(dInteres + -(dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
                        xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & numCuota & "']")
                        If Not xConfNodeTemp Is Nothing Then
                            sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                            sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sAmortizacionTablaT += " TVenta= ""Propio"""
                            sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
                        End If
                        sAmortizacionTablaT += " TotalOtrosCargos= """ & sPagoDCuota & """"

                        sAmortizacionTablaT += "> "
                        sAmortizacionTablaT += getImpuestosNodo(Math.Round(dInteres + -(dSaldoPrestamo - (dCuotaNivelada - dInteres)), oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """")
                        sAmortizacionTablaT += "</Cuota>"
                        dSaldoPrestamo = 0

                    ElseIf dSaldoPrestamo < dCuotaNivelada - dInteres Then

                        sAmortizacionTablaT += "<Cuota "
                        sAmortizacionTablaT += " NoCuota=""" & numCuota & """"
                        sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        sAmortizacionTablaT += " Capital=""" & Math.Round(dSaldoPrestamo, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " Interes=""" & Math.Round(dInteres, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " CuotaCorriente=""" & Math.Round(dSaldoPrestamo + dInteres, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " Saldo=""" & 0 & """"
                        sAmortizacionTablaT += " FechaPago=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        dDiasMoraC = 0

                        ' The state depends on the due date, but mora below is computed regardless
                        ' of it, with negative results written as 0.
                        If DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) > 0 Then
                            sAmortizacionTablaT += " Estado=""3"""
                        Else
                            sAmortizacionTablaT += " Estado=""" & iEstadoCuota & """"
                        End If
                        'Mora activada y los dias mora calculados solo si la mora no esta desactivada
                        If bAplicaMora Then
                            ' The same-month rule applies here too. With ARMORA on, a payment in
                            ' the due month skips mora even when this short cuota is overdue.
                            If Not (bAplicaMoraConf AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))) Then
                                If bAplicaMoraS Then
                                    dCarteraMora = Math.Round(dSaldoPrestamo + dInteres, oloParametros.Decimales)
                                Else
                                    dCarteraMora = Math.Round(dSaldoPrestamo, oloParametros.Decimales)
                                End If
                                dDiasMoraC = DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago)
                                dtFechaActual = FechaInicial.AddMonths(numCuota)

                                'Validar si el parametro fechas habiles esta activo
                                If bFechasHabiles Then
                                    Dim dFHabilF As Date = dtFechaActual
                                    gsFFestivo = dtFechaActual
                                    While dFHabilF.DayOfWeek = DayOfWeek.Sunday OrElse
                                          dFHabilF.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                                        If dFHabilF.DayOfWeek = DayOfWeek.Sunday Then
                                            dFHabilF = dFHabilF.AddDays(1)
                                            gsFFestivo = dFHabilF
                                        ElseIf dFHabilF.DayOfWeek = DayOfWeek.Saturday Then
                                            dFHabilF = dFHabilF.AddDays(2)
                                            gsFFestivo = dFHabilF
                                        ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                                            dFHabilF = dFHabilF.AddDays(1)
                                            gsFFestivo = dFHabilF
                                        End If
                                    End While
                                    dFechaDAPaso = dtFechaActual
                                    If dFHabilF >= dFechaPago Then
                                        dtFechaActual = dFHabilF
                                    ElseIf IdKatios.Trim.ToUpper = "FSM" Then
                                        dtFechaActual = dFHabilF
                                    End If
                                End If
                                If bFechasHabiles AndAlso dtFechaActual < dFechaPago Then
                                    dtFechaActual = dFechaDAPaso
                                End If
                                Select Case sConfCalculo.Trim.ToUpper
                                    Case "LINEAL"
                                        ' Linear mora for the short cuota counts from
                                        ' dtFechaActual.
                                        dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                    Case "FINANCIERO"
                                        dDiasMoraC = oDays360t.Days360(dtFechaActual, dFechaPago)
                                        tasaMoraT = Math.Pow(IMora / 100 + 1, 12) - 1
                                        dValorMoraC = Math.Round(FV(tasaMoraT, dDiasMoraC / 360, 0, -dCarteraMora, DueDate.EndOfPeriod) - dCarteraMora, oloParametros.Decimales)
                                    Case "MORAANUAL"
                                        tasaMoraT = Math.Pow(Interes / 100 + 1, 12) - 1
                                        dMoraDia = (Math.Pow(1 + tasaMoraT, 0.0027397260273972603) - 1) * 1.5
                                        dValorMoraC = Math.Round(dMoraDia * dCarteraMora * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                    Case Else
                                        dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                End Select
                                If bFechasHabiles Then dtFechaActual = dFechaDAPaso

                                sAmortizacionTablaT += " DiasMoraC= """ & dDiasMoraC & """"
                                sAmortizacionTablaT += " DiasMoraTotal= """ & dDiasMoraC & """"
                                If dValorMoraC < 0 Then
                                    sAmortizacionTablaT += " ValorMoraC= """ & 0 & """"
                                Else
                                    sAmortizacionTablaT += " ValorMoraC= """ & dValorMoraC & """"
                                End If
                            Else
                                'Mora Desactivada
                                sAmortizacionTablaT += " DiasMoraC= ""0"""
                                sAmortizacionTablaT += " ValorMoraC= ""0"""
                                dDiasMoraC = 0
                            End If
                        Else
                            'Mora Desactivada
                            sAmortizacionTablaT += " DiasMoraC= ""0"""
                            sAmortizacionTablaT += " ValorMoraC= ""0"""
                            dDiasMoraC = 0
                        End If

                        ' para almacenar los pagos adicionales
                        Dim xPagosAdicionaleT As String = sAPagoCCuota
                        ' The charge string is saved, passed to the helper, appended, and
                        ' restored, in the same way as for the other cuotas.
                        sAmortizacionTablaT += aplPagosMetodologia(False, xXMLConfigPagos,
                                                                   dFechaPago, dtFechaActual,
                                                                   numCuota, dDiasMoraC,
                                                                   xXMLConfigPagos.OuterXml, dSaldoPrestamo, dInteres, sAPagoCCuota, oCmdEjecutar)

                        ' Se obtiene el corriente.
                        dMoraSAcumulada = CDbl(aplPagosDMetodologia(False, xXMLConfigPagos,
                                                                    dFechaPago, dtFechaActual,
                                                                    numCuota, dDiasMoraC,
                                                                    xXMLConfigPagos.OuterXml, dSaldoPrestamo, dInteres, oCmdEjecutar))
                        'FIN DEL PROCESO PAGOS ADICIONALES

                        sAmortizacionTablaT += " ValorMoraTotal= """ & dValorMoraC & """"
                        sAmortizacionTablaT += sAPagoCCuota 'Para identificar los pagos adicionales.
                        sAPagoCCuota = xPagosAdicionaleT
                        ' The full balance, the interest, the other charges and the helper amount
                        ' make up the total before taxes.
                        dCorrienteAcumulada = Math.Round(dSaldoPrestamo + dInteres + sPagoDCuota + dMoraSAcumulada, oloParametros.Decimales)
                        sAmortizacionTablaT += " CuotaTotal=""" & dCorrienteAcumulada - getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales) _
                                                            , sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"

                        sAmortizacionTablaT += " Impuestos= """ & getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
                        xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & numCuota & "']")
                        If Not xConfNodeTemp Is Nothing Then
                            sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                            sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sAmortizacionTablaT += " TVenta= ""Propio"""
                            sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
                        End If
                        sAmortizacionTablaT += " TotalOtrosCargos= """ & sPagoDCuota & """"
                        sAmortizacionTablaT += "> "
                        sAmortizacionTablaT += getImpuestosNodo(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """")
                        sAmortizacionTablaT += "</Cuota>"
                        dSaldoPrestamo = 0

                    Else
                        ' This is the regular fixed-installment cuota. It takes the same path as
                        ' the PVAR regular branch, except that the interest is recomputed at its
                        ' end.
                        Dim dCarteraCuota As Decimal
                        Dim xAPagoCuotaT As String = sAPagoCCuota ' almacena los valores de los adicionales del mes
                        sAmortizacionTablaT += "<Cuota "
                        sAmortizacionTablaT += " NoCuota=""" & numCuota & """"
                        sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                        sAmortizacionTablaT += " Capital=""" & Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " Interes=""" & Math.Round(dInteres, oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " CuotaCorriente=""" & Math.Round(dCuotaNivelada, oloParametros.Decimales) & """"

                        ' The balance after the cuota is written here, while the running balance
                        ' is reduced only at the end of the branch.
                        sAmortizacionTablaT += " Saldo=""" & Math.Round(dSaldoPrestamo - (dCuotaNivelada - dInteres), oloParametros.Decimales) & """"
                        sAmortizacionTablaT += " FechaPago=""" & FechaInicial.AddMonths(numCuota - 1).ToString("yyyy/MM/dd") & """"
                        dDiasMoraC = 0
                        ' A cuota due on or after dFechaPago is written with iEstadoCuota and zero
                        ' mora, and no payment helper is called for it.
                        If DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) > 0 Then
                            sAmortizacionTablaT += " Estado=""3"""
                            'Mora activada y los dias mora calculados solo si la mora no esta desactivada
                            If bAplicaMora Then
                                If Not (bAplicaMoraConf AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))) Then
                                    If bAplicaMoraS Then
                                        dCarteraMora = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                                    Else
                                        dCarteraMora = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                                    End If
                                    dDiasMoraC = DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago)
                                    dtFechaActual = FechaInicial.AddMonths(numCuota)
                                    'Validar si el parametro fechas habiles esta activo
                                    If bFechasHabiles Then
                                        Dim dFHabilF As Date = dtFechaActual
                                        gsFFestivo = dtFechaActual
                                        While dFHabilF.DayOfWeek = DayOfWeek.Sunday OrElse
                                              dFHabilF.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo)
                                            If dFHabilF.DayOfWeek = DayOfWeek.Sunday Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            ElseIf dFHabilF.DayOfWeek = DayOfWeek.Saturday Then
                                                dFHabilF = dFHabilF.AddDays(2)
                                                gsFFestivo = dFHabilF
                                            ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                                                dFHabilF = dFHabilF.AddDays(1)
                                                gsFFestivo = dFHabilF
                                            End If
                                        End While
                                        dFechaDAPaso = dtFechaActual
                                        If dFHabilF >= dFechaPago Then
                                            dtFechaActual = dFHabilF
                                        ElseIf IdKatios.Trim.ToUpper = "FSM" Then
                                            dtFechaActual = dFHabilF
                                        End If
                                    End If
                                    If bFechasHabiles AndAlso dtFechaActual < dFechaPago Then
                                        dtFechaActual = dFechaDAPaso
                                    End If
                                    ' The mora formulas match the closing branch: linear and
                                    ' MORAANUAL use calendar days from dtFechaActual, and
                                    ' FINANCIERO uses the 30/360 count.
                                    Select Case sConfCalculo.Trim.ToUpper
                                        Case "LINEAL"
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                        Case "FINANCIERO"
                                            dDiasMoraC = oDays360t.Days360(dtFechaActual, dFechaPago)
                                            tasaMoraT = Math.Pow(IMora / 100 + 1, 12) - 1
                                            dValorMoraC = Math.Round(FV(tasaMoraT, dDiasMoraC / 360, 0, -dCarteraMora, DueDate.EndOfPeriod) - dCarteraMora, oloParametros.Decimales)
                                        Case "MORAANUAL"
                                            tasaMoraT = Math.Pow(Interes / 100 + 1, 12) - 1
                                            dMoraDia = (Math.Pow(1 + tasaMoraT, 0.0027397260273972603) - 1) * 1.5
                                            dValorMoraC = Math.Round(dMoraDia * dCarteraMora * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                        Case Else
                                            dValorMoraC = Math.Round(dCarteraMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaActual, dFechaPago), oloParametros.Decimales)
                                    End Select
                                    If bFechasHabiles Then dtFechaActual = dFechaDAPaso

                                    sAmortizacionTablaT += " DiasMoraC= """ & dDiasMoraC & """"
                                    sAmortizacionTablaT += " DiasMoraTotal= """ & dDiasMoraC & """"
                                    If dValorMoraC < 0 Then
                                        sAmortizacionTablaT += " ValorMoraC= """ & 0 & """"
                                    Else
                                        sAmortizacionTablaT += " ValorMoraC= """ & dValorMoraC & """"
                                    End If
                                Else
                                    'Mora Desactivada
                                    sAmortizacionTablaT += " DiasMoraC= ""0"""
                                    sAmortizacionTablaT += " ValorMoraC= ""0"""
                                    dDiasMoraC = 0
                                End If
                            Else
                                'Mora Desactivada
                                sAmortizacionTablaT += " DiasMoraC= ""0"""
                                sAmortizacionTablaT += " ValorMoraC= ""0"""
                                dDiasMoraC = 0
                            End If
                            Dim dCarteraCapital As Decimal
                            If bAplicaMoraS Then
                                dCarteraCapital = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                            Else
                                dCarteraCapital = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                            End If
                            ' The helpers receive the unadjusted capital share and interest of
                            ' this cuota.
                            sAmortizacionTablaT += aplPagosMetodologia(False, xXMLConfigPagos,
                                                                       dFechaPago, dtFechaActual,
                                                                       numCuota, dDiasMoraC,
                                                                       xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres, dInteres, sAPagoCCuota, oCmdEjecutar)
                            ' Se obtiene el corriente.
                            dMoraSAcumulada = CDbl(aplPagosDMetodologia(False, xXMLConfigPagos,
                                                                        dFechaPago, dtFechaActual,
                                                                        numCuota, dDiasMoraC,
                                                                        xXMLConfigPagos.OuterXml, dCuotaNivelada - dInteres, dInteres, oCmdEjecutar))
                        Else
                            sAmortizacionTablaT += " Estado=""" & iEstadoCuota & """"
                            sAmortizacionTablaT += " DiasMoraC= ""0"""
                            sAmortizacionTablaT += " ValorMoraC= ""0"""
                            sAmortizacionTablaT += " DiasMoraS= ""0"""
                            sAmortizacionTablaT += " ValorMoraS= ""0"""
                        End If

                        sAmortizacionTablaT += sAPagoCCuota
                        sAmortizacionTablaT += " ValorMoraTotal= """ & dValorMoraC & """"
                        sAPagoCCuota = xAPagoCuotaT
                        If bAplicaMoraS Then
                            dCarteraCuota = Math.Round(dCuotaNivelada, oloParametros.Decimales)
                        Else
                            dCarteraCuota = Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                        End If
                        ' CuotaTotal is again the installment plus the other charges plus the
                        ' helper amount, less taxes on dInteres. dValorMoraC is not added.
                        dCorrienteAcumulada = Math.Round(dCuotaNivelada + sPagoDCuota + dMoraSAcumulada, oloParametros.Decimales)
                        sAmortizacionTablaT += " CuotaTotal= """ & dCorrienteAcumulada - getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales) _
                                                            , sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
                        sAmortizacionTablaT += " Impuestos= """ & getImpuestosValor(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """") & """"
                        xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & numCuota & "']")
                        If Not xConfNodeTemp Is Nothing Then
                            sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                            sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sAmortizacionTablaT += " TVenta= ""Propio"""
                            sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
                        End If
                        ' Decimal.Parse needs sPagoDCuota as numeric text in the current culture,
                        ' or a FormatException ends the call.
                        sAmortizacionTablaT += " TotalOtrosCargos= """ & Math.Round(Decimal.Parse(sPagoDCuota), oloParametros.Decimales) & """"
                        sAmortizacionTablaT += "> "
                        sAmortizacionTablaT += getImpuestosNodo(Math.Round(dInteres, oloParametros.Decimales), sAPagoCCuota, bAplicaRetenciones, " MORA= """ & dValorMoraC & """")
                        sAmortizacionTablaT += "</Cuota>"
                        ' The balance drops by the rounded capital share before the interest for
                        ' the next cuota is computed from it.
                        dSaldoPrestamo -= Math.Round(dCuotaNivelada - dInteres, oloParametros.Decimales)
                        ' The interest is recomputed on the reduced balance. A balance of 900000
                        ' at an Interes of 2 gives 18000, so with the same installment of 120000
                        ' the next capital share is 102000.
                        dInteres = Math.Round(dSaldoPrestamo * (Interes / 100), oloParametros.Decimales)
                    End If
                End While
        End Select

        'proceso para los prestamos madurados
        Dim bPrstMaduradoSX As Boolean = False
        ' sCadenaMUltipleT becomes a FLAGS document listing which charges still apply to matured
        ' months.
        Dim sCadenaMUltipleT As String = ""

        ' Any exception while reading the MADURADAS flags is discarded, and the method goes on
        ' with whatever was set before it.
        Try
            ' The path is taken from the document root, so the payment configuration's root
            ' element must be named FLAGS for matured handling to switch on. The APLICA value is
            ' converted to Boolean implicitly.
            If Not xXMLConfigPagos.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS']") Is Nothing Then
                If xXMLConfigPagos.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS']").Attributes("APLICA").Value Then
                    bPrstMaduradoSX = True
                    sCadenaMUltipleT = "<FLAGS>"
                    ' Each FLG child becomes a FLAG with NOMBRE, TIPO and APLICA. The values are
                    ' quoted with single quotes, so a value containing an apostrophe would break
                    ' the LoadXml below.
                    For Each xNodAuxB As XmlNode In xXMLConfigPagos.SelectNodes("FLAGS/FLAG[@NOMBRE='MADURADAS']/FLG")
                        sCadenaMUltipleT += "<FLAG NOMBRE='" & xNodAuxB.Attributes("NOMBRE").Value & "' TIPO='" _
                                        & xNodAuxB.Attributes("TIPO").Value & "' APLICA='" & xNodAuxB.Attributes("APLICA").Value & "'/>"
                    Next
                    sCadenaMUltipleT += "</FLAGS>"
                End If
            End If
        Catch ex As Exception

        End Try
        ' numCuota is advanced before the matured pass. When the projection ended by zeroing the
        ' balance, numCuota-1 is then the last cuota written, which the ULTCuota mark relies on.
        numCuota += 1
        ' Matured months are added only when the flag is on and the projection stopped with
        ' capital still owed.
        If bPrstMaduradoSX And dSaldoPrestamo > 0 Then
            Dim dValorMadurado As Double = 0
            ' A month counts as reached when dFechaPago is on or after its due date, or falls
            ' anywhere in its due month. A payment earlier in the due month therefore still
            ' includes that month.
            If dFechaPago >= FechaInicial.AddMonths(numCuota) Or CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM")) Then
                ' The period limit is recomputed for the matured pass and made inclusive with +1,
                ' as before the projection.
                getPeriodosCartera(FechaInicial, dFechaPago, nPNoCuota)
                nPNoCuota += 1
                While dFechaPago >= FechaInicial.AddMonths(numCuota) Or CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(numCuota), "yyyyMM"))

                    ' The stop rule is the same as in the projection, without the AMCOMPLETA
                    ' exception: state 4 at the limit, and an exit past it.
                    If nPNoCuota - numCuota = 0 Then
                        iEstadoCuota = 4
                    ElseIf nPNoCuota - numCuota < 0 Then
                        Exit While
                    Else
                        iEstadoCuota = 1
                    End If
                    sAmortizacionTablaT += "<Cuota "
                    sAmortizacionTablaT += " NoCuota=""" & numCuota & """"
                    sAmortizacionTablaT += " FechaVencimiento=""" & FechaInicial.AddMonths(numCuota).ToString("yyyy/MM/dd") & """"
                    ' Matured months carry no capital, interest or installment. Only the selected
                    ' other charges remain.
                    sAmortizacionTablaT += " Capital=""" & 0 & """"
                    sAmortizacionTablaT += " Interes=""" & 0 & """"
                    sAmortizacionTablaT += " CuotaCorriente=""" & 0 & """"

                    Dim SCadenaImpuestosT As String = " "
                    dValorMadurado = 0
                    Dim xVariablesT As New XmlDocument
                    Dim sAPagoCCuotaAux As String = sAPagoCCuota
                    ' sCadenaMUltipleT must be valid XML here. If it is empty because the flags
                    ' failed to load, LoadXml throws.
                    xVariablesT.LoadXml(sCadenaMUltipleT)

                    ' The charge string is split on spaces, and every token with "=" is treated as
                    ' name="value". Empty tokens from doubled spaces are dropped.
                    For Each sDato As String In sAPagoCCuota.Split(" ")
                        If sDato.Contains("=") Then
                            ' The token name is trimmed and upper-cased before the lookup, so
                            ' NOMBRE in the configuration must be written in upper case to match.
                            If Not xVariablesT.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & sDato.Split("=")(0).Trim.ToUpper & "']") Is Nothing Then
                                If xVariablesT.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & sDato.Split("=")(0).Trim.ToUpper & "']").Attributes("APLICA").Value Then
                                    SCadenaImpuestosT += sDato.Trim & " "
                                    Try
                                        ' The quotes are stripped, and the value is added to the
                                        ' Double through implicit conversion. With X="5000"
                                        ' applicable and Y="2000" not, the string becomes X="5000"
                                        ' Y="0" and dValorMadurado is 5000. A value that fails to
                                        ' convert adds nothing, but its token stays in the string.
                                        dValorMadurado += sDato.Split("=").GetValue(1).replace("""", "")
                                    Catch ex As Exception

                                    End Try
                                Else
                                    ' A charge whose flag says it does not apply is kept with a
                                    ' value of 0, so the attribute is still present on the
                                    ' element.
                                    SCadenaImpuestosT += sDato.Split("=")(0) & "=""" & 0 & """ "
                                End If
                            Else
                                ' A charge that has no flag at all is also kept with a value of 0
                                ' in this first pass.
                                SCadenaImpuestosT += sDato.Split("=")(0) & "=""" & 0 & """ "
                            End If
                        End If
                    Next
                    ' The filtered string replaces sAPagoCCuota and is not restored. Later matured
                    ' months filter it again, and because zeroed entries stay at zero, the result
                    ' is the same.
                    sAPagoCCuota = SCadenaImpuestosT
                    sAmortizacionTablaT += " Saldo=""" & 0 & """"
                    ' FechaPago is the due date of the previous month, as for regular projected
                    ' cuotas.
                    sAmortizacionTablaT += " FechaPago=""" & FechaInicial.AddMonths(numCuota - 1).ToString("yyyy/MM/dd") & """"
                    dDiasMoraC = 0
                    If DateDiff(DateInterval.Day, FechaInicial.AddMonths(numCuota), dFechaPago) > 0 Then
                        sAmortizacionTablaT += " Estado=""3"""
                        ' Overdue matured months write a mora of zero when mora is on, and write
                        ' no mora attributes at all when it is off.
                        If bAplicaMora Then
                            sAmortizacionTablaT += " DiasMoraC= ""0"""
                            sAmortizacionTablaT += " ValorMoraC= ""0"""
                        End If
                        ' The helper receives the matured flags string in place of the payment
                        ' configuration, with zero capital and interest, and it may rewrite
                        ' sAPagoCCuota.
                        sAmortizacionTablaT += aplPagosMetodologia(False, xXMLConfigPagos,
                                                                   dFechaPago, dtFechaActual,
                                                                   numCuota, dDiasMoraC,
                                                                   sCadenaMUltipleT, 0, 0, sAPagoCCuota, oCmdEjecutar)

                        SCadenaImpuestosT = " "
                        dValorMadurado = 0
                        ' The helper's output is filtered again. In this second pass a charge that
                        ' has no flag is dropped entirely, not written as 0.
                        For Each sDato As String In sAPagoCCuota.Split(" ")
                            If sDato.Contains("=") Then
                                If Not xVariablesT.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & sDato.Split("=")(0).Trim.ToUpper & "']") Is Nothing Then
                                    If xVariablesT.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & sDato.Split("=")(0).Trim.ToUpper & "']").Attributes("APLICA").Value Then
                                        SCadenaImpuestosT += sDato.Trim & " "
                                        Try
                                            dValorMadurado += sDato.Split("=").GetValue(1).replace("""", "")
                                        Catch ex As Exception

                                        End Try
                                    Else
                                        SCadenaImpuestosT += sDato.Split("=")(0) & "=""" & 0 & """ "
                                    End If
                                End If
                            End If
                        Next
                        ' dValorMadurado now reflects the applicable charges after the helper's
                        ' rewrite.
                        sAPagoCCuota = SCadenaImpuestosT
                    Else
                        'Mora Desactivada
                        sAmortizacionTablaT += " Estado=""" & iEstadoCuota & """"
                        sAmortizacionTablaT += " DiasMoraC= ""0"""
                        sAmortizacionTablaT += " ValorMoraC= ""0"""
                        sAmortizacionTablaT += " DiasMoraS= ""0"""
                        sAmortizacionTablaT += " ValorMoraS= ""0"""
                    End If
                    ' The filtered charge attributes are appended to the element.
                    sAmortizacionTablaT += sAPagoCCuota
                    ' CuotaTotal of a matured month is only the other charges that apply.
                    dCorrienteAcumulada = CDbl(Math.Round(dValorMadurado, oloParametros.Decimales))
                    sAmortizacionTablaT += " CuotaTotal= """ & Math.Round(dCorrienteAcumulada, oloParametros.Decimales) & """"
                    ' Matured months use the same sale lookup and defaults as the other cuotas.
                    xConfNodeTemp = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & numCuota & "']")
                    If Not xConfNodeTemp Is Nothing Then
                        sAmortizacionTablaT += " TVenta= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.ParentNode.Attributes.GetNamedItem("Nombre").Value) & """"
                        sAmortizacionTablaT += " TTitulo= """ & System.Security.SecurityElement.Escape(xConfNodeTemp.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                    Else
                        sAmortizacionTablaT += " TVenta= ""Propio"""
                        sAmortizacionTablaT += " TTitulo= ""CHEQUE"""
                    End If
                    ' TotalOtrosCargos is taken from PRSTMSSALDOS.SCAA plus SCAS, each rounded
                    ' separately. It does not come from the per-cuota charge amount.
                    sAmortizacionTablaT += " TotalOtrosCargos= """ & Math.Round(PRSTMSSALDOS.SCAA, oloParametros.Decimales) + Math.Round(PRSTMSSALDOS.SCAS, oloParametros.Decimales) & """"
                    ' The matured Cuota is self-closing, so it has no tax or partial-payment
                    ' children.
                    sAmortizacionTablaT += "/> "

                    ' numCuota advances by one month per pass, and the loop ends once a month
                    ' falls after dFechaPago and outside its due month, or past the period limit.
                    numCuota += 1
                End While
            End If
        End If
        ' The AmortizacionAlDia element that opened with the default charge attributes is closed
        ' here.
        sAmortizacionTablaT += "</AmortizacionAlDia>"
        ' Agregar la informacion de la Venta y de los adicionales de la operacion
        If Not bManual AndAlso Not Saldos Then
            ' When additionals are already cached, they are rebuilt under an ADICIONALESGRUPO
            ' wrapper, followed by the extra node and the Adicionales property. gxAdicionales must
            ' not be Nothing for this test.
            If gxAdicionales.OuterXml <> "" Then
                Dim xAuxAdiConsP As New Xml.XmlDocument
                Dim cadenaAdicionales As New Xml.XmlDocument
                Dim xNodA1 As Xml.XmlNode
                xAuxAdiConsP.LoadXml("<ADICIONALESGRUPO/>")
                ' armarXMLAdicionales fills cadenaAdicionales and xNodA1, and both are then
                ' appended as text.
                oKatios.armarXMLAdicionales(gxAdicionales, "Prestamos", cadenaAdicionales, xNodA1)
                ' The grouped additionals are imported only when armarXMLAdicionales produced
                ' content. Otherwise the wrapper stays empty.
                If cadenaAdicionales.InnerXml <> "" Then xAuxAdiConsP.DocumentElement.AppendChild(xAuxAdiConsP.ImportNode(cadenaAdicionales.DocumentElement, True))
                sAmortizacionTablaT += xAuxAdiConsP.OuterXml
                sAmortizacionTablaT += xNodA1.OuterXml
                ' Adicionales is appended only on this cached path.
                sAmortizacionTablaT += Adicionales.OuterXml
            Else
                ' On a cache miss, the additionals are queried once and stored in gxAdicionales
                ' for later calls. The import below runs without a content check.
                gxAdicionales = oKatios.get_AdicionalesPrestamoTrx(IdPrestamo, oCmdEjecutar)
                Dim _xAdPres As XmlDocument = New XmlDocument
                Dim _xAPres As XmlDocument = New XmlDocument
                Dim xNodeAd As XmlNode
                _xAdPres.LoadXml("<ADICIONALESGRUPO/>")
                oKatios.armarXMLAdicionales(gxAdicionales, "Prestamos", _xAPres, xNodeAd)
                _xAdPres.DocumentElement.AppendChild(_xAdPres.ImportNode(_xAPres.DocumentElement, True))
                sAmortizacionTablaT += _xAdPres.OuterXml
                sAmortizacionTablaT += xNodeAd.OuterXml
            End If
            ' Sale data is appended from the RESPUESTA/VXF node. On a miss, gxVenta is loaded and
            ' kept for later calls, including the fallback for xCuotasVenta at the top.
            If gxVenta IsNot Nothing AndAlso gxVenta.OuterXml <> "" Then
                If Not gxVenta.SelectSingleNode("RESPUESTA/VXF") Is Nothing Then sAmortizacionTablaT += gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
            Else
                gxVenta = oKatios.get_VentaPrestamoTrx(IdPrestamo, oCmdEjecutar)
                If Not gxVenta.SelectSingleNode("RESPUESTA/VXF") Is Nothing Then sAmortizacionTablaT += gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
            End If
        End If
        sAmortizacionTablaT += "</PRESTAMO>"
        ' The assembled text is parsed in one step. Any unescaped value or duplicated attribute in
        ' a Cuota makes LoadXml throw an XmlException.
        xAmortizacionTemp.LoadXml(sAmortizacionTablaT)
        ' The last-cuota mark is added only when the balance was used up.
        If dSaldoPrestamo <= 0 Then
            ' Every Cuota under AmortizacionAlDia numbered numCuota-1 is marked. When SaldoCapital
            ' was already 0, no projected cuota is written, and the mark lands on the cuotas
            ' numbered Cpagadas, including the Estado 5 one if it was built.
            For Each xNodoLegaliza As XmlNode In xAmortizacionTemp.DocumentElement.SelectNodes("//PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & numCuota - 1 & "']")
                Dim xAttULT As XmlAttribute = xAmortizacionTemp.CreateAttribute("ULTCuota")
                xAttULT.Value = "TRUE"
                xNodoLegaliza.Attributes.Append(xAttULT)
            Next
        End If
        ' sConceptosC is cleared again so that no value set during this run remains on the
        ' instance.
        sConceptosC = Nothing
        Return xAmortizacionTemp
    End Function
End Class
