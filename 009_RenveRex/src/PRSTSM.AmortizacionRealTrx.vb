' Builds the XML amortization schedule of one loan, as a PRESTAMO document, from the balances in
' PRSTMSSALDOS and from the product, company and payment configurations. The output is assembled
' as one string in this order: an optional loan summary and initial schedule, then the paid or
' current installments, then the partly paid installment when partial payments exist, then one
' projected Cuota per month until the capital balance runs out. Each projected Cuota gets late
' interest, business-day due dates, charges and taxes from helper methods. The string is parsed
' once at the end, and only then does the last installment receive extra attributes. Several
' instance fields carry state across calls, among them sPagoCuota, sPagoDCuota, gxVenta,
' gxAdicionales and gxAmortizacionInicial, and gsFFestivo must be kept in step with the date being
' tested before each holiday search.
Imports PrisaDex

Partial Public Class PRSTSM
    ''' <summary>
    ''' Returns the schedule as an XmlDocument. dFechaPago is the date that lateness is measured
    ''' against, and bAplicaMora turns late interest on. bExtracto lists every paid installment
    ''' instead of only the current one. bManual leaves out the summary, the additional data and the
    ''' sales data. bAmortizacionInicial embeds the initial schedule. xParametros may carry an
    ''' ATRIBUTO FECHAAPL date for the charge exceptions. bAplicaRetenciones goes to the tax
    ''' helpers. bAplicaPagoTotal keeps the schedule going when a date from paraCausar would
    ''' otherwise stop it. oCmdEjecutar is passed on to the lookups that take a command.
    ''' </summary>
    Public Function getAmortizacionRealTrx(ByVal bAplicaMora As Boolean, _
                                           ByVal bAplicaMoraSeguro As Boolean, _
                                           ByVal dFechaPago As Date, _
                                           ByVal oCmdEjecutar As SqlClient.SqlCommand, _
                                           ByVal xXMLConfigPagos As Xml.XmlDocument, _
                                           ByVal bAplicaSancion As Boolean, _
                                           Optional ByVal xCuotasVenta As Xml.XmlDocument = Nothing, _
                                           Optional ByVal bExtracto As Boolean = False, _
                                           Optional ByVal bManual As Boolean = False, _
                                           Optional ByVal bAmortizacionInicial As Boolean = False, _
                                           Optional ByVal xParametros As Xml.XmlDocument = Nothing, _
                                           Optional ByVal bAplicaRetenciones As Boolean = True, _
                                           Optional ByVal xOtrosConceptos As Xml.XmlDocument = Nothing, _
                                           Optional ByVal bAplicaPagoTotal As Boolean = False) As Xml.XmlDocument
        ' FRNK serves the configuration and data lookups for the whole method and is built from
        ' gsIdLorrinix. The VALBEVIK checks below test IdLorrinix, while the SOLBETRA checks test
        ' gsIdLorrinix.
        Dim FRNK As New FRNLorrinix(gsIdLorrinix)
        Dim dInteres As Double = 0
        Dim dTasa As Double
        Dim dTasaDiaria As Double
        Dim dTasaMora As Double
        Dim sCadena As String
        Dim sIdTrxDesembolso As String
        Dim dSCActual As Decimal
        Dim xXProducto As New Xml.XmlDocument
        Dim xConceptosCausados As New Xml.XmlDocument
        Dim xAmrtzFinalizar As New Xml.XmlDocument
        ' Keeps the caller's retention flag so that each projected installment can start from it
        ' again, after the VALBEVIK window may have forced it on for an earlier installment.
        Dim bAplicaRetencionesIni As Boolean = bAplicaRetenciones
        ' smcf chooses the formula family used for dInteres here and for late interest below. The
        ' values are LINEAL, FINANCIERO and, for late interest only, MORAANUAL. The value is
        ' compared trimmed and upper-cased, and any other value falls back to the linear formula.
        Dim smcf As String = FRNK.getConfiguracionCalculoFinanciero()
        ' When true, the capital balance is rebuilt from the disbursement figures before the
        ' projection starts.
        Dim bConfigExcedente As Boolean = FRNK.getConfiguracionExcedente()
        ' Nothing here is the default Date. paraCausar is handed this variable, and afterwards any
        ' value other than that default is treated as a date that can suppress the partial
        ' installment or stop the projected schedule.
        Dim dFechaPagoIMora As Date = Nothing

        ' xCuotasVenta falls back first to the cached sales document gxVenta, then to an empty
        ' RESPUESTA/VENTA skeleton. The skeleton is also used when a document exists but has no
        ' content. After these checks it has a DocumentElement, so the per-installment FD/VD
        ' lookups find nothing and the Propio/CHEQUE defaults are written.
        If xCuotasVenta Is Nothing Then
            xCuotasVenta = gxVenta
        End If
        If xCuotasVenta Is Nothing Then
            xCuotasVenta = New Xml.XmlDocument
            xCuotasVenta.LoadXml("<RESPUESTA><VENTA></VENTA></RESPUESTA>")
        End If
        If xCuotasVenta IsNot Nothing Then
            If xCuotasVenta.OuterXml.Trim = "" Then
                xCuotasVenta = New Xml.XmlDocument
                xCuotasVenta.LoadXml("<RESPUESTA><VENTA></VENTA></RESPUESTA>")
            End If
        End If

        ' dInteres is the interest for DiasIncorporacion days. LINEAL and any unknown mode prorate
        ' the monthly rate by day: Interes 2, CapitalSolicitado 1,000,000 and 15 days give 0.02 ×
        ' 1,000,000 / 30 × 15 = 10,000.
        Select Case smcf.Trim.ToUpper
            Case "LINEAL"
                dInteres = Interes / 100 * CapitalSolicitado / 30 * DiasIncorporacion
            Case "FINANCIERO"
                ' FINANCIERO turns the monthly gdInteres into an effective annual rate, so 2
                ' becomes 1.02^12 − 1 ≈ 0.268242. It then compounds gdCapitalSolicitado over
                ' DiasIncorporacion/360 years with the Visual Basic FV function. For example,
                ' 1,000,000 over 30 days grows to 1,020,000, so dInteres is 20,000. With zero
                ' days, dInteres stays at 0.
                dTasa = Math.Pow(gdInteres / 100 + 1, 12) - 1
                If DiasIncorporacion <> 0 Then
                    dInteres = FV(dTasa, DiasIncorporacion / 360, 0, -gdCapitalSolicitado) - gdCapitalSolicitado
                End If
            Case Else
                dInteres = Interes / 100 * CapitalSolicitado / 30 * DiasIncorporacion
        End Select
        dInteres = Math.Round(dInteres, oloParametros.Decimales)
        ' From here on FRNK holds this loan object. The configuration reads at the top of the
        ' method ran before it was attached.
        FRNK.OCPrestamo = Me

        ' bMora defaults to true and can be changed by the ARMORA code below. While it is true, an
        ' installment due in the same calendar month as dFechaPago gets no late interest. When it
        ' is false, late interest is worked out whatever the month.
        Dim bMora As Boolean = True
        ' bMoraSeguro, read from CMORAT, picks the base for late interest. When true the base is
        ' capital plus interest of the installment; when false it is capital alone.
        Dim bMoraSeguro As Boolean = False
        ' bAmrtzcnCompleta, read from AMCOMPLETA, sets the period limit to Plazo and disables both
        ' period-limit exits in the loop. As a result, the projection runs until the balance
        ' reaches zero.
        Dim bAmrtzcnCompleta As Boolean = False
        Dim bFlagMCapital As Boolean = False
        Dim bFlagMInteres As Boolean = False
        Dim xConfPagos As New Xml.XmlDocument
        ' bFactorK is set from the product's PagoCuota configuration. When true, the loop
        ' recomputes the charges of each installment from a balance.
        Dim bFactorK As Boolean = False
        ' xConfEmpresa is used when already loaded; otherwise the company configuration is
        ' fetched. Its /RESPUESTA/lorrinix node must exist, because its attributes are read
        ' without a check.
        If xConfEmpresa Is Nothing Then
            xConfPagos = FRNK.empresa_Configuracionv2()
        Else
            xConfPagos = xConfEmpresa
        End If
        Dim xNODO As Xml.XmlNode
        xNODO = xConfPagos.SelectSingleNode("/RESPUESTA/lorrinix")
        Dim bmcvenc As Boolean = True
        If xNODO.Attributes("XMLConfigPagos") IsNot Nothing Then
            Dim str As String
            ' XMLConfigPagos holds XML as attribute text. It is parsed as its own document after
            ' an ISO-8859-1 XML declaration is put in front, and that parsed document replaces
            ' xConfPagos.
            str = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "iso-8859-1" & Chr(34) & "?>" &
                Trim(xNODO.Attributes("XMLConfigPagos").InnerText)
            xConfPagos = New Xml.XmlDocument
            xConfPagos.LoadXml(str)

            ' Each CONFIG code is read only when present, so a missing code keeps the default set
            ' above. CType of the VALOR text to Boolean accepts True or False and numeric text,
            ' where 0 is false and any other number is true. Any other text throws
            ' InvalidCastException.
            If xConfPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") IsNot Nothing Then
                bmcvenc = CType(xConfPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value, Boolean)
            End If
            If xConfPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']") IsNot Nothing Then
                bMora = CType(xConfPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']").Attributes.GetNamedItem("VALOR").Value, Boolean)
            End If
            If xConfPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']") IsNot Nothing Then
                bMoraSeguro = CType(xConfPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']").Attributes.GetNamedItem("VALOR").Value, Boolean)
            End If
        End If

        ' An empty document has empty OuterXml and no DocumentElement, so this guard leaves the
        ' flags at false. xXMLConfigPagos itself must not be Nothing, since its OuterXml is read
        ' here and passed on throughout. The FLAG lookups are relative to the root element, while
        ' the MADURADAS search below starts with FLAGS/FLAG from the document, so the root is
        ' expected to be FLAGS.
        If xXMLConfigPagos.OuterXml <> "" Then
            'Flags sobre la amortizacion
            If xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='CAPITAL']") IsNot Nothing Then
                bFlagMCapital = CType(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='CAPITAL']").Attributes.GetNamedItem("MORA").Value, Boolean)
            End If
            If xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='INTERES']") IsNot Nothing Then
                bFlagMInteres = CType(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='INTERES']").Attributes.GetNamedItem("MORA").Value, Boolean)
            End If
            If xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='AMCOMPLETA']") IsNot Nothing Then
                bAmrtzcnCompleta = CType(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='AMCOMPLETA']").Attributes.GetNamedItem("APLICA").Value, Boolean)
            End If
        End If

        Dim dCuotaCorriente As Double
        Dim dSaldoCapital As Double
        Dim dICorriente As Double
        ' dCuotaCorriente is the fixed installment used for every projected row. In each row,
        ' capital is this amount minus that row's interest.
        dCuotaCorriente = CDbl(Math.Round(ValorCuotaCorriente, oloParametros.Decimales))
        dSaldoCapital = Math.Round(PRSTMSSALDOS.SaldoCapital, oloParametros.Decimales)

        Dim xProductoXFondoTrx As New Xml.XmlDocument
        Dim xTrxsPPales As New Xml.XmlDocument
        sConceptosC = Nothing
        ' A product document already held in XProductoO is reused; otherwise it is loaded through
        ' oCmdEjecutar. The same document supplies Mora, xAPLPago, PagoCuota and TrxsPPal below.
        If XProductoO Is Nothing Then
            xProductoXFondoTrx = FRNK.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xProductoXFondoTrx = XProductoO
        End If

        If bConfigExcedente Then
            If xProductoXFondoTrx IsNot Nothing Then
                xTrxsPPales = New Xml.XmlDocument
                ' TrxsPPal is stored as XML text in the product row, and its inner XML is parsed
                ' into a new document. When the product document is Nothing, xTrxsPPales stays
                ' empty, the DESEMBOLSO lookup finds nothing, and sIdTrxDesembolso stays Nothing.
                xTrxsPPales.LoadXml(xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row/TrxsPPal").InnerXml)
            End If
            If xTrxsPPales.SelectSingleNode("TRXPPAL/TRX[@TRX='DESEMBOLSO']") IsNot Nothing Then
                If xTrxsPPales.SelectSingleNode("TRXPPAL/TRX[@TRX='DESEMBOLSO']").Attributes("IDTRX") IsNot Nothing Then
                    sIdTrxDesembolso = xTrxsPPales.SelectSingleNode("TRXPPAL/TRX[@TRX='DESEMBOLSO']").Attributes("IDTRX").Value.Trim
                End If
            End If
            If sIdTrxDesembolso IsNot Nothing Then
                dSCActual = FRNK.getSaldoDesembolsado(Ctivo, sIdTrxDesembolso.Trim)
            End If
            ' The rebuilt balance adds the gap between CapitalSolicitado and SaldoDesembolsado and
            ' the gap between CapitalInicial and CapitalSolicitado, then subtracts getDtosNCap().
            ' Example: SaldoCapital 600,000, both capitals 1,000,000, SaldoDesembolsado 800,000
            ' and no deduction give 600,000 + 200,000 + 0 = 800,000. The projection then starts
            ' from 800,000 instead of 600,000.
            dSaldoCapital = Math.Round(PRSTMSSALDOS.SaldoCapital + (CapitalSolicitado - SaldoDesembolsado) + (CapitalInicial - CapitalSolicitado) - getDtosNCap(), oloParametros.Decimales)
        End If

        Dim ncontador As Integer
        ' ncontador starts at the count of paid installments and is advanced before each projected
        ' row. So the first projected installment is Cpagadas + 1, due on FechaInicial plus that
        ' many months.
        ncontador = PRSTMSSALDOS.Cpagadas
        ' Interest of the next projected installment is the balance times the monthly rate:
        ' 800,000 at Interes 2 gives 16,000. It is recomputed from the new balance after each
        ' regular installment.
        dICorriente = Math.Round(dSaldoCapital * (Interes / 100), oloParametros.Decimales)

        Dim xSalida As New Xml.XmlDocument
        Dim dAcumuladoCuota As Decimal = 0
        Dim dAcumuladoPago As Decimal = 0
        Dim sAcumuladoCuota As String = ""
        Dim sAcumuladoPago As String = ""
        Dim sPagoCuotaBase As String = ""
        Dim dPagoDCuotaBase As Double = 0

        Dim dFechaAplicacion As Date
        ' FECHAAPL, when given, feeds only the charge exceptions in the loop; late interest and
        ' states keep using dFechaPago. CDate parses the text with the current culture.
        If xParametros IsNot Nothing AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAAPL']") IsNot Nothing Then
            dFechaAplicacion = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FECHAAPL']").InnerText)
        Else
            dFechaAplicacion = dFechaPago
        End If

        Dim xAmortizacionInicial As Xml.XmlDocument
        ' The initial schedule is built once and cached in gxAmortizacionInicial. It is passed to
        ' each paid-installment call and embedded when bAmortizacionInicial is set.
        If gxAmortizacionInicial Is Nothing Then
            crearAmortizacionInicial()
            xAmortizacionInicial = gxAmortizacionInicial
        Else
            xAmortizacionInicial = gxAmortizacionInicial
        End If

        ' sCadena starts as Nothing, which & treats as an empty string. The document is built as
        ' text and parsed only at the end. Every fragment appended, including those returned by
        ' helpers, must therefore be well formed, and no attribute name may repeat within one
        ' Cuota.
        sCadena = sCadena & "<PRESTAMO>"
        If Not bManual Then
            sCadena = sCadena & GetResumenPrestamoTrx(oCmdEjecutar, bExtracto)
        End If
        If bAmortizacionInicial Then
            sCadena = sCadena & xAmortizacionInicial.OuterXml
        End If

        Dim sPagoCuotaActual As String = ""
        ' sPagoCuota and sPagoDCuota are fields that survive between calls. sPagoCuota is an
        ' attribute fragment written inside element tags, and sPagoDCuota is the numeric total of
        ' those charges. They are computed only when sPagoCuota is Nothing. The loop overwrites
        ' them per installment, so their base values are copied here and restored after the loop.
        If sPagoCuota Is Nothing Then
            sPagoCuota = getPagosCuota(False, xXMLConfigPagos.OuterXml, oCmdEjecutar)
            sPagoDCuota = getDPagosCuota(False, xXMLConfigPagos.OuterXml, oCmdEjecutar)
        End If
        sPagoCuotaActual = sPagoCuota
        sPagoCuotaBase = sPagoCuota
        dPagoDCuotaBase = sPagoDCuota
        ' The variants computed with True are recomputed on every call and serve only the partly
        ' paid installment written in the SCActual block.
        sAPagoDCuota = CStr(getDPagosCuota(True, xXMLConfigPagos.OuterXml, oCmdEjecutar))
        sAPagoCuota = getPagosCuota(True, xXMLConfigPagos.OuterXml, oCmdEjecutar)
        ' The base charge fragment becomes attributes of AmortizacionAlDia, which encloses every
        ' row written after it.
        sCadena = sCadena & "<AmortizacionAlDia " & sPagoCuotaActual & " >"

        Dim dValorMora As Double = 0
        Dim iDiasMora As Double = 0
        Dim bUltimaCuota As Boolean = False
        Dim xAplPago As New Xml.XmlDocument
        Dim dCuotaTotal As Double = 0
        Dim dBaseMora As Double = 0
        Dim dOtrosCargos As Double = 0
        Dim infoDT As New Days360
        Dim xPagoCuotaProducto As New Xml.XmlDocument
        Dim bDiasHabiles As Boolean = False

        ' IMora is the product's late rate in percent per month, used by each late-interest
        ' formula except MORAANUAL. It is read before the checks on the next lines, so the product
        ' row and its Mora attribute must exist.
        IMora = CDbl(xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Mora").Value)
        ' xAPLPago and PagoCuota are XML texts stored as row attributes, and each is parsed only
        ' when present. Otherwise the empty documents created above stay in place, and bFactorK
        ' and bDiasHabiles remain false.
        If xProductoXFondoTrx IsNot Nothing AndAlso xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row") IsNot Nothing AndAlso xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago") IsNot Nothing Then
            xAplPago = New Xml.XmlDocument
            xAplPago.LoadXml(xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
        End If
        If xProductoXFondoTrx IsNot Nothing AndAlso xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row") IsNot Nothing AndAlso xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoCuota") IsNot Nothing Then
            xPagoCuotaProducto = New Xml.XmlDocument
            xPagoCuotaProducto.LoadXml(xProductoXFondoTrx.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoCuota").Value)
            bFactorK = tieneFactorK(xPagoCuotaProducto)
        End If
        If xAplPago IsNot Nothing AndAlso xAplPago.SelectSingleNode("PAGOS") IsNot Nothing AndAlso xAplPago.SelectSingleNode("PAGOS").Attributes("DHABILES") IsNot Nothing Then
            bDiasHabiles = CType(xAplPago.SelectSingleNode("PAGOS").Attributes("DHABILES").Value, Boolean)
        End If
        ' Holidays are loaded only when business days apply, and each use of oFestivos below sits
        ' behind bDiasHabiles.
        If bDiasHabiles Then
            oFestivos = FRNK.get_Festivos()
        End If

        Dim nCuotas As Integer
        Dim nCuota As Integer
        ' With bExtracto, installments 0 through Cpagadas are each written, so Cpagadas 3 gives
        ' four calls, and the same accumulator variables are handed to every call. Without it,
        ' only installment Cpagadas is written, and only when it lies between 1 and Plazo.
        ' gxTrxCuotaT is cleared in both cases.
        If bExtracto Then
            nCuotas = PRSTMSSALDOS.Cpagadas
            For nCuota = 0 To nCuotas
                sCadena = sCadena & prestamo_getTRXCuotaTrxV2(nCuota, IdPrestamo, oCmdEjecutar, xCuotasVenta, xXMLConfigPagos.OuterXml, xAmortizacionInicial, dAcumuladoCuota, sAcumuladoCuota, dAcumuladoPago, sAcumuladoPago, bExtracto)
            Next
            gxTrxCuotaT = Nothing
        Else
            If PRSTMSSALDOS.Cpagadas >= 1 AndAlso PRSTMSSALDOS.Cpagadas <= Plazo Then
                sCadena = sCadena & prestamo_getTRXCuotaTrxV2(PRSTMSSALDOS.Cpagadas, IdPrestamo, oCmdEjecutar, xCuotasVenta, xXMLConfigPagos.OuterXml, xAmortizacionInicial, dAcumuladoCuota, sAcumuladoCuota, dAcumuladoPago, sAcumuladoPago, bExtracto)
            End If
            gxTrxCuotaT = Nothing
        End If

        Dim xfecha As Date
        Dim dFechaV As Date
        Dim dFechaVH As Date
        Dim xVListaCuotas As Xml.XmlNode
        Dim sPagoCuotaAnt As String

        ' Throughout this method, the due date of installment n is FechaInicial.AddMonths(n).
        ' AddMonths clamps to the last day of the month, so a start on the 31st falls on the 30th,
        ' or on the last day of February, in shorter months.
        dFechaV = FechaInicial.AddMonths(ncontador)
        dFechaVH = dFechaV
        If PRSTMSSALDOS.SCActual <> 0 Then        'hay pagos parciales
            dFechaPagoIMora = Nothing
            paraCausar(xProductoXFondoTrx, FRNK, dFechaPagoIMora)
            ' paraCausar may supply a date in dFechaPagoIMora. The partly paid installment is not
            ' written when three things hold: that date exists, the payment date's month and year
            ' are each at least those of that date, and bAplicaPagoTotal is off.
            If dFechaPagoIMora <> Nothing AndAlso dFechaPago.Month >= dFechaPagoIMora.Month And dFechaPago.Year >= dFechaPagoIMora.Year AndAlso Not bAplicaPagoTotal Then

            Else
                If dFechaV <= PRSTMSSALDOS.FechaUltimoPago Then
                    dFechaV = PRSTMSSALDOS.FechaUltimoPago
                    dFechaVH = dFechaV
                End If

                ' For IdLorrinix VALBEVIK in manual mode, retentions are forced on when the
                ' due date falls inside a fixed window. Inside the loop the flag is reset to
                ' its initial value before each installment, so the forcing does not carry
                ' over.
                If IdLorrinix.Trim.ToUpper = "VALBEVIK" AndAlso bManual Then 'SOLO VALBEVIK
                    If FechaInicial.AddMonths(ncontador) >= "2015/08/01" And FechaInicial.AddMonths(ncontador) <= "2016/02/29" Then
                        bAplicaRetenciones = True
                    End If
                End If

                ' The partly paid installment is written with Estado 5 and NoCuota equal to
                ' Cpagadas, using the capital SCAK and the interest SCAI still owed on it.
                sCadena = sCadena & "<Cuota "
                sCadena = sCadena & " Estado=" & Chr(34) & "5" & Chr(34)
                sCadena = sCadena & " NoCuota=" & Chr(34) & PRSTMSSALDOS.Cpagadas & Chr(34)
                sCadena = sCadena & " FechaVencimiento=" & Chr(34) & FechaInicial.AddMonths(ncontador).ToString("yyyy/MM/dd") & Chr(34)
                ' dFechaV is reset to the nominal due date here. Without business days,
                ' FechaVencimientoHabil therefore equals the nominal date.
                dFechaV = FechaInicial.AddMonths(ncontador)
                If bDiasHabiles Then
                    xfecha = FechaInicial.AddMonths(ncontador)
                    gsFFestivo = dFechaV
                    ' Rolls the date forward to a working day. Sunday moves to Monday, Saturday
                    ' jumps two days to Monday, and a holiday moves one day; this repeats until
                    ' none applies. A Saturday before a Monday holiday ends on Tuesday. gsFFestivo
                    ' is updated in step with xfecha because this code gives buscaFestivo no other
                    ' reference to the date under test.
                    Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                        If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                            xfecha = xfecha.AddDays(1)
                            gsFFestivo = xfecha
                        ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                            xfecha = xfecha.AddDays(2)
                            gsFFestivo = xfecha
                        Else
                            If oFestivos.Exists(AddressOf buscaFestivo) Then
                                xfecha = xfecha.AddDays(1)
                                gsFFestivo = xfecha
                            End If
                        End If
                    Loop
                    dFechaVH = dFechaV
                    ' The shifted date replaces the nominal one only when it is not before the
                    ' payment date; for IdLorrinix VALBEVIK it replaces it unconditionally.
                    ' dFechaVH keeps the nominal date so it can be restored after the
                    ' late-interest count.
                    If xfecha >= dFechaPago Then
                        dFechaV = xfecha
                    Else
                        If IdLorrinix.Trim.ToUpper = "VALBEVIK" Then
                            dFechaV = xfecha
                        End If
                    End If
                End If
                ' A shifted date that still falls before the payment date is replaced. It becomes
                ' FechaUltimoPago if it is on or before that date, and otherwise the nominal date
                ' held in dFechaVH.
                If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                    If dFechaV <= PRSTMSSALDOS.FechaUltimoPago Then
                        dFechaV = PRSTMSSALDOS.FechaUltimoPago
                    Else
                        dFechaV = dFechaVH
                    End If
                End If
                ' FechaVencimientoHabil is written through the default Date-to-String conversion,
                ' so its format follows the current culture. FechaVencimiento and FechaPago use
                ' yyyy/MM/dd instead.
                sCadena = sCadena & " FechaVencimientoHabil=" & Chr(34) & CDate(dFechaV) & Chr(34)
                sCadena = sCadena & " Capital=" & Chr(34) & Math.Round(PRSTMSSALDOS.SCAK, oloParametros.Decimales) & Chr(34)
                sCadena = sCadena & " Interes=" & Chr(34) & Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales) & Chr(34)
                sCadena = sCadena & " CuotaCorriente=" & Chr(34) & Math.Round(PRSTMSSALDOS.SCAI + PRSTMSSALDOS.SCAK, oloParametros.Decimales) & Chr(34)
                sCadena = sCadena & " Saldo=" & Chr(34) & Math.Round(PRSTMSSALDOS.SaldoCapital, oloParametros.Decimales) & Chr(34)
                sCadena = sCadena & " FechaPago=" & Chr(34) & PRSTMSSALDOS.FechaUltimoPago.ToString("yyyy/MM/dd") & Chr(34)
                ' Late interest on the partly paid installment requires bAplicaMora and some
                ' capital still owed on it.
                If bAplicaMora AndAlso PRSTMSSALDOS.SCAK > 0 Then
                    ' The due month and the payment month are compared as yyyyMM numbers. With
                    ' bMora true, a due date in the payment month yields no late interest.
                    If Not bMora OrElse CLng(Format(dFechaPago, "yyyyMM")) <> CLng(Format(FechaInicial.AddMonths(ncontador), "yyyyMM")) Then
                        If bMoraSeguro Then
                            dBaseMora = Math.Round(PRSTMSSALDOS.SCAI + PRSTMSSALDOS.SCAK, oloParametros.Decimales)
                        Else
                            dBaseMora = PRSTMSSALDOS.SCAK
                        End If

                        ' The effective date is rolled to a working day once more. dFechaVH keeps
                        ' the date from before this roll so it can be restored after the day
                        ' count.
                        If bDiasHabiles Then
                            xfecha = dFechaV
                            gsFFestivo = dFechaV
                            Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                                If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                                    xfecha = xfecha.AddDays(1)
                                    gsFFestivo = xfecha
                                ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                                    xfecha = xfecha.AddDays(2)
                                    gsFFestivo = xfecha
                                Else
                                    If oFestivos.Exists(AddressOf buscaFestivo) Then
                                        xfecha = xfecha.AddDays(1)
                                        gsFFestivo = xfecha
                                    End If
                                End If
                            Loop
                            dFechaVH = dFechaV
                            If xfecha >= dFechaPago Then
                                dFechaV = xfecha
                            Else
                                If IdLorrinix.Trim.ToUpper = "VALBEVIK" And xfecha = dFechaPago Then
                                    dFechaV = xfecha
                                End If
                            End If
                        End If
                        If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                            dFechaV = dFechaVH
                        End If
                        ' Days are calendar days from the effective due date to dFechaPago. A
                        ' payment before that date gives a negative count, which is written as 0
                        ' below; a negative amount is likewise written as 0.
                        iDiasMora = DateDiff(DateInterval.Day, dFechaV, dFechaPago)
                        Select Case smcf.Trim.ToUpper
                            Case "LINEAL"
                                ' Linear late interest prorates the monthly rate by day: base
                                ' 50,000, IMora 3 and 20 days give 50,000 × 0.03 / 30 × 20 =
                                ' 1,000.
                                dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                            Case "FINANCIERO"
                                ' IMora is converted to an effective annual rate, then to a daily
                                ' rate rounded to six decimals. IMora 2 gives 0.268242 annual and
                                ' 0.000651 daily, so base 100,000 over 30 days yields 100,000 ×
                                ' 0.000651 × 30 = 1,953. The result is rounded to whole units
                                ' regardless of oloParametros.Decimales.
                                dTasa = Math.Pow(IMora / 100 + 1, 12) - 1
                                dTasaDiaria = Math.Round(Math.Pow(1 + dTasa, 1 / 365) - 1, 6)
                                dValorMora += Math.Round(dBaseMora * dTasaDiaria * DateDiff(DateInterval.Day, dFechaV, dFechaPago), 0)
                            Case "MORAANUAL"
                                ' MORAANUAL ignores IMora and starts from the ordinary rate
                                ' Interes. It converts that rate to an unrounded daily rate and
                                ' multiplies by 1.5. Interes 2 gives about 0.00065148 × 1.5 ≈
                                ' 0.00097722 per day, so base 100,000 over 30 days comes to about
                                ' 2,931.66.
                                dTasa = Math.Pow(Interes / 100 + 1, 12) - 1
                                dTasaMora = (Math.Pow(1 + dTasa, 1 / 365) - 1) * 1.5
                                dValorMora = Math.Round(dTasaMora * dBaseMora * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                            Case Else
                                dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                        End Select
                        ' dFechaV goes back to the date held before the second roll, and the
                        ' charge section below starts from it.
                        dFechaV = dFechaVH
                        If iDiasMora < 0 Then
                            sCadena = sCadena & " DiasMoraC= " & Chr(34) & 0 & Chr(34)
                            sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & 0 & Chr(34)
                        Else
                            sCadena = sCadena & " DiasMoraC= " & Chr(34) & iDiasMora & Chr(34)
                            sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & iDiasMora & Chr(34)
                        End If
                        If dValorMora < 0 Then
                            sCadena = sCadena & " ValorMoraC= " & Chr(34) & 0 & Chr(34)
                        Else
                            sCadena = sCadena & " ValorMoraC= " & Chr(34) & dValorMora & Chr(34)
                        End If
                    Else
                        sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                        sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                        iDiasMora = 0
                    End If
                Else
                    sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                    sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                    iDiasMora = 0
                End If

                ' scmorc keeps sAPagoCuota as it was before aplPagosMetodologia receives it. If
                ' that call changes the string, the changed text is what gets written two steps
                ' below, while the tax helpers see the restored copy.
                Dim scmorc As String = sAPagoCuota
                dFechaVH = dFechaV
                ' Charges are worked out against the nominal due date. Days are counted as
                ' calendar days by default and through infoDT.Days360 under FINANCIERO.
                dFechaV = FechaInicial.AddMonths(ncontador)
                iDiasMora = DateDiff(DateInterval.Day, dFechaV, dFechaPago)
                If smcf.Trim.ToUpper = "FINANCIERO" Then
                    iDiasMora = infoDT.Days360(dFechaV, dFechaPago)
                End If
                sCadena = sCadena & aplPagosMetodologia(True, xXMLConfigPagos, dFechaPago, dFechaV,
                                                        ncontador, iDiasMora, xXMLConfigPagos.OuterXml,
                                                        Math.Round(PRSTMSSALDOS.SCAK, oloParametros.Decimales),
                                                        Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCuota, oCmdEjecutar)
                ' aplPagosDMetodologia returns the numeric total of extra charges for the same
                ' inputs. That total goes into CuotaTotal and TotalOtrosCargos.
                dOtrosCargos = aplPagosDMetodologia(True, xXMLConfigPagos, dFechaPago, dFechaV,
                                                    ncontador, iDiasMora, xXMLConfigPagos.OuterXml,
                                                    Math.Round(PRSTMSSALDOS.SCAK, oloParametros.Decimales),
                                                    Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), oCmdEjecutar)
                ' dFechaV is put back after the charge calls, with dFechaVH serving as the holding
                ' place.
                dFechaV = dFechaVH

                sCadena = sCadena & sAPagoCuota
                sAPagoCuota = scmorc
                ' CuotaTotal is capital plus interest plus the base charge total plus other
                ' charges, minus the taxes from getImpuestosValor. Late interest is not added to
                ' it and appears only in ValorMoraTotal. The tax helper is called twice with the
                ' same arguments, once for CuotaTotal and once for Impuestos, so the two results
                ' must agree.
                dCuotaTotal = Math.Round(PRSTMSSALDOS.SCAK + PRSTMSSALDOS.SCAI + CDbl(sAPagoDCuota) + dOtrosCargos, oloParametros.Decimales)

                ' The late amount reaches the tax helpers as a MORA attribute fragment, with 0
                ' when nothing is owed.
                If dValorMora > 0 Then
                    sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & dValorMora & Chr(34)
                    sCadena = sCadena & " CuotaTotal=" & Chr(34) & dCuotaTotal - getImpuestosValor(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCuota, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)) & Chr(34)
                    sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCuota, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)) & Chr(34)
                Else
                    sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & 0 & Chr(34)
                    sCadena = sCadena & " CuotaTotal=" & Chr(34) & dCuotaTotal - getImpuestosValor(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCuota, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)) & Chr(34)
                    sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCuota, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)) & Chr(34)
                End If

                ' A sold installment is found as a VD element under an FD element, with a matching
                ' Cuota. TVenta takes the FD Nombre and TTitulo takes the VD TipoDocumento.
                ' Installments that are not found default to Propio and CHEQUE.
                xVListaCuotas = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & PRSTMSSALDOS.Cpagadas & "']")
                If xVListaCuotas IsNot Nothing Then
                    sCadena = sCadena & " TVenta= " & Chr(34) & xVListaCuotas.ParentNode.Attributes("Nombre").Value & Chr(34)
                    sCadena = sCadena & " TTitulo= " & Chr(34) & xVListaCuotas.Attributes.GetNamedItem("TipoDocumento").Value & Chr(34)
                Else
                    sCadena = sCadena & " TVenta= " & Chr(34) & "Propio" & Chr(34)
                    sCadena = sCadena & " TTitulo= " & Chr(34) & "CHEQUE" & Chr(34)
                End If
                ' sAPagoDCuota is text at this point, and Decimal.Parse reads it with the current
                ' culture before the other charges are added.
                sCadena = sCadena & " TotalOtrosCargos= " & Chr(34) & Math.Round(Decimal.Parse(sAPagoDCuota) + dOtrosCargos, oloParametros.Decimales) & Chr(34)
                sCadena = sCadena & "> "
                ' Once the opening tag is closed, the tax nodes and the partial payment detail
                ' from getPagoTrxParcialV2 become children of this Cuota.
                If dValorMora > 0 Then
                    sCadena = sCadena & getImpuestosNodo(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCuota, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34))
                Else
                    sCadena = sCadena & getImpuestosNodo(Math.Round(PRSTMSSALDOS.SCAI, oloParametros.Decimales), sAPagoCuota, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34))
                End If
                sCadena = sCadena & getPagoTrxParcialV2(PRSTMSSALDOS.Cpagadas, xCuotasVenta, xXMLConfigPagos.OuterXml, oCmdEjecutar)
                sCadena = sCadena & "</Cuota>"
            End If
        End If

        Dim nEstado As Integer = 0
        Dim iPeriodosCartera As Integer = 0
        ' getPeriodosCartera is given iPeriodosCartera to fill with the periods between
        ' FechaInicial and dFechaPago, and AMCOMPLETA replaces that count with Plazo. After the
        ' increment below, the installment whose number equals the limit gets nEstado 4 and,
        ' without AMCOMPLETA, is the last one written. Example: Cpagadas 3 and 5 periods give rows
        ' 4, 5 and 6, and the pass for 7 leaves the loop.
        getPeriodosCartera(FechaInicial, dFechaPago, iPeriodosCartera)
        If bAmrtzcnCompleta Then
            iPeriodosCartera = Plazo
        End If
        dFechaPagoIMora = Nothing
        ' paraCausar is consulted again. A date earlier than dFechaPago replaces it for the rest
        ' of the method, so late days, states and the final checks all use that earlier date.
        ' dFechaPago is ByVal, so the caller's date is unchanged.
        paraCausar(xProductoXFondoTrx, FRNK, dFechaPagoIMora)
        If dFechaPagoIMora <> Nothing AndAlso dFechaPagoIMora < dFechaPago Then
            dFechaPago = dFechaPagoIMora
        End If
        iPeriodosCartera += 1

        ' Each pass writes one projected installment and lowers dSaldoCapital. The loop relies on
        ' dCuotaCorriente exceeding dICorriente; otherwise the balance does not fall and only the
        ' exits can end the loop. Under AMCOMPLETA, only the paraCausar stop remains.
        While dSaldoCapital > 0
            ' None of the values tested here change inside the loop, so this stop fires on the
            ' first pass or never. When dFechaPago was pulled back to dFechaPagoIMora above, the
            ' test holds at once, so no projected installment is written unless bAplicaPagoTotal
            ' is set. A negative Ctivo also loads SubEstadoPR using its positive value.
            If dFechaPagoIMora <> Nothing AndAlso dFechaPago.Month >= dFechaPagoIMora.Month And dFechaPago.Year >= dFechaPagoIMora.Year AndAlso Not bAplicaPagoTotal Then
                If Ctivo < 0 Then
                    SubEstadoPR = FRNK.get_SubEstadoPrestamo(CStr(Ctivo * -1))
                End If
                Exit While
            End If
            ' Per-installment state is reset: late interest goes to zero, and the retention flag
            ' returns to the caller's value before the VALBEVIK window can force it on again.
            dValorMora = 0
            ncontador = ncontador + 1
            bAplicaRetenciones = bAplicaRetencionesIni
            If IdLorrinix.Trim.ToUpper = "VALBEVIK" AndAlso bManual Then 'SOLO VALBEVIK
                If FechaInicial.AddMonths(ncontador) >= "2015/08/01" And FechaInicial.AddMonths(ncontador) <= "2016/02/29" Then
                    bAplicaRetenciones = True
                End If
            End If
            ' hmCargosString and hmCargosValor hold charge overrides keyed by installment number.
            ' A missing key or a missing map falls back to the base values saved before the loop.
            ' Exceptions tied to dFechaAplicacion are then applied to the fragment.
            If hmCargosString IsNot Nothing AndAlso hmCargosString.ContainsKey(ncontador) Then
                sPagoCuotaActual = hmCargosString(ncontador)
            Else
                sPagoCuotaActual = sPagoCuotaBase
            End If
            If hmCargosValor IsNot Nothing AndAlso hmCargosValor.ContainsKey(ncontador) Then
                sPagoDCuota = hmCargosValor(ncontador)
            Else
                sPagoDCuota = dPagoDCuotaBase
            End If
            If bExcepcionesConfPagos(sPagoCuotaActual, sPagoDCuota, dFechaAplicacion) Then
                sPagoCuotaActual = excepcionesConfPagos(sPagoCuotaActual, sPagoDCuota, dFechaAplicacion)
            End If

            ' bUltimaCuota was set by the previous pass when that installment's number equalled
            ' iPeriodosCartera.
            If bUltimaCuota Then
                If Not bAmrtzcnCompleta Then
                    Exit While
                End If
            End If
            ' The installment number is compared with the period limit. Equal marks the row last
            ' with nEstado 4, beyond the limit stops the loop, and below the limit gives nEstado
            ' 1. Rows whose due date is before dFechaPago are written with Estado 3 instead,
            ' whatever nEstado holds.
            If iPeriodosCartera - ncontador = 0 Then
                nEstado = 4
                bUltimaCuota = True
            ElseIf iPeriodosCartera - ncontador < 0 Then
                If Not bAmrtzcnCompleta Then
                    Exit While
                End If
            Else
                nEstado = 1
            End If

            ' With a factor K, this installment's charges are recomputed through the overloads
            ' that take an installment number and a balance. Three kinds of installment use the
            ' real balance SaldoCapital plus SCAK: those due before dFechaPago, the nEstado 4 one,
            ' and, under AMCOMPLETA, the one whose number equals the months from FechaInicial to
            ' dFechaPago. All others use the projected dSaldoCapital. And binds tighter than Or,
            ' so AMCOMPLETA qualifies only the last term.
            If bFactorK Then
                If nEstado = 3 Or DateDiff(DateInterval.Day, FechaInicial.AddMonths(ncontador), dFechaPago) > 0 Or nEstado = 4 Or bAmrtzcnCompleta And ncontador - DateDiff(DateInterval.Month, FechaInicial, dFechaPago) = 0 Then
                    sPagoCuota = getPagosCuota(ncontador, PRSTMSSALDOS.SaldoCapital + PRSTMSSALDOS.SCAK)
                    sPagoCuotaActual = sPagoCuota
                    sPagoDCuota = getDPagosCuota(False, ncontador, PRSTMSSALDOS.SaldoCapital + PRSTMSSALDOS.SCAK)
                Else
                    sPagoCuota = getPagosCuota(ncontador, dSaldoCapital)
                    sPagoCuotaActual = sPagoCuota
                    sPagoDCuota = getDPagosCuota(False, ncontador, dSaldoCapital)
                End If
            End If

            ' The installment is the last one when the balance left after its capital part lies
            ' within plus or minus dTopeAmortiza. Example: balance 101,000, installment 103,000
            ' and interest 2,020 leave 101,000 − 100,980 = 20, so with a limit of 100 this row
            ' closes the loan.
            If dSaldoCapital - (dCuotaCorriente - dICorriente) < dTopeAmortiza AndAlso dSaldoCapital - (dCuotaCorriente - dICorriente) > -dTopeAmortiza Then
                'Ultima cuota
                sPagoCuotaAnt = sPagoCuotaActual
                sCadena = sCadena & "<Cuota "
                ' A due date before dFechaPago makes the row late, with Estado 3. Late interest is
                ' then based on the whole installment under bMoraSeguro, or on its capital part
                ' otherwise.
                If DateDiff(DateInterval.Day, FechaInicial.AddMonths(ncontador), dFechaPago) > 0 Then
                    sCadena = sCadena & " Estado=" & Chr(34) & "3" & Chr(34)
                    If bAplicaMora Then
                        If Not bMora OrElse CLng(Format(dFechaPago, "yyyyMM")) <> CLng(Format(FechaInicial.AddMonths(ncontador), "yyyyMM")) Then
                            If bMoraSeguro Then
                                dBaseMora = Math.Round(dCuotaCorriente, oloParametros.Decimales)
                            Else
                                dBaseMora = Math.Round(dCuotaCorriente - dICorriente, oloParametros.Decimales)
                            End If
                            ' iDiasMora first holds calendar days from the nominal due date. The
                            ' FINANCIERO branch then recounts them from the effective date.
                            iDiasMora = DateDiff(DateInterval.Day, FechaInicial.AddMonths(ncontador), dFechaPago)
                            dFechaV = FechaInicial.AddMonths(ncontador)
                            ' This is the same working-day roll as in the row header. Here the
                            ' rolled date serves only the day count, and it is put back after the
                            ' formulas when business days apply.
                            If bDiasHabiles Then
                                xfecha = dFechaV
                                gsFFestivo = dFechaV
                                Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                                    If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                                        xfecha = xfecha.AddDays(1)
                                        gsFFestivo = xfecha
                                    ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                                        xfecha = xfecha.AddDays(2)
                                        gsFFestivo = xfecha
                                    Else
                                        If oFestivos.Exists(AddressOf buscaFestivo) Then
                                            xfecha = xfecha.AddDays(1)
                                            gsFFestivo = xfecha
                                        End If
                                    End If
                                Loop
                                dFechaVH = dFechaV
                                If xfecha >= dFechaPago Then
                                    dFechaV = xfecha
                                Else
                                    If IdLorrinix.Trim.ToUpper = "VALBEVIK" Then
                                        dFechaV = xfecha
                                    End If
                                End If
                            End If
                            ' If the rolled date still precedes dFechaPago, late days are counted
                            ' from the nominal date.
                            If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                                dFechaV = dFechaVH
                            End If
                            Select Case smcf.Trim.ToUpper
                                Case "LINEAL"
                                    dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                                Case "FINANCIERO"
                                    If gsIdLorrinix.ToUpper = "SOLBETRA" Then
                                        Dim oDias360 As New Days360
                                        ' For SOLBETRA under FINANCIERO, days are counted on a
                                        ' 30/360 basis. Days360(payment, due) is negative when
                                        ' the payment is late, so PV with that negative period
                                        ' compounds the base forward. Example: IMora 2, base
                                        ' 100,000, 30 days late gives 100,000 ×
                                        ' 1.268242^(1/12) = 102,000, so the late interest is
                                        ' 2,000. iDiasMora is negated so the late days come
                                        ' out positive.
                                        iDiasMora = oDias360.Days360(dFechaPago, dFechaV) * -1
                                        dTasa = Math.Pow(IMora / 100 + 1, 12) - 1
                                        dValorMora += Math.Round(PV(dTasa, oDias360.Days360(dFechaPago, dFechaV) / 360, 0, -dBaseMora) - dBaseMora, 0)
                                    Else
                                        ' Any other gsIdLorrinix under FINANCIERO uses calendar
                                        ' days and the rounded daily rate, as in the partly paid
                                        ' installment.
                                        iDiasMora = DateDiff(DateInterval.Day, dFechaV, dFechaPago)
                                        dTasa = Math.Pow(IMora / 100 + 1, 12) - 1
                                        dTasaDiaria = Math.Round(Math.Pow(1 + dTasa, 1 / 365) - 1, 6)
                                        dValorMora += Math.Round(dBaseMora * dTasaDiaria * iDiasMora, 0)
                                    End If
                                Case "MORAANUAL"
                                    dTasa = Math.Pow(Interes / 100 + 1, 12) - 1
                                    dTasaMora = (Math.Pow(1 + dTasa, 1 / 365) - 1) * 1.5
                                    dValorMora = Math.Round(dTasaMora * dBaseMora * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                                Case Else
                                    dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                            End Select
                            ' Restores the nominal date only when business days apply. Afterwards
                            ' dFechaV feeds the charge calls.
                            If bDiasHabiles Then dFechaV = dFechaVH
                            If iDiasMora >= 0 Then
                                sCadena = sCadena & " DiasMoraC= " & Chr(34) & iDiasMora & Chr(34)
                                sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & iDiasMora & Chr(34)
                            Else
                                sCadena = sCadena & " DiasMoraC= " & Chr(34) & 0 & Chr(34)
                                sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & 0 & Chr(34)
                            End If
                            If dValorMora < 0 Then
                                sCadena = sCadena & " ValorMoraC= " & Chr(34) & 0 & Chr(34)
                            Else
                                sCadena = sCadena & " ValorMoraC= " & Chr(34) & dValorMora & Chr(34)
                            End If
                        Else
                            sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                            sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                            iDiasMora = 0
                        End If
                    Else
                        sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                        sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                        iDiasMora = 0
                    End If
                    ' The charge helpers receive False here (the partly paid row passes True),
                    ' together with the capital part and the interest of this installment.
                    sCadena = sCadena & aplPagosMetodologia(False, xXMLConfigPagos, dFechaPago, dFechaV, ncontador, iDiasMora, xXMLConfigPagos.OuterXml, dCuotaCorriente - dICorriente, dICorriente, sPagoCuotaActual, oCmdEjecutar)
                    dOtrosCargos = aplPagosDMetodologia(False, xXMLConfigPagos, dFechaPago, dFechaV, ncontador, iDiasMora, xXMLConfigPagos.OuterXml, dCuotaCorriente - dICorriente, dICorriente, oCmdEjecutar)
                    If dValorMora > 0 Then
                        sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & dValorMora & Chr(34)
                    Else
                        sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & 0 & Chr(34)
                    End If
                Else
                    ' A row not yet due carries zero late values, including the DiasMoraS and
                    ' ValorMoraS attributes that are written only on such rows. It also has no
                    ' other charges, and aplPagosMetodologia is not called for it.
                    dOtrosCargos = 0
                    sCadena = sCadena & " Estado=" & Chr(34) & nEstado & Chr(34)
                    sCadena = sCadena & " DiasMoraS= " & Chr(34) & "0" & Chr(34)
                    sCadena = sCadena & " ValorMoraS= " & Chr(34) & "0" & Chr(34)
                    sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                    sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                End If
                ' Attribute order differs between the row kinds, but each name must appear only
                ' once per Cuota for the final parse to succeed.
                sCadena = sCadena & " NoCuota=" & Chr(34) & ncontador & Chr(34)
                sCadena = sCadena & " FechaVencimiento=" & Chr(34) & FechaInicial.AddMonths(ncontador).ToString("yyyy/MM/dd") & Chr(34)
                dFechaV = FechaInicial.AddMonths(ncontador)
                If bDiasHabiles Then
                    xfecha = FechaInicial.AddMonths(ncontador)
                    gsFFestivo = dFechaV
                    Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                        If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                            xfecha = xfecha.AddDays(1)
                            gsFFestivo = xfecha
                        ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                            xfecha = xfecha.AddDays(2)
                            gsFFestivo = xfecha
                        Else
                            If oFestivos.Exists(AddressOf buscaFestivo) Then
                                xfecha = xfecha.AddDays(1)
                                gsFFestivo = xfecha
                            End If
                        End If
                    Loop
                    dFechaVH = dFechaV
                    If xfecha >= dFechaPago Then
                        dFechaV = xfecha
                    Else
                        If IdLorrinix.Trim.ToUpper = "VALBEVIK" Then
                            dFechaV = xfecha
                        End If
                    End If
                End If
                If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                    dFechaV = dFechaVH
                End If
                sCadena = sCadena & " FechaVencimientoHabil=" & Chr(34) & CDate(dFechaV) & Chr(34)
                ' When the leftover from the tolerance test is positive, it is added to capital
                ' and taken off interest, so the two still sum to CuotaCorriente. In the example,
                ' Capital = 100,980 + 20 = 101,000 and Interes = 2,020 − 20 = 2,000. A balance
                ' below the capital part is written as capital with the full interest.
                If dSaldoCapital < dCuotaCorriente - dICorriente Then
                    sCadena = sCadena & " Capital=" & Chr(34) & Math.Round(dSaldoCapital, oloParametros.Decimales) & Chr(34)
                Else
                    sCadena = sCadena & " Capital=" & Chr(34) & Math.Round(dCuotaCorriente - dICorriente + Math.Abs(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales) & Chr(34)
                End If
                If dSaldoCapital < dCuotaCorriente - dICorriente Then
                    sCadena = sCadena & " Interes=" & Chr(34) & Math.Round(dICorriente, oloParametros.Decimales) & Chr(34)
                Else
                    sCadena = sCadena & " Interes=" & Chr(34) & Math.Round(dICorriente - Math.Abs(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales) & Chr(34)
                End If
                sCadena = sCadena & " CuotaCorriente=" & Chr(34) & Math.Round(dCuotaCorriente, oloParametros.Decimales) & Chr(34)
                ' The charge fragment, possibly changed by aplPagosMetodologia, is written.
                ' sPagoCuotaActual is then restored from sPagoCuotaAnt for the tax helpers.
                sCadena = sCadena & sPagoCuotaActual
                sPagoCuotaActual = sPagoCuotaAnt
                sCadena = sCadena & " Saldo=" & Chr(34) & 0 & Chr(34)
                ' In a closing row, FechaPago is the due date itself, while regular rows show the
                ' previous month's due date.
                sCadena = sCadena & " FechaPago=" & Chr(34) & FechaInicial.AddMonths(ncontador).ToString("yyyy/MM/dd") & Chr(34)
                If dValorMora > 0 Then
                    ' Taxes are based on interest minus the leftover, which is 2,000 in the
                    ' example and matches the Interes written when the leftover is positive.
                    ' CuotaTotal is the installment plus both charge totals minus those taxes,
                    ' rounded.
                    sCadena = sCadena & " CuotaTotal=" & Chr(34) & Math.Round(dCuotaCorriente + sPagoDCuota + dOtrosCargos - getImpuestosValor(Math.Round(dICorriente + -(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)), oloParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(dICorriente + -(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)) & Chr(34)
                Else
                    sCadena = sCadena & " CuotaTotal=" & Chr(34) & Math.Round(dCuotaCorriente + sPagoDCuota + dOtrosCargos - getImpuestosValor(Math.Round(dICorriente + -(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)), oloParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(dICorriente + -(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)) & Chr(34)
                End If
                xVListaCuotas = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & ncontador & "']")
                If xVListaCuotas IsNot Nothing Then
                    sCadena = sCadena & " TVenta= " & Chr(34) & xVListaCuotas.ParentNode.Attributes.GetNamedItem("Nombre").Value & Chr(34)
                    sCadena = sCadena & " TTitulo= " & Chr(34) & xVListaCuotas.Attributes.GetNamedItem("TipoDocumento").Value & Chr(34)
                Else
                    sCadena = sCadena & " TVenta= " & Chr(34) & "Propio" & Chr(34)
                    sCadena = sCadena & " TTitulo= " & Chr(34) & "CHEQUE" & Chr(34)
                End If
                sCadena = sCadena & " TotalOtrosCargos= " & Chr(34) & Math.Round(sPagoDCuota + dOtrosCargos, loParametros.Decimales) & Chr(34)
                sCadena = sCadena & " >"
                If dValorMora > 0 Then
                    sCadena = sCadena & getImpuestosNodo(Math.Round(dICorriente + -(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34))
                Else
                    sCadena = sCadena & getImpuestosNodo(Math.Round(dICorriente + -(dSaldoCapital - (dCuotaCorriente - dICorriente)), oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34))
                End If
                sCadena = sCadena & "</Cuota>"
                ' The closing row sets the balance to zero, which ends the loop and lets the
                ' ULTCuota step after it apply.
                dSaldoCapital = 0
            Else
                ' A balance below the capital part but outside the tolerance is paid off in a
                ' shorter row. Example: balance 50,000 with interest 1,000 (50,000 at Interes 2)
                ' gives Capital 50,000 and CuotaCorriente 51,000.
                If dSaldoCapital < dCuotaCorriente - dICorriente Then
                    sCadena = sCadena & "<Cuota "
                    sCadena = sCadena & " NoCuota=" & Chr(34) & ncontador & Chr(34)
                    sCadena = sCadena & " FechaVencimiento=" & Chr(34) & FechaInicial.AddMonths(ncontador).ToString("yyyy/MM/dd") & Chr(34)
                    dFechaV = FechaInicial.AddMonths(ncontador)
                    If bDiasHabiles Then
                        xfecha = FechaInicial.AddMonths(ncontador)
                        gsFFestivo = dFechaV
                        Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                            If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                                xfecha = xfecha.AddDays(1)
                                gsFFestivo = xfecha
                            ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                                xfecha = xfecha.AddDays(2)
                                gsFFestivo = xfecha
                            Else
                                If oFestivos.Exists(AddressOf buscaFestivo) Then
                                    xfecha = xfecha.AddDays(1)
                                    gsFFestivo = xfecha
                                End If
                            End If
                        Loop
                        dFechaVH = dFechaV
                        If xfecha >= dFechaPago Then
                            dFechaV = xfecha
                        Else
                            If IdLorrinix.Trim.ToUpper = "VALBEVIK" Then
                                dFechaV = xfecha
                            End If
                        End If
                    End If
                    If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                        dFechaV = dFechaVH
                    End If
                    sCadena = sCadena & " FechaVencimientoHabil=" & Chr(34) & CDate(dFechaV) & Chr(34)
                    sCadena = sCadena & " Capital=" & Chr(34) & Math.Round(dSaldoCapital, oloParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " Interes=" & Chr(34) & Math.Round(dICorriente, oloParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " CuotaCorriente=" & Chr(34) & Math.Round(dSaldoCapital + dICorriente, oloParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " Saldo=" & Chr(34) & 0 & Chr(34)
                    sCadena = sCadena & " FechaPago=" & Chr(34) & FechaInicial.AddMonths(ncontador).ToString("yyyy/MM/dd") & Chr(34)
                    iDiasMora = 0
                    ' In this row kind, Estado is written after the amounts: 3 when the row is
                    ' already due at dFechaPago, otherwise nEstado.
                    If DateDiff(DateInterval.Day, FechaInicial.AddMonths(ncontador), dFechaPago) > 0 Then
                        sCadena = sCadena & " Estado=" & Chr(34) & "3" & Chr(34)
                    Else
                        sCadena = sCadena & " Estado=" & Chr(34) & nEstado & Chr(34)
                    End If
                    If bAplicaMora Then
                        If Not bMora OrElse CLng(Format(dFechaPago, "yyyyMM")) <> CLng(Format(FechaInicial.AddMonths(ncontador), "yyyyMM")) Then
                            ' The late-interest base is the balance plus interest under
                            ' bMoraSeguro, or the balance alone otherwise, because this row's
                            ' capital is the whole balance.
                            If bMoraSeguro Then
                                dBaseMora = Math.Round(dSaldoCapital + dICorriente, oloParametros.Decimales)
                            Else
                                dBaseMora = Math.Round(dSaldoCapital, oloParametros.Decimales)
                            End If
                            iDiasMora = DateDiff(DateInterval.Day, FechaInicial.AddMonths(ncontador), dFechaPago)
                            dFechaV = FechaInicial.AddMonths(ncontador)
                            If bDiasHabiles Then
                                xfecha = dFechaV
                                gsFFestivo = dFechaV
                                Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                                    If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                                        xfecha = xfecha.AddDays(1)
                                        gsFFestivo = xfecha
                                    ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                                        xfecha = xfecha.AddDays(2)
                                        gsFFestivo = xfecha
                                    Else
                                        If oFestivos.Exists(AddressOf buscaFestivo) Then
                                            xfecha = xfecha.AddDays(1)
                                            gsFFestivo = xfecha
                                        End If
                                    End If
                                Loop
                                dFechaVH = dFechaV
                                If xfecha >= dFechaPago Then
                                    dFechaV = xfecha
                                Else
                                    If IdLorrinix.Trim.ToUpper = "VALBEVIK" Then
                                        dFechaV = xfecha
                                    End If
                                End If
                            End If
                            If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                                dFechaV = dFechaVH
                            End If
                            Select Case smcf.Trim.ToUpper
                                Case "LINEAL"
                                    dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                                Case "FINANCIERO"
                                    If gsIdLorrinix.ToUpper = "SOLBETRA" Then
                                        Dim oDias360 As New Days360
                                        iDiasMora = oDias360.Days360(dFechaPago, dFechaV) * -1
                                        dTasa = Math.Pow(IMora / 100 + 1, 12) - 1
                                        dValorMora += Math.Round(PV(dTasa, oDias360.Days360(dFechaPago, dFechaV) / 360, 0, -dBaseMora) - dBaseMora, 0)
                                    Else
                                        iDiasMora = DateDiff(DateInterval.Day, dFechaV, dFechaPago)
                                        dTasa = Math.Pow(IMora / 100 + 1, 12) - 1
                                        dTasaDiaria = Math.Round(Math.Pow(1 + dTasa, 1 / 365) - 1, 6)
                                        dValorMora += Math.Round(dBaseMora * dTasaDiaria * iDiasMora, 0)
                                    End If
                                Case "MORAANUAL"
                                    dTasa = Math.Pow(Interes / 100 + 1, 12) - 1
                                    dTasaMora = (Math.Pow(1 + dTasa, 1 / 365) - 1) * 1.5
                                    dValorMora = Math.Round(dTasaMora * dBaseMora * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                                Case Else
                                    dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                            End Select
                            If bDiasHabiles Then dFechaV = dFechaVH
                            If iDiasMora < 0 Then
                                sCadena = sCadena & " DiasMoraC= " & Chr(34) & 0 & Chr(34)
                                sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & 0 & Chr(34)
                            Else
                                sCadena = sCadena & " DiasMoraC= " & Chr(34) & iDiasMora & Chr(34)
                                sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & iDiasMora & Chr(34)
                            End If
                            If dValorMora < 0 Then
                                sCadena = sCadena & " ValorMoraC= " & Chr(34) & 0 & Chr(34)
                            Else
                                sCadena = sCadena & " ValorMoraC= " & Chr(34) & dValorMora & Chr(34)
                            End If
                        Else
                            sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                            sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                            iDiasMora = 0
                        End If
                    Else
                        sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                        sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                        iDiasMora = 0
                    End If
                    ' The fragment is saved before aplPagosMetodologia and restored after it is
                    ' written, as in the other rows.
                    sPagoCuotaAnt = sPagoCuotaActual
                    sCadena = sCadena & aplPagosMetodologia(False, xXMLConfigPagos, dFechaPago, dFechaV, ncontador, iDiasMora, xXMLConfigPagos.OuterXml, dSaldoCapital, dICorriente, sPagoCuotaActual, oCmdEjecutar)
                    dOtrosCargos = aplPagosDMetodologia(False, xXMLConfigPagos, dFechaPago, dFechaV, ncontador, iDiasMora, xXMLConfigPagos.OuterXml, dSaldoCapital, dICorriente, oCmdEjecutar)
                    If dValorMora > 0 Then
                        sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & dValorMora & Chr(34)
                    Else
                        sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & 0 & Chr(34)
                    End If
                    sCadena = sCadena & sPagoCuotaActual
                    sPagoCuotaActual = sPagoCuotaAnt
                    ' For this row, CuotaTotal starts from balance plus interest rather than from
                    ' dCuotaCorriente.
                    dCuotaTotal = Math.Round(dSaldoCapital + dICorriente + sPagoDCuota + dOtrosCargos, oloParametros.Decimales)
                    If dValorMora > 0 Then
                        sCadena = sCadena & " CuotaTotal=" & Chr(34) & dCuotaTotal - getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)) & Chr(34)
                        sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)) & Chr(34)
                    Else
                        sCadena = sCadena & " CuotaTotal=" & Chr(34) & dCuotaTotal - getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)) & Chr(34)
                        sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)) & Chr(34)
                    End If
                    xVListaCuotas = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & ncontador & "']")
                    If xVListaCuotas IsNot Nothing Then
                        sCadena = sCadena & " TVenta= " & Chr(34) & xVListaCuotas.ParentNode.Attributes.GetNamedItem("Nombre").Value & Chr(34)
                        sCadena = sCadena & " TTitulo= " & Chr(34) & xVListaCuotas.Attributes.GetNamedItem("TipoDocumento").Value & Chr(34)
                    Else
                        sCadena = sCadena & " TVenta= " & Chr(34) & "Propio" & Chr(34)
                        sCadena = sCadena & " TTitulo= " & Chr(34) & "CHEQUE" & Chr(34)
                    End If
                    sCadena = sCadena & " TotalOtrosCargos= " & Chr(34) & Math.Round(sPagoDCuota + dOtrosCargos, loParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " > "
                    If dValorMora > 0 Then
                        sCadena = sCadena & getImpuestosNodo(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34))
                    Else
                        sCadena = sCadena & getImpuestosNodo(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34))
                    End If
                    sCadena = sCadena & "</Cuota>"
                    dSaldoCapital = 0
                Else
                    ' A regular row carries the full installment, the capital part dCuotaCorriente
                    ' − dICorriente, and the balance after it.
                    sPagoCuotaAnt = sPagoCuotaActual
                    sCadena = sCadena & "<Cuota "
                    sCadena = sCadena & " NoCuota=" & Chr(34) & ncontador & Chr(34)
                    sCadena = sCadena & " FechaVencimiento=" & Chr(34) & FechaInicial.AddMonths(ncontador).ToString("yyyy/MM/dd") & Chr(34)
                    dFechaV = FechaInicial.AddMonths(ncontador)
                    If bDiasHabiles Then
                        xfecha = FechaInicial.AddMonths(ncontador)
                        gsFFestivo = dFechaV
                        Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                            If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                                xfecha = xfecha.AddDays(1)
                                gsFFestivo = xfecha
                            ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                                xfecha = xfecha.AddDays(2)
                                gsFFestivo = xfecha
                            Else
                                If oFestivos.Exists(AddressOf buscaFestivo) Then
                                    xfecha = xfecha.AddDays(1)
                                    gsFFestivo = xfecha
                                End If
                            End If
                        Loop
                        dFechaVH = dFechaV
                        If xfecha >= dFechaPago Then
                            dFechaV = xfecha
                        Else
                            If IdLorrinix.Trim.ToUpper = "VALBEVIK" Then
                                dFechaV = xfecha
                            End If
                        End If
                    End If
                    If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                        dFechaV = dFechaVH
                    End If
                    sCadena = sCadena & " FechaVencimientoHabil=" & Chr(34) & CDate(dFechaV) & Chr(34)
                    sCadena = sCadena & " Capital=" & Chr(34) & Math.Round(dCuotaCorriente - dICorriente, oloParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " Interes=" & Chr(34) & Math.Round(dICorriente, oloParametros.Decimales) & Chr(34)
                    sCadena = sCadena & " CuotaCorriente=" & Chr(34) & Math.Round(dCuotaCorriente, oloParametros.Decimales) & Chr(34)
                    ' Saldo shows the balance after this row; the same rounded capital part is
                    ' subtracted at the end of the row.
                    sCadena = sCadena & " Saldo=" & Chr(34) & Math.Round(dSaldoCapital - (dCuotaCorriente - dICorriente), oloParametros.Decimales) & Chr(34)
                    ' FechaPago is shown as the previous installment's due date.
                    sCadena = sCadena & " FechaPago=" & Chr(34) & FechaInicial.AddMonths(ncontador - 1).ToString("yyyy/MM/dd") & Chr(34)
                    iDiasMora = 0
                    ' Only a row already due gets late interest and the charge calls. Otherwise
                    ' other charges are zero and the S attributes are written.
                    If DateDiff(DateInterval.Day, FechaInicial.AddMonths(ncontador), dFechaPago) > 0 Then
                        sCadena = sCadena & " Estado=" & Chr(34) & "3" & Chr(34)
                        If bAplicaMora Then
                            If Not bMora OrElse CLng(Format(dFechaPago, "yyyyMM")) <> CLng(Format(FechaInicial.AddMonths(ncontador), "yyyyMM")) Then
                                If bMoraSeguro Then
                                    dBaseMora = Math.Round(dCuotaCorriente, oloParametros.Decimales)
                                Else
                                    dBaseMora = Math.Round(dCuotaCorriente - dICorriente, oloParametros.Decimales)
                                End If
                                iDiasMora = DateDiff(DateInterval.Day, FechaInicial.AddMonths(ncontador), dFechaPago)
                                dFechaV = FechaInicial.AddMonths(ncontador)
                                If bDiasHabiles Then
                                    xfecha = dFechaV
                                    gsFFestivo = dFechaV
                                    Do While xfecha.DayOfWeek = DayOfWeek.Sunday OrElse xfecha.DayOfWeek = DayOfWeek.Saturday OrElse (oFestivos.Exists(AddressOf buscaFestivo))
                                        If xfecha.DayOfWeek = DayOfWeek.Sunday Then
                                            xfecha = xfecha.AddDays(1)
                                            gsFFestivo = xfecha
                                        ElseIf xfecha.DayOfWeek = DayOfWeek.Saturday Then
                                            xfecha = xfecha.AddDays(2)
                                            gsFFestivo = xfecha
                                        Else
                                            If oFestivos.Exists(AddressOf buscaFestivo) Then
                                                xfecha = xfecha.AddDays(1)
                                                gsFFestivo = xfecha
                                            End If
                                        End If
                                    Loop
                                    dFechaVH = dFechaV
                                    If xfecha >= dFechaPago Then
                                        dFechaV = xfecha
                                    Else
                                        If IdLorrinix.Trim.ToUpper = "VALBEVIK" Then
                                            dFechaV = xfecha
                                        End If
                                    End If
                                End If
                                If bDiasHabiles AndAlso dFechaV < dFechaPago Then
                                    dFechaV = dFechaVH
                                End If
                                Select Case smcf.Trim.ToUpper
                                    Case "LINEAL"
                                        dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                                    Case "FINANCIERO"
                                        If gsIdLorrinix.ToUpper = "SOLBETRA" Then
                                            Dim oDias360 As New Days360
                                            iDiasMora = oDias360.Days360(dFechaPago, dFechaV) * -1
                                            dTasa = Math.Pow(IMora / 100 + 1, 12) - 1
                                            dValorMora += Math.Round(PV(dTasa, oDias360.Days360(dFechaPago, dFechaV) / 360, 0, -dBaseMora) - dBaseMora, 0)
                                        Else
                                            iDiasMora = DateDiff(DateInterval.Day, dFechaV, dFechaPago)
                                            dTasa = Math.Pow(IMora / 100 + 1, 12) - 1
                                            dTasaDiaria = Math.Round(Math.Pow(1 + dTasa, 1 / 365) - 1, 6)
                                            dValorMora += Math.Round(dBaseMora * dTasaDiaria * iDiasMora, 0)
                                        End If
                                    Case "MORAANUAL"
                                        dTasa = Math.Pow(Interes / 100 + 1, 12) - 1
                                        dTasaMora = (Math.Pow(1 + dTasa, 1 / 365) - 1) * 1.5
                                        dValorMora = Math.Round(dTasaMora * dBaseMora * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                                    Case Else
                                        dValorMora = Math.Round(dBaseMora * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaV, dFechaPago), oloParametros.Decimales)
                                End Select
                                If bDiasHabiles Then dFechaV = dFechaVH
                                If iDiasMora < 0 Then
                                    sCadena = sCadena & " DiasMoraC= " & Chr(34) & 0 & Chr(34)
                                    sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & 0 & Chr(34)
                                Else
                                    sCadena = sCadena & " DiasMoraC= " & Chr(34) & iDiasMora & Chr(34)
                                    sCadena = sCadena & " DiasMoraTotal= " & Chr(34) & iDiasMora & Chr(34)
                                End If
                                If dValorMora < 0 Then
                                    sCadena = sCadena & " ValorMoraC= " & Chr(34) & 0 & Chr(34)
                                Else
                                    sCadena = sCadena & " ValorMoraC= " & Chr(34) & dValorMora & Chr(34)
                                End If
                            Else
                                sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                                sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                                iDiasMora = 0
                            End If
                        Else
                            sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                            sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                            iDiasMora = 0
                        End If
                        sCadena = sCadena & aplPagosMetodologia(False, xXMLConfigPagos, dFechaPago, dFechaV, ncontador, iDiasMora, xXMLConfigPagos.OuterXml, dCuotaCorriente - dICorriente, dICorriente, sPagoCuotaActual, oCmdEjecutar)
                        dOtrosCargos = aplPagosDMetodologia(False, xXMLConfigPagos, dFechaPago, dFechaV, ncontador, iDiasMora, xXMLConfigPagos.OuterXml, dCuotaCorriente - dICorriente, dICorriente, oCmdEjecutar)
                    Else
                        sCadena = sCadena & " Estado=" & Chr(34) & nEstado & Chr(34)
                        sCadena = sCadena & " DiasMoraC= " & Chr(34) & "0" & Chr(34)
                        sCadena = sCadena & " ValorMoraC= " & Chr(34) & "0" & Chr(34)
                        sCadena = sCadena & " DiasMoraS= " & Chr(34) & "0" & Chr(34)
                        sCadena = sCadena & " ValorMoraS= " & Chr(34) & "0" & Chr(34)
                        dOtrosCargos = 0
                    End If
                    sCadena = sCadena & sPagoCuotaActual
                    If dValorMora > 0 Then
                        sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & dValorMora & Chr(34)
                    Else
                        sCadena = sCadena & " ValorMoraTotal= " & Chr(34) & 0 & Chr(34)
                    End If
                    sPagoCuotaActual = sPagoCuotaAnt
                    ' For a regular row, CuotaTotal is the installment plus both charge totals,
                    ' minus the taxes on this row's interest.
                    dCuotaTotal = Math.Round(dCuotaCorriente + sPagoDCuota + dOtrosCargos, oloParametros.Decimales)
                    If dValorMora > 0 Then
                        sCadena = sCadena & " CuotaTotal= " & Chr(34) & dCuotaTotal - getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)) & Chr(34)
                        sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34)) & Chr(34)
                    Else
                        sCadena = sCadena & " CuotaTotal= " & Chr(34) & dCuotaTotal - getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)) & Chr(34)
                        sCadena = sCadena & " Impuestos= " & Chr(34) & getImpuestosValor(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34)) & Chr(34)
                    End If
                    xVListaCuotas = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & ncontador & "']")
                    If xVListaCuotas IsNot Nothing Then
                        sCadena = sCadena & " TVenta= " & Chr(34) & xVListaCuotas.ParentNode.Attributes.GetNamedItem("Nombre").Value & Chr(34)
                        sCadena = sCadena & " TTitulo= " & Chr(34) & xVListaCuotas.Attributes.GetNamedItem("TipoDocumento").Value & Chr(34)
                    Else
                        sCadena = sCadena & " TVenta= " & Chr(34) & "Propio" & Chr(34)
                        sCadena = sCadena & " TTitulo= " & Chr(34) & "CHEQUE" & Chr(34)
                    End If
                    sCadena = sCadena & " TotalOtrosCargos= " & Chr(34) & Math.Round(sPagoDCuota + dOtrosCargos, loParametros.Decimales) & Chr(34)
                    sCadena = sCadena & "> "
                    If dValorMora > 0 Then
                        sCadena = sCadena & getImpuestosNodo(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & dValorMora & Chr(34))
                    Else
                        sCadena = sCadena & getImpuestosNodo(Math.Round(dICorriente, oloParametros.Decimales), sPagoCuotaActual, bAplicaRetenciones, " MORA= " & Chr(34) & 0 & Chr(34))
                    End If
                    sCadena = sCadena & "</Cuota>"
                    ' Advances to the next row: the balance drops by the rounded capital part, and
                    ' the next interest is taken on what remains. Example: balance 800,000 at
                    ' Interes 2 with installment 103,000 gives interest 16,000 and capital 87,000.
                    ' The new balance is 713,000 and the next interest is 14,260.
                    dSaldoCapital -= Math.Round(dCuotaCorriente - dICorriente, oloParametros.Decimales)
                    dICorriente = Math.Round(dSaldoCapital * (Interes / 100), oloParametros.Decimales)
                End If
            End If
        End While
        ' Restores the cached fields to their base values, so the next call does not start from
        ' the last row's overrides or factor K values.
        sPagoCuota = sPagoCuotaBase
        sPagoDCuota = dPagoDCuotaBase

        Dim bEdeMadura As Boolean = False
        Dim sFlagsMAdurada As String = ""
        ' When the MADURADAS flag's APLICA is true, its sub-flags are collected into a FLAGS
        ' fragment. Any exception in this block is caught and discarded, so a malformed flag does
        ' not stop the schedule from being returned.
        Try
            If xXMLConfigPagos.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS']") IsNot Nothing Then
                If xXMLConfigPagos.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS']").Attributes("APLICA").Value Then
                    bEdeMadura = True
                    sFlagsMAdurada = "<FLAGS>"
                    For Each xnflag As Xml.XmlNode In xXMLConfigPagos.SelectNodes("FLAGS/FLAG[@NOMBRE='MADURADAS']/FLG")
                        sFlagsMAdurada = sFlagsMAdurada & "<FLAG NOMBRE='" & xnflag.Attributes("NOMBRE").Value & "' TIPO='" & xnflag.Attributes("TIPO").Value & "' APLICA='" & xnflag.Attributes("APLICA").Value & "'/>"
                    Next
                    sFlagsMAdurada += "</FLAGS>"
                End If
            End If
        Catch ex As Exception
        End Try

        ' When the loop ended by bringing the balance to zero, iNCrtr − 1 below is the number of
        ' its last row. When the loop wrote nothing, ncontador was never advanced, so the
        ' selection lands on NoCuota equal to Cpagadas, which is the partly paid row if one was
        ' written.
        ncontador = ncontador + 1
        sCadena = sCadena & "</AmortizacionAlDia>"

        If Not bManual Then
            ' gxAdicionales must not be Nothing here. A non-empty cached document is reused, and
            ' only in that path is Adicionales.OuterXml also appended; otherwise the data is
            ' loaded and cached for later calls. xNodoMaster is read after armarXMLAdicionales, so
            ' that call is relied on to set it.
            If gxAdicionales.OuterXml <> "" Then
                Dim xDocC As New Xml.XmlDocument
                Dim xDocADD As New Xml.XmlDocument
                xDocC.LoadXml("<ADICIONALESGRUPO/>")
                Dim xNodoMaster As Xml.XmlNode
                FRNK.armarXMLAdicionales(gxAdicionales, "Prestamos", xDocADD, xNodoMaster)
                If xDocADD.InnerXml <> "" Then
                    xDocC.DocumentElement.AppendChild(xDocC.ImportNode(xDocADD.DocumentElement, True))
                End If
                sCadena = sCadena & xDocC.OuterXml
                sCadena = sCadena & xNodoMaster.OuterXml 'Nodo adicional
                sCadena = sCadena & Adicionales.OuterXml
            Else
                gxAdicionales = FRNK.get_AdicionalesPrestamoTrx(IdPrestamo, oCmdEjecutar)
                Dim xDocC As New Xml.XmlDocument
                Dim xDocCG As New Xml.XmlDocument
                Dim xNodoMaster As Xml.XmlNode
                xDocC.LoadXml("<ADICIONALESGRUPO/>")
                FRNK.armarXMLAdicionales(gxAdicionales, "Prestamos", xDocCG, xNodoMaster)
                xDocC.DocumentElement.AppendChild(xDocC.ImportNode(xDocCG.DocumentElement, True))
                sCadena = sCadena & xDocC.OuterXml
                sCadena = sCadena & xNodoMaster.OuterXml 'Nodo adicional
            End If
            'BUSQUEDA POR VENTA DE CARTERA
            If gxVenta IsNot Nothing AndAlso gxVenta.OuterXml <> "" Then
                ' The sales document is cached in gxVenta, the same field used as the default
                ' xCuotasVenta at the top on later calls. Only its RESPUESTA/VXF node is copied
                ' into the output.
                If gxVenta.SelectSingleNode("RESPUESTA/VXF") IsNot Nothing Then
                    sCadena = sCadena & gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
                End If
            Else
                gxVenta = FRNK.get_VentaPrestamoTrx(IdPrestamo, oCmdEjecutar)
                If gxVenta.SelectSingleNode("RESPUESTA/VXF") IsNot Nothing Then
                    sCadena = sCadena & gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
                End If
            End If
        End If

        sCadena = sCadena & "</PRESTAMO>"
        ' reemplazarCaracteresXML is applied to the whole text before parsing. A malformed
        ' fragment or a repeated attribute in any row raises XmlException here.
        xSalida.LoadXml(reemplazarCaracteresXML(sCadena))
        Dim iNCrtr As Integer
        iNCrtr = ncontador

        'si el prestamo esta terminado no se tiene en cuenta para los saldos cargo ni amortizacion
        If IdEstado.Trim.ToUpper <> "TERMINADO" And (dFechaPago >= FechaInicial.AddMonths(ncontador) Or CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(ncontador), "yyyyMM"))) AndAlso xXMLConfigPagos.DocumentElement IsNot Nothing Then
            xAmrtzFinalizar = FRNK.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)
            If XProductoO Is Nothing Then
                xXProducto = FRNK.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
            Else
                xXProducto = XProductoO
            End If
            Dim xPagosCuota As Xml.XmlNode
            xPagosCuota = xXProducto.SelectSingleNode("/RESPUESTA/row")
            ' The product's PagoCuota text lists the charges. The row must have that attribute,
            ' because it is read without a check.
            xConceptosCausados.LoadXml(xPagosCuota.Attributes("PagoCuota").InnerText)

            For Each xCuota As Xml.XmlNode In xConceptosCausados.SelectNodes("PGCUOTA/PCUOTA[@MADURADA='1']")
                Dim xConcptCausado As Xml.XmlNode
                ' For each charge marked MADURADA='1', the matching loan concept has NOMBRE plus
                ' MAD and SIGLA plus M, so a charge CARGO with SIGLA CG is looked up as CARGOMAD
                ' and CGM. A missing concept leaves dSaldoF at 0, and that 0 is still written.
                xConcptCausado = xAmrtzFinalizar.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & xCuota.Attributes("NOMBRE").Value & "MAD' and @SIGLA='" & xCuota.Attributes("SIGLA").Value & "M']")
                Dim dValor As Decimal = Nothing
                Dim dSaldoF As Decimal = 0
                If xConcptCausado IsNot Nothing Then
                    dValor = xConcptCausado.Attributes("TOTAL").Value
                    dSaldoF = xConcptCausado.Attributes("SC").Value
                End If

                Dim xAtMad As Xml.XmlAttribute
                For Each xNAmr As Object In xSalida.DocumentElement.SelectNodes("//PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iNCrtr - 1 & "']")
                    Dim sIdnf, sIdn As String
                    sIdn = xCuota.Attributes("NOMBRE").Value.ToLower.Trim
                    ' The attribute name is NOMBRE trimmed and lower-cased, with its first letter
                    ' upper-cased and MAD appended, so CARGO becomes CargoMAD. An empty NOMBRE
                    ' makes First throw.
                    sIdnf = sIdn.First.ToString.ToUpper + sIdn.Substring(1)
                    sIdnf += "MAD"

                    xAtMad = xSalida.CreateAttribute(sIdnf)
                    xAtMad.Value = CStr(dSaldoF)
                    xNAmr.Attributes.Append(xAtMad)
                Next
            Next
        End If
        'Atributo de ultima cuota
        If dSaldoCapital <= 0 Then
            Dim xAtrbultimaC As Xml.XmlAttribute
            For Each xNAmr As Xml.XmlNode In xSalida.DocumentElement.SelectNodes("//PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iNCrtr - 1 & "']")
                xAtrbultimaC = xSalida.CreateAttribute("ULTCuota")
                xAtrbultimaC.Value = "TRUE"
                xNAmr.Attributes.Append(xAtrbultimaC)
            Next
        End If
        ' sConceptosC is cleared both before the projection and here, so no value from this call
        ' stays on the instance.
        sConceptosC = Nothing

        Return xSalida
    End Function

End Class
