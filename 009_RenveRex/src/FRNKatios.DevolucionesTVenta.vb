Imports System.Xml

Partial Public Class FRNKatios

    Public Function getDevolucionesTVenta(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, tipo As String, idProceso As String) As XmlDocument
        Dim lxDocument As XmlDocument
        Dim sTDocOrigen As String = ""
        Dim sNumDocOrigen As String = ""
        Dim sFPago As String = ""
        Dim bEx As Boolean
        Dim dFechaCorte As Date
        Dim dFechaGlobal As Date
        Dim fechaCancelacion As Date
        Dim fechaDescAjuste As Date
        Dim fechaVenc As Date
        Dim fechaVencimiento As Date
        Dim fechaVenta As Date
        Dim fechaPrimerPagoFondeador As Date
        Dim FFinal As Date
        Dim oProceso As PrisaDex.ProcesosEA
        Dim vCalculator As PRSTSM = Nothing
        Dim idVenta As String = Nothing
        Dim strCtaOrden As String
        Dim strProyectoTF As String
        Dim tasaVentaIns As String
        Dim NodoCuotaCorte As String
        Dim varValorNegLib As Decimal
        Dim valorDiaTotalF As Decimal
        Dim desembolsoComprado As Decimal
        Dim numCuotasPag As Integer
        Dim iNoCuota As Integer
        Dim sMes As String
        Dim sAnio As String
        Dim sDia As String
        Dim sTranT As String
        Dim varCade1 As String
        Dim sTotales As String
        Dim sTagGrupo As String
        Dim iLongTagGrupo As Integer
        Dim varCadeNodoCompra As String
        Dim sFacial As String = Nothing
        Dim sSpreadPendienteXCausar As Decimal
        Dim dSpreadDev As Decimal = 0
        Dim SReadDev_Cliente As Decimal = 0
        Dim Capital_cliente As Decimal
        Dim Interes_Cliente As Decimal
        Dim VFondeador_Cliente As Decimal
        Dim dValorNeg As Double
        Dim dValorFacialVenta As Double
        Dim dValorFacialAnterior As Double
        Dim valorFacialVenta As Double
        Dim varVentaDetalle As Double
        Dim dCuenta As Decimal
        Dim dPorcentaje As Decimal
        Dim RegistrosTotales As Integer
        Dim banderaCancelacion As Boolean
        Dim banderaCancelacionCliente As Boolean
        Dim bEncontroRegistro As Boolean
        Dim xAtrib As XmlAttribute
        Dim lxDevTot As XmlDocument
        Dim xVentaPrestamos As XmlDocument
        Dim docPrestamo As XmlDocument
        Dim docAmorInic As XmlDocument = Nothing
        Dim xVentaDetalle As XmlDocument
        Dim xAjuste As XmlDocument = Nothing
        Dim docTotal As New XmlDocument
        Dim dvPadre As New XmlDocument
        Dim xConsolidadoImagenes As XmlDocument
        Dim linkWS As String

        ' The process record is marked as running before any work. The same oProceso instance is
        ' then updated with progress, after each row error and at 100% at the end.
        oProceso = getOProcesoEA(idProceso)
        oProceso.Estado = "PROCESANDO"
        updateProceso(oProceso)

        ' Header values are read only when TDOC exists. Otherwise the origin document strings stay
        ' empty, both dates keep the default Date, bEx stays False, and DevolucionesTotal is
        ' called with those defaults.
        If ixTotales.SelectSingleNode("/RESPUESTA/TDOC") IsNot Nothing Then
            sTDocOrigen = ixTotales.SelectSingleNode("/RESPUESTA/TDOC").InnerText
            sNumDocOrigen = ixTotales.SelectSingleNode("/RESPUESTA/NDOC").InnerText
            dFechaCorte = CDate(ixTotales.SelectSingleNode("/RESPUESTA/FECHA").InnerText)
            ' tipo is matched case-insensitively. LIBRANZA and LIBRANZA2 read CTIVO into sFPago,
            ' FECHA reads FECHAF into dFechaGlobal, and any other value reads neither.
            Select Case tipo.ToUpper()
                Case "LIBRANZA"
                    sFPago = ixTotales.SelectSingleNode("/RESPUESTA/CTIVO").InnerText
                Case "LIBRANZA2"
                    sFPago = ixTotales.SelectSingleNode("/RESPUESTA/CTIVO").InnerText
                Case "FECHA"
                    dFechaGlobal = CDate(ixTotales.SelectSingleNode("/RESPUESTA/FECHAF").InnerText)
            End Select
            ' EXT is optional. When present, its text must convert with CBool (True, False or a
            ' number), or the conversion throws before the loop starts. bEx switches on the
            ' face-value, compra and client sections for every row.
            If ixTotales.SelectSingleNode("/RESPUESTA/EXT") IsNot Nothing AndAlso CBool(ixTotales.SelectSingleNode("/RESPUESTA/EXT").InnerText) Then
                bEx = True
            Else
                bEx = False
            End If
        End If

        lxDocument = New XmlDocument
        Trace.we7Trace.GetInstance.escribir(1, "Empezo Consolidado", "Entro")
        ' The returned RESPUESTA/VentaXFondo elements are both read and rewritten below, and for
        ' unmatched rows their markup is copied straight into the output string.
        lxDevTot = DevolucionesTotal(sTDocOrigen, sNumDocOrigen, tipo, sFPago, dFechaGlobal, dFechaCorte)
        culture()
        Trace.we7Trace.GetInstance.escribir(1, "Informacion bajada Consolidado", "Entro")

        ' The row count feeds the progress percentage. Inside the loop it is at least 1, so the
        ' division there never sees zero.
        RegistrosTotales = lxDevTot.SelectNodes("RESPUESTA/VentaXFondo").Count
        dCuenta = 0
        dPorcentaje = 0
        banderaCancelacion = False
        banderaCancelacionCliente = False
        ' The report is built as text rather than through the DOM and only parsed at the end, so
        ' every fragment appended must keep the markup balanced.
        sTagGrupo = "<Row>"
        Capital_cliente = 0
        VFondeador_Cliente = 0
        Interes_Cliente = 0

        ' Each row runs inside its own Try, so one failing loan does not stop the run.
        For Each xNodeVentXFondo As XmlNode In lxDevTot.SelectNodes("RESPUESTA/VentaXFondo")
            Try
                ' Length of the report before this row. The Catch cuts sTagGrupo back to it, so a
                ' half-written element never reaches the final parse.
                iLongTagGrupo = sTagGrupo.Length
                bEncontroRegistro = False
                varCadeNodoCompra = String.Empty
                ' PROYECTOTF and IDPRESTAMO are required; a missing attribute throws and the row
                ' is skipped through the Catch.
                strProyectoTF = xNodeVentXFondo.Attributes("PROYECTOTF").Value
                idVenta = xNodeVentXFondo.Attributes("IDPRESTAMO").Value

                xVentaPrestamos = New XmlDocument()
                xVentaPrestamos = get_VentaPrestamo(idVenta, strProyectoTF)

                ' The sale record's VXF node supplies the order account plus TDocF and NDoc, which
                ' are used for the rate lookup and for fetching the adjustments below.
                strCtaOrden = xVentaPrestamos.SelectSingleNode("RESPUESTA/VXF").Attributes("CuentaOrden").Value

                ' The last adjustment rate is looked up as of the cut date. If the result is not
                ' numeric, the row's own TASAVENTA is used instead. That value goes through CDec,
                ' so a non-numeric TASAVENTA throws and the row is skipped.
                tasaVentaIns = getDTFTasaUltimoAjuste(dFechaCorte, xNodeVentXFondo.Attributes("IDPRESTAMO").Value, strCtaOrden, xVentaPrestamos.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, xVentaPrestamos.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)
                If Not IsNumeric(tasaVentaIns) Then
                    tasaVentaIns = CStr(CDec(xNodeVentXFondo.Attributes("TASAVENTA").Value))
                End If
                ' Everything up to the T_ attributes needs a numeric rate. varValorNegLib holds it
                ' as the rate sent to the calculator, and it is also written back into
                ' TASAULTIMOAJUSTE.
                If IsNumeric(tasaVentaIns) Then
                    varValorNegLib = CDec(tasaVentaIns)
                    xNodeVentXFondo.Attributes("TASAULTIMOAJUSTE").Value = tasaVentaIns
                    ' A VENTA value holding a dash keeps only the text between the first and
                    ' second dash, so A-B becomes B and A-B-C also becomes B.
                    If xNodeVentXFondo.Attributes("VENTA").Value.Contains("-") Then
                        xNodeVentXFondo.Attributes("VENTA").Value = xNodeVentXFondo.Attributes("VENTA").Value.Split("-"c)(1)
                    End If

                    NodoCuotaCorte = xNodeVentXFondo.Attributes("FONDEADOR").Value

                    docPrestamo = get_OPrestamoXML(idVenta, URLBase, "1", False, "", True)

                    ' A new PRSTSM is built for each row from the reloaded loan XML, so calculator
                    ' state never carries over between loans. getAmortizacionInicial gives the
                    ' schedule whose Cuota nodes hold the Saldo for each installment number.
                    vCalculator = New PRSTSM(Idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, docPrestamo.OuterXml, False, True, "", "", "", Nothing, True, strProyectoTF)
                    docAmorInic = vCalculator.getAmortizacionInicial()

                    numCuotasPag = 0

                    ' desembolsoComprado is the principal the fund bought. When every installment
                    ' was sold, it is the disbursed amount. Otherwise it is the schedule balance
                    ' after the installments not sold: PLAZOORIGINACION 36 and NFLUJOSVENDIDOS 24
                    ' read the Saldo of installment 12.
                    If vCalculator.Plazo = CDbl(xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value) Then
                        desembolsoComprado = CDec(xNodeVentXFondo.Attributes("VALORDESEMBOLSADO").Value)
                    Else
                        iNoCuota = CInt(CDbl(xNodeVentXFondo.Attributes("PLAZOORIGINACION").Value) - CDbl(xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value))
                        desembolsoComprado = CDec(CDbl(docAmorInic.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" + CStr(iNoCuota) + "']").Attributes("Saldo").Value))
                    End If
                    ' SPREAD is rewritten as negotiated value minus that principal, so 1,050
                    ' negotiated over a 1,000 balance stores 50.
                    xNodeVentXFondo.Attributes("SPREAD").Value = CStr(CDbl(xNodeVentXFondo.Attributes("VALORNEGOCIACION").Value) - desembolsoComprado)

                    xVentaDetalle = New XmlDocument()
                    ' Sale detail rows carry Cuota, FechaVencimiento and CapitalAlVencimiento per
                    ' installment. They are fetched here and again in the bEx section.
                    xVentaDetalle = get_VentaDetallexIdPrestamo(idVenta, strProyectoTF, "")

                    ' FFinal is the due date of the last original installment. It is added to the
                    ' row only when the detail contains that installment.
                    iNoCuota = CInt(xNodeVentXFondo.Attributes("PLAZOORIGINACION").Value)
                    If xVentaDetalle.SelectSingleNode("RESPUESTA/VentaDetalle[@Cuota='" & CStr(iNoCuota) & "']") IsNot Nothing Then
                        FFinal = CDate(xVentaDetalle.SelectSingleNode("RESPUESTA/VentaDetalle[@Cuota='" & CStr(iNoCuota) & "']").Attributes("FechaVencimiento").Value)
                        xAtrib = lxDevTot.CreateAttribute("FFinal")
                        xAtrib.Value = CStr(FFinal)
                        xNodeVentXFondo.Attributes.Append(xAtrib)
                    End If

                    'fecha de cancelacion--------------------------------
                    If xNodeVentXFondo.Attributes("FECHACANCELACION") IsNot Nothing AndAlso IsDate(xNodeVentXFondo.Attributes("FECHACANCELACION").Value) Then
                        banderaCancelacion = True
                        fechaCancelacion = CDate(xNodeVentXFondo.Attributes("FECHACANCELACION").Value)
                    Else
                        banderaCancelacion = False
                    End If

                    ' With a cancellation date, the paid count is the number of periods from one
                    ' month before the fund's first payment up to cancellation, obtained from
                    ' getPeriodos through numCuotasPag. Without one, it is the calculator's
                    ' CPagadasF.
                    If banderaCancelacion = True Then
                        vCalculator.getPeriodos(CDate(xNodeVentXFondo.Attributes("FECHAPRIMERPAGOFONDEADOR").Value).AddMonths(-1), fechaCancelacion, numCuotasPag)
                    Else
                        numCuotasPag = vCalculator.PRSTMSSALDOS.CPagadasF
                    End If

                    ' The count is clamped to 0..NFLUJOSVENDIDOS, so 30 periods on 24 sold flows
                    ' gives 24 and a negative count gives 0.
                    If numCuotasPag > CDbl(xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value) Then
                        numCuotasPag = CInt(xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value)
                    End If

                    If numCuotasPag < 0 Then
                        numCuotasPag = 0
                    End If

                    'Numero de Cuotas Pagadas
                    xAtrib = Nothing
                    ' CUOTASPAGADAS is appended to the row, so it travels in the copied element.
                    ' For matched rows it feeds NOCUOTPAGFON before being removed.
                    xAtrib = lxDevTot.CreateAttribute("CUOTASPAGADAS")
                    xAtrib.Value = CStr(numCuotasPag)
                    xNodeVentXFondo.Attributes.Append(xAtrib)

                    ' A client cancellation date only selects the extra valuation at that date
                    ' further down.
                    If xNodeVentXFondo.Attributes("FECHA_CANCELACION_CLIENTE") IsNot Nothing AndAlso IsDate(xNodeVentXFondo.Attributes("FECHA_CANCELACION_CLIENTE").Value) Then
                        banderaCancelacionCliente = True
                        fechaDescAjuste = CDate(xNodeVentXFondo.Attributes("FECHA_CANCELACION_CLIENTE").Value)
                    Else
                        banderaCancelacionCliente = False
                    End If

                    xAjuste = New XmlDocument()
                    ' Adjustments for the sale, keyed by installment, are applied inside the
                    ' face-value loop.
                    xAjuste = Venta_getAjuste(idVenta, xVentaPrestamos.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, xVentaPrestamos.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)

                    'Valor al dia  original vendido 
                    valorDiaTotalF = vCalculator.valorAldia(dFechaCorte, varValorNegLib, 0, strProyectoTF)
                    ' The cut date becomes an attribute name T_<month>-<day>-<year> with Spanish
                    ' month abbreviations; month 3 and day 5 give T_MAR-5- followed by the year.
                    ' The trailing space is trimmed wherever a suffix is appended to the name.
                    sMes = CStr(dFechaCorte.Month)
                    sAnio = CStr(dFechaCorte.Year)
                    sDia = CStr(dFechaCorte.Day)

                    sTranT = "T_"
                    Select Case sMes
                        Case "1"
                            sTranT = sTranT + "ENE-" + sDia + "-" + sAnio + " "
                        Case "2"
                            sTranT = sTranT + "FEB-" + sDia + "-" + sAnio + " "
                        Case "3"
                            sTranT = sTranT + "MAR-" + sDia + "-" + sAnio + " "
                        Case "4"
                            sTranT = sTranT + "ABR-" + sDia + "-" + sAnio + " "
                        Case "5"
                            sTranT = sTranT + "MAY-" + sDia + "-" + sAnio + " "
                        Case "6"
                            sTranT = sTranT + "JUN-" + sDia + "-" + sAnio + " "
                        Case "7"
                            sTranT = sTranT + "JUL-" + sDia + "-" + sAnio + " "
                        Case "8"
                            sTranT = sTranT + "AGO-" + sDia + "-" + sAnio + " "
                        Case "9"
                            sTranT = sTranT + "SEP-" + sDia + "-" + sAnio + " "
                        Case "10"
                            sTranT = sTranT + "OCT-" + sDia + "-" + sAnio + " "
                        Case "11"
                            sTranT = sTranT + "NOV-" + sDia + "-" + sAnio + " "
                        Case "12"
                            sTranT = sTranT + "DIC-" + sDia + "-" + sAnio + " "
                    End Select

                    ' A row that already has CAPITAL_CLIENTE while bEx is on is a matched row: its
                    ' extra attributes collect in varCadeNodoCompra, and it is written later from
                    ' the rewritten node. Any other row opens its element now by turning the
                    ' self-closing end of its markup into a space, so further attributes can be
                    ' appended.
                    If xNodeVentXFondo.Attributes.GetNamedItem("CAPITAL_CLIENTE") IsNot Nothing AndAlso bEx Then
                        bEncontroRegistro = True
                        varCadeNodoCompra = sTranT + " ='" + CStr(valorDiaTotalF) + "' "
                    Else
                        sTagGrupo = sTagGrupo + xNodeVentXFondo.OuterXml.Replace("/>", " ")
                        sTagGrupo = sTagGrupo + sTranT + " ='" + CStr(valorDiaTotalF) + "' "
                    End If

                    ' A small RESPUESTA request (date, account, project, rate, sold installments)
                    ' is what getDistribucionValorAlDia takes. The same shape is rebuilt below for
                    ' the cancellation and client cancellation dates.
                    sTotales = "<RESPUESTA>"
                    sTotales = sTotales + "<FECHA>" + CStr(dFechaCorte) + "</FECHA>"
                    sTotales = sTotales + "<CUENTAORDEN>" + strCtaOrden + "</CUENTAORDEN>"
                    sTotales = sTotales + "<PROYECTO>" + strProyectoTF + "</PROYECTO>"
                    sTotales = sTotales + "<TASA>" + CStr(varValorNegLib) + "</TASA>"
                    sTotales = sTotales + "<CUOTAS>" + xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value + "</CUOTAS>"
                    sTotales = sTotales + "</RESPUESTA>"
                    docTotal.LoadXml(sTotales)
                    ' From the distribution at the cut date, the spread, client capital and
                    ' interest become the T_..._SREADDEV, _CAPITAL and _INTERES attributes.
                    dvPadre = vCalculator.getDistribucionValorAlDia(docTotal)

                    dSpreadDev = CDec(dvPadre.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText)  'Spread al dia 
                    Capital_cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText)  'Valor capital cliente
                    Interes_Cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/INTERES").InnerText)  'Valor interes

                    If bEncontroRegistro Then
                        ' Matched rows keep these three figures in varCadeNodoCompra, while
                        ' unmatched rows append the same attribute names directly to their open
                        ' element.
                        varCadeNodoCompra = varCadeNodoCompra + Trim(sTranT) + "_SREADDEV='" + CStr(dSpreadDev) + "' " + Trim(sTranT) + "_CAPITAL='" + CStr(Capital_cliente) + "' " + Trim(sTranT) + "_INTERES='" + CStr(Interes_Cliente) + "' "
                    Else
                        'Spread al dia------
                        sTagGrupo = sTagGrupo + Trim(sTranT) + "_SREADDEV='" + CStr(dSpreadDev) + "' "
                        'Valor capital cliente
                        sTagGrupo = sTagGrupo + Trim(sTranT) + "_CAPITAL='" + CStr(Capital_cliente) + "' "
                        'Valor interes
                        sTagGrupo = sTagGrupo + Trim(sTranT) + "_INTERES='" + CStr(Interes_Cliente) + "' "
                    End If
                End If

                ' With bEx the row also gets face-value, compra and client attributes. Without it,
                ' the element opened above is closed at once further down.
                If bEx Then
                    fechaVenta = CDate(xNodeVentXFondo.Attributes("FECHAVENTA").Value)
                    fechaPrimerPagoFondeador = CDate(xNodeVentXFondo.Attributes("FECHAPRIMERPAGOFONDEADOR").Value)
                    xVentaDetalle = New XmlDocument()
                    iNoCuota = 1
                    xVentaDetalle = get_VentaDetallexIdPrestamo(idVenta, strProyectoTF, "")
                    dValorNeg = CDbl(xNodeVentXFondo.Attributes("VALORNEGOCIACION").Value)

                    ' The face-value spread starts as negotiated value minus sold face value. When
                    ' all installments were sold (compared as text), that face value is the loan's
                    ' initial capital. Otherwise it is the schedule balance after the installments
                    ' not sold, as for desembolsoComprado.
                    If xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value = xNodeVentXFondo.Attributes("PLAZOORIGINACION").Value Then
                        dValorFacialVenta = dValorNeg - vCalculator.CapitalInicial
                        If Not bEncontroRegistro Then
                            sTagGrupo = sTagGrupo + "VALORFACIALVENTA='" + CStr(vCalculator.CapitalInicial) + "' "
                        End If
                    Else
                        iNoCuota = CInt(CDbl(xNodeVentXFondo.Attributes("PLAZOORIGINACION").Value) - CDbl(xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value))
                        valorFacialVenta = CDbl(docAmorInic.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" + CStr(iNoCuota) + "']").Attributes("Saldo").Value)
                        dValorFacialVenta = dValorNeg - valorFacialVenta
                        If Not bEncontroRegistro Then
                            sTagGrupo = sTagGrupo + "VALORFACIALVENTA='" + CStr(valorFacialVenta) + "' "
                        End If
                    End If
                    ' Accumulators are reset per loan before the installment walk.
                    dSpreadDev = 0
                    SReadDev_Cliente = 0
                    sSpreadPendienteXCausar = 0
                    fechaVenc = Date.MinValue

                    ' Walks the sold installments in order and builds one V_ attribute per
                    ' installment with the face-value spread accrued in it. fechaVencimiento takes
                    ' the previous row's due date before fechaVenc moves on. fechaVenc is reset
                    ' for every loan, so on a loan's first installment it holds the default Date.
                    For Each xNodoDetalle As XmlNode In xVentaDetalle.SelectNodes("RESPUESTA/VentaDetalle")
                        fechaVencimiento = fechaVenc
                        fechaVenc = CDate(xNodoDetalle.Attributes("FechaVencimiento").Value)
                        iNoCuota = CInt(xNodoDetalle.Attributes("Cuota").Value)
                        valorFacialVenta = CDbl(docAmorInic.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" + CStr(iNoCuota) + "']").Attributes("Saldo").Value)

                        ' An adjustment on this installment shifts the running face-value spread
                        ' by VActual minus VAnterior. This is skipped when its date matches the
                        ' previous installment's due date, compared by day.
                        If xAjuste.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & CStr(iNoCuota) & "']") IsNot Nothing AndAlso Format(CDate(xAjuste.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & CStr(iNoCuota) & "']").Attributes("Fecha").Value), "yyyy/MM/dd") <> Format(fechaVencimiento, "yyyy/MM/dd") Then
                            dValorFacialVenta += CDec(xAjuste.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & CStr(iNoCuota) & "']").Attributes("VActual").Value) - CDec(xAjuste.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & CStr(iNoCuota) & "']").Attributes("VAnterior").Value)
                        End If

                        sMes = CStr(fechaVenc.Month)
                        sAnio = CStr(fechaVenc.Year)
                        sDia = CStr(fechaVenc.Day)

                        ' Example: negotiated 1,000 and sold face 900 give a spread of 100.
                        ' Installment 1 pays 50 of capital, leaving 950, and its schedule balance
                        ' is 860. The spread becomes 90, and that month's V_ attribute gets 10,
                        ' rounded to whole units.
                        dValorNeg -= CDbl(xNodoDetalle.Attributes("CapitalAlVencimiento").Value)

                        dValorFacialAnterior = dValorFacialVenta
                        dValorFacialVenta = dValorNeg - valorFacialVenta

                        varVentaDetalle = dValorFacialAnterior - dValorFacialVenta
                        varVentaDetalle = Math.Round(varVentaDetalle, 0)
                        varCade1 = ""

                        ' V_ names carry only month and year, for example V_ENE- plus the year for
                        ' a January due date.
                        Select Case sMes
                            Case "1"
                                varCade1 = varCade1 + "V_ENE-" + sAnio + " "
                            Case "2"
                                varCade1 = varCade1 + "V_FEB-" + sAnio + " "
                            Case "3"
                                varCade1 = varCade1 + "V_MAR-" + sAnio + " "
                            Case "4"
                                varCade1 = varCade1 + "V_ABR-" + sAnio + " "
                            Case "5"
                                varCade1 = varCade1 + "V_MAY-" + sAnio + " "
                            Case "6"
                                varCade1 = varCade1 + "V_JUN-" + sAnio + " "
                            Case "7"
                                varCade1 = varCade1 + "V_JUL-" + sAnio + " "
                            Case "8"
                                varCade1 = varCade1 + "V_AGO-" + sAnio + " "
                            Case "9"
                                varCade1 = varCade1 + "V_SEP-" + sAnio + " "
                            Case "10"
                                varCade1 = varCade1 + "V_OCT-" + sAnio + " "
                            Case "11"
                                varCade1 = varCade1 + "V_NOV-" + sAnio + " "
                            Case "12"
                                varCade1 = varCade1 + "V_DIC-" + sAnio + " "
                        End Select
                        ' sFacial accumulates all V_ attributes for the loan. It is emptied after
                        ' the row is written or when the row fails.
                        sFacial = sFacial + " " + varCade1 + "='"
                        sFacial = sFacial + CStr(varVentaDetalle) + "' "

                        ' Installments due after the cut date add their amount to the spread still
                        ' to be accrued. That total is written to SPREADPENDIENTEXCAUSAR for
                        ' matched rows.
                        If dFechaCorte < fechaVenc Then
                            sSpreadPendienteXCausar = sSpreadPendienteXCausar + varVentaDetalle
                        End If
                    Next

                    ' Compra values stay zero unless the loan has a cancellation date. In that
                    ' case the distribution is recomputed at that date, and VALORDIA is read as
                    ' well.
                    Capital_cliente = 0
                    VFondeador_Cliente = 0
                    Interes_Cliente = 0

                    If banderaCancelacion = True Then
                        sTotales = "<RESPUESTA>"
                        sTotales = sTotales + "<FECHA>" + CStr(fechaCancelacion) + "</FECHA>"
                        sTotales = sTotales + "<CUENTAORDEN>" + strCtaOrden + "</CUENTAORDEN>"
                        sTotales = sTotales + "<PROYECTO>" + strProyectoTF + "</PROYECTO>"
                        sTotales = sTotales + "<TASA>" + CStr(varValorNegLib) + "</TASA>"
                        sTotales = sTotales + "<CUOTAS>" + xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value + "</CUOTAS>"
                        sTotales = sTotales + "</RESPUESTA>"
                        docTotal.LoadXml(sTotales)
                        dvPadre = vCalculator.getDistribucionValorAlDia(docTotal)

                        dSpreadDev = CDec(dvPadre.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText)
                        Capital_cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText)
                        Interes_Cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/INTERES").InnerText)
                        VFondeador_Cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/VALORDIA").InnerText)
                    End If

                    If Not bEncontroRegistro Then
                        sTagGrupo = sTagGrupo + "CAPITAL_COMPRA='" + CStr(Capital_cliente) + "' "
                        sTagGrupo = sTagGrupo + "INTERES_COMPRA='" + CStr(Interes_Cliente) + "' "
                        sTagGrupo = sTagGrupo + "VFONDEADOR_COMPRA='" + CStr(VFondeador_Cliente) + "' "
                        sTagGrupo = sTagGrupo + "SREADDEV_COMPRA='" + CStr(dSpreadDev) + "' "
                    End If

                    ' Client values likewise stay zero unless there is a client cancellation date.
                    ' Fresh documents are created for that request.
                    Capital_cliente = 0
                    VFondeador_Cliente = 0
                    Interes_Cliente = 0

                    If banderaCancelacionCliente = True Then
                        dvPadre = New XmlDocument()
                        docTotal = New XmlDocument()

                        sTotales = "<RESPUESTA>"
                        sTotales = sTotales + "<FECHA>" + CStr(fechaDescAjuste) + "</FECHA>"
                        sTotales = sTotales + "<CUENTAORDEN>" + strCtaOrden + "</CUENTAORDEN>"
                        sTotales = sTotales + "<PROYECTO>" + strProyectoTF + "</PROYECTO>"
                        sTotales = sTotales + "<TASA>" + CStr(varValorNegLib) + "</TASA>"
                        sTotales = sTotales + "<CUOTAS>" + xNodeVentXFondo.Attributes("NFLUJOSVENDIDOS").Value + "</CUOTAS>"
                        sTotales = sTotales + "</RESPUESTA>"
                        docTotal.LoadXml(sTotales)
                        dvPadre = vCalculator.getDistribucionValorAlDia(docTotal)

                        SReadDev_Cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText)
                        Capital_cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText)
                        Interes_Cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/INTERES").InnerText)
                        VFondeador_Cliente = CDec(dvPadre.SelectSingleNode("RESPUESTA/VALORDIA").InnerText)
                    End If

                    ' Unmatched rows get the compra and client attributes, all V_ attributes, and
                    ' the self-closing end that finishes the element opened earlier.
                    If Not bEncontroRegistro Then
                        sTagGrupo = sTagGrupo + "SREADDEV_CLIENTE='" + CStr(SReadDev_Cliente) + "' "
                        sTagGrupo = sTagGrupo + "CAPITAL_CLIENTE='" + CStr(Capital_cliente) + "' "
                        sTagGrupo = sTagGrupo + "INTERES_CLIENTE='" + CStr(Interes_Cliente) + "' "
                        sTagGrupo = sTagGrupo + "VFONDEADOR_CLIENTE='" + CStr(VFondeador_Cliente) + "' "
                        sTagGrupo = sTagGrupo + sFacial + " />"
                    End If
                    ' Matched rows only overwrite attributes that already exist, and NOCUOTPAGFON
                    ' is copied from CUOTASPAGADAS before that attribute is removed. The listed
                    ' working attributes are then dropped, so they are left out of the element
                    ' written to the report.
                    If bEncontroRegistro Then
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("CAPITAL_CLIENTE") Is Nothing) Then
                            xNodeVentXFondo.Attributes.GetNamedItem("CAPITAL_CLIENTE").Value = CStr(Capital_cliente)
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("SPREADPENDIENTEXCAUSAR") Is Nothing) Then
                            xNodeVentXFondo.Attributes.GetNamedItem("SPREADPENDIENTEXCAUSAR").Value = CStr(sSpreadPendienteXCausar)
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("INTERES_CLIENTE") Is Nothing) Then
                            xNodeVentXFondo.Attributes.GetNamedItem("INTERES_CLIENTE").Value = CStr(Interes_Cliente)
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("SREADDEV_CLIENTE") Is Nothing) Then
                            xNodeVentXFondo.Attributes.GetNamedItem("SREADDEV_CLIENTE").Value = CStr(SReadDev_Cliente)
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("NOCUOTPAGFON") Is Nothing) Then
                            xNodeVentXFondo.Attributes.GetNamedItem("NOCUOTPAGFON").Value = xNodeVentXFondo.Attributes.GetNamedItem("CUOTASPAGADAS").Value
                        End If

                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("VALORFLUJOS") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("VALORFLUJOS")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("VALORNEGOCIACION") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("VALORNEGOCIACION")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("IDPRESTAMO") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("IDPRESTAMO")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("PUNTOS") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("PUNTOS")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("FECHAULTIMOAJUSTE") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("FECHAULTIMOAJUSTE")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("TASAULTIMOAJUSTE") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("TASAULTIMOAJUSTE")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("FECHACANCELACION") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("FECHACANCELACION")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("VALORCOMPRA") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("VALORCOMPRA")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("TIPOTASA") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("TIPOTASA")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("FECHA_CANCELACION_CLIENTE") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("FECHA_CANCELACION_CLIENTE")
                        End If
                        If Not (xNodeVentXFondo.Attributes.GetNamedItem("CUOTASPAGADAS") Is Nothing) Then
                            xNodeVentXFondo.Attributes.RemoveNamedItem("CUOTASPAGADAS")
                        End If

                        ' The rewritten node is opened the same way as unmatched rows and placed
                        ' before the T_ attributes, followed by the V_ attributes and the closing
                        ' end.
                        varCadeNodoCompra = xNodeVentXFondo.OuterXml.Replace("/>", " ") + varCadeNodoCompra
                        varCadeNodoCompra = varCadeNodoCompra + sFacial + " />"
                        sTagGrupo = sTagGrupo + varCadeNodoCompra
                    End If

                    ' Per-loan state is cleared so the next row starts without this loan's V_
                    ' attributes.
                    sFacial = String.Empty
                    dSpreadDev = 0
                Else
                    ' Without bEx only the self-closing end is added, finishing the element opened
                    ' for the row.
                    sTagGrupo = sTagGrupo + " />"
                End If

                ' Progress is saved every 10 rows; row 30 of 120 sets Avance to 25.
                dCuenta = dCuenta + 1
                dPorcentaje = dCuenta * 100 / RegistrosTotales
                If dCuenta Mod 10 = 0 Then
                    oProceso.Avance = CInt(dPorcentaje)
                    updateProceso(oProceso)
                End If
                Trace.we7Trace.GetInstance.escribir(1, "Termino libraza" + idVenta, "OK")
            Catch ex As Exception
                ' Rollback returns the string to its length before this row, so neither the opened
                ' element nor partial attributes remain. The error is traced, the process record
                ' is saved, and the loop moves on to the next row.
                sTagGrupo = sTagGrupo.Substring(0, iLongTagGrupo)
                sFacial = String.Empty
                Trace.we7Trace.GetInstance.escribir(1, "Termino libraza Error " + idVenta + " " + ex.Message, "SALIO")
                updateProceso(oProceso)
            End Try
        Next

        ' A final VentaXFondo with an empty VENTA always ends the row list, even when no loan was
        ' processed.
        sTagGrupo = sTagGrupo + "<VentaXFondo VENTA='' />"
        sTagGrupo = sTagGrupo + "</Row>"

        ' Completion is recorded before the report is parsed and written.
        oProceso.Avance = 100
        updateProceso(oProceso)

        xConsolidadoImagenes = New XmlDocument
        ' Here the text built above must be well-formed XML. A parse failure throws out of the
        ' method, since it sits outside the per-row Try.
        xConsolidadoImagenes.LoadXml(sTagGrupo)
        linkWS = System.Configuration.ConfigurationManager.AppSettings("URLBase").ToString

        ' The file path is sNombre plus .xml; a relative name is resolved against the process's
        ' current directory.
        xConsolidadoImagenes.Save(sNombre + ".xml")

        ' The returned document reports ERROR 0 and names the file in LISTA and PATH, with a
        ' trailing space inside PATH.
        getDevolucionesTVenta = lxDocument
        getDevolucionesTVenta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" + sNombre + ".xml</LISTA><PATH>" + sNombre + ".xml </PATH></RESPUESTA>")
        Trace.we7Trace.GetInstance.escribir(1, "Termino Consolidado", "Salio")

    End Function

End Class
