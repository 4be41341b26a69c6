' Values a sold loan's remaining installments as of a given date, and splits that value into
' interest, client capital and spread figures. valorAldia loads the sale XML into the shared
' gxVenta field and refreshes class fields such as Plazo, CapitalInicial and the installment
' amounts. It then discounts the unpaid installments using the methodology read from the sale or
' from its funder. getDistribucionValorAlDia validates its XML parameters, calls valorAldia
' several times at different dates and rates, and combines the results with the initial
' amortization table and the recorded sale adjustments. valorAldiaDeFlujos applies the last
' methodology's formula to an arbitrary flow but reads FPPago from whatever gxVenta holds, so a
' sale must be loaded first; getPeriodos counts whole months and returns the count through a ByRef
' argument.
#Region "Imports"

Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.XPath

#End Region

Partial Public Class PRSTSM

#Region "MANEJO 360"


    ''' <summary>
    ''' Returns the discounted value, at fecha, of the installments still owed, with tasa taken as
    ''' an annual rate. Only the DETALLADA branch writes cuota, giving it the number of the first
    ''' installment due after fecha. Every call reloads gxVenta and overwrites the loan fields
    ''' below, so each valuation comes from a fresh load.
    ''' </summary>
    Public Function valorAldia(ByVal fecha As Date, ByVal tasa As Decimal, ByRef cuota As Integer, ByVal idProyecto As String) As Decimal
        Dim valor As Decimal = 0
        Dim i As Integer

        Dim daysdif As Integer
        Dim primeraCuota As Boolean = True
        Dim blPresente As Boolean
        Dim frn As New FRNLorrinix(gsIdLorrinix)
        Dim doc As String
        Dim lofondeador As PrisaDex.Fondeador
        Dim metodologia As String
        Dim cuotaTot As Boolean

        Dim fechaFinC3, fechaInicialC3 As Date
        Dim PeriodoInicialC3 As Integer
        Dim capital4 As Double

        Dim fechaFinC4, fechaInicialC4 As Date
        Dim daysC4 As Integer
        Dim dys360C4 As PrisaDex.Days360
        Dim PeriodoInicialC4 As Integer
        Dim capital5 As Double
        Dim tasaDiaria5 As Decimal

        Dim fechaFinReal As Date
        Dim fechaFinPresente As Date

        Dim dys360 As Days360


        blPresente = True

        culture()
        lofondeador = New Fondeador()


        ' Reloads the sale for the current IdPrestamo; the rest of this method, and
        ' valorAldiaDeFlujos, read this shared document.
        gxVenta = frn.get_VentaPrestamo(IdPrestamo, idProyecto)

        If Not gxVenta.SelectSingleNode("//VXF") Is Nothing Then

            ' Each attribute is copied only when present, so a missing one leaves its field with
            ' the value from an earlier load.
            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial") Is Nothing Then
                CapitalInicial = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial").Value)
            End If

            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado") Is Nothing Then
                CapitalSolicitado = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado").Value)
            End If

            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo") Is Nothing Then
                Plazo = CInt(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo").Value)
            End If

            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente") Is Nothing Then
                ValorCuotaCorriente = CDec(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente").Value)
            End If

            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos") Is Nothing Then
                ' ValorCuotaTotal is refreshed only when OtrosCargos exists; otherwise it keeps
                ' its previous value even if ValorCuotaCorriente has just changed.
                ValorCuotaTotal = ValorCuotaCorriente + CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos").Value)
            End If

            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes") Is Nothing Then
                Interes = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes").Value)
            End If


        End If


        ' Unlike the attributes above, NDoc and TDocF are read without a null check, so a sale
        ' without them throws here. Together, as tipodoc-doc, they identify the funder.
        doc = gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("NDoc").Value
        Dim tipodoc As String = gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("TDocF").Value

        lofondeador = frn.get_FondeadoreXDocumento(tipodoc & "-" & doc)
        ' A Metodologia on the sale takes precedence over the funder's default.
        If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Metodologia") Is Nothing Then
            metodologia = gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Metodologia").Value
        Else
            metodologia = lofondeador.Metodologia
        End If
        cuotaTot = lofondeador.CuotaTotal
        ' The sale's CuotaTotal overrides the funder's setting only when it reads TRUE or FALSE
        ' after trimming and upper-casing; NULL or any other text keeps the funder's value. When
        ' it is true, the full installment including other charges is discounted instead of the
        ' current installment.
        If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal") Is Nothing AndAlso Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal").Value.Trim().ToUpper().Equals("NULL") Then

            If gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal").Value.Trim().ToUpper().Equals("TRUE") Then
                cuotaTot = True
            ElseIf gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CuotaTotal").Value.Trim().ToUpper().Equals("FALSE") Then
                cuotaTot = False
            End If
        End If

        If Not lofondeador Is Nothing Then

            ' Methodology names are matched trimmed and upper-cased; any name not listed falls
            ' into Case Else.
            Select Case Trim(metodologia.ToUpper)
                Case "DETALLADA"
                    i = 0

                    'Obtengo el # de cuotas pagadas por el cliente
                    i = PRSTMSSALDOS.CPagadasF

                    fechaFinReal = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FPPago").Value)

                    ' For finished sales, the paid count is replaced by the whole months from the
                    ' first payment date to fecha, as counted by getPeriodos.
                    If gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("Estado").Value.ToUpper() = "TERMINADO" Then
                        getPeriodos(fechaFinReal, fecha, i)
                    End If
                    fechaFinPresente = fechaFinReal.AddMonths(i)

                    For Each xvalor As XmlNode In gxVenta.SelectNodes("RESPUESTA/VXF/VND")

                        blPresente = True
                        'Si la fecha de vencimento es mayor a la fecha de compra se hace el calculo
                        If CDate(xvalor.Attributes.GetNamedItem("FechaVencimiento").Value) > fecha Then
                            ' Installments are assumed to be in order, so the first one after
                            ' fecha is the next one due, and its number is returned through cuota.
                            If primeraCuota Then
                                cuota = CInt(xvalor.Attributes.GetNamedItem("Cuota").Value)
                                primeraCuota = False
                            End If

                            ' Each installment due after fecha is discounted on its own. PV with
                            ' no periodic payment and the rounded installment as future value
                            ' gives amount/(1+tasa)^(days/365), negated because PV returns a
                            ' negative figure. For example, 1000 due in 365 days at tasa 0.12 adds
                            ' 892.86.
                            daysdif = DateDiff(DateInterval.Day, fecha, CDate(xvalor.Attributes.GetNamedItem("FechaVencimiento").Value))
                            If cuotaTot Then
                                valor += Math.Round(-(Financial.PV(tasa, daysdif / 365, 0, Math.Round(ValorCuotaTotal, 0), DueDate.EndOfPeriod)), oloParametros.Decimales)
                            Else
                                valor += Math.Round(-(Financial.PV(tasa, daysdif / 365, 0, Math.Round(ValorCuotaCorriente, 0), DueDate.EndOfPeriod)), oloParametros.Decimales)
                            End If

                        End If


                    Next
                ' Values the unpaid installments as an ordinary annuity at tasa/12 per month, then
                ' adds simple interest on a 360-day basis for the Days360 count between the
                ' current period date and fecha.
                Case "+INTERES", "+INTERESPRE"
                    Dys360 = New Days360

                    Dim fechaFin, fechaInicial, fechaPresente As Date
                    Dim ndias360 As Integer
                    ' This local Interes hides the class field of the same name, so the field
                    ' loaded from the sale is left untouched.
                    Dim Interes As Double
                    Dim PeriodoInicial As Integer

                    ' On a monthly schedule starting at FPPago, fechaFin is one month before the
                    ' first due date, so adding the paid count lands on the due date of the last
                    ' paid installment.
                    fechaFin = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FPPago").Value).AddMonths(-1)

                    fechaInicial = fecha
                    PeriodoInicial = 0
                    fechaPresente = fechaFin.AddMonths(1)

                    'Obtengo el # de cuotas pagadas por el cliente
                    PeriodoInicial = PRSTMSSALDOS.CPagadasF

                    If gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("Estado").Value.ToUpper() = "TERMINADO" Then
                        getPeriodos(fechaFinReal, fecha, PeriodoInicial)
                    End If
                    fechaPresente = fechaFin.AddMonths(PeriodoInicial)

                    ndias360 = Dys360.Days360(fechaPresente, fechaInicial, True)

                    If cuotaTot Then
                        ' The period count is the number of installment nodes minus those paid;
                        ' for example, 24 nodes with 10 paid value 14 installments.
                        valor = Math.Round(-(Financial.PV(tasa / 12, gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - PeriodoInicial, ValorCuotaTotal, 0, DueDate.EndOfPeriod)), oloParametros.Decimales)
                    Else
                        valor = Math.Round(-(Financial.PV(tasa / 12, gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - PeriodoInicial, ValorCuotaCorriente, 0, DueDate.EndOfPeriod)), oloParametros.Decimales)
                    End If

                    ' Example: valor 10000, tasa 0.12 and 15 days give 0.12/360*10000*15 = 50
                    ' added to the value.
                    Interes = Math.Round(((tasa / 360 * valor) * ndias360), 2)
                    valor += Interes
                Case "XFINTERES"
                    Dim dys360C3 As New Days360

                    ' Converts the annual effective rate to a monthly one, rounded to three
                    ' decimals; tasa 0.12 gives 1.12^(1/12)-1 ≈ 0.009489, stored as 0.009.
                    tasaDiaria5 = Math.Round(((1 + tasa) ^ (1 / 12)) - 1, 3)

                    fechaFinC3 = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FPPago").Value).AddMonths(-1)
                    fechaInicialC3 = fecha
                    PeriodoInicialC3 = 0
                    fechaFinPresente = fechaFinC3.AddMonths(1)

                    'Obtengo el # de cuotas pagadas por el cliente
                    PeriodoInicialC3 = PRSTMSSALDOS.CPagadasF

                    If gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("Estado").Value.ToUpper() = "TERMINADO" Then
                        getPeriodos(fechaFinReal, fecha, PeriodoInicialC3)
                    End If
                    fechaFinPresente = fechaFinC3.AddMonths(PeriodoInicialC3)

                    ' Days360 count from fecha to the current period date; it enters the formula
                    ' below with a negative sign.
                    daysC4 = dys360C3.Days360(fechaInicialC3, fechaFinPresente, True)

                    If cuotaTot Then
                        capital4 = Math.Round(-(Financial.PV(tasaDiaria5, gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - PeriodoInicialC3, ValorCuotaTotal, 0, DueDate.EndOfPeriod)), oloParametros.Decimales)
                    Else
                        capital4 = Math.Round(-(Financial.PV(tasaDiaria5, gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - PeriodoInicialC3, ValorCuotaCorriente, 0, DueDate.EndOfPeriod)), oloParametros.Decimales)
                    End If

                    ' Applies simple interest at the monthly rate spread over 30 days; capital4
                    ' 10000, rate 0.009 and daysC4 10 give 10000*(1-0.003) = 9970.
                    valor = capital4 * (1 + tasaDiaria5 / 30 * -(daysC4))

                Case Else

                    ' Same monthly conversion as XFINTERES, but without rounding before it is
                    ' stored in a Decimal.
                    tasaDiaria5 = ((1 + tasa) ^ (1 / 12)) - 1

                    dys360C4 = New Days360

                    fechaFinC4 = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FPPago").Value).AddMonths(-1)
                    fechaInicialC4 = fecha
                    PeriodoInicialC4 = 0
                    fechaFinPresente = fechaFinC4.AddMonths(1)

                    'Obtengo el # de cuotas pagadas por el cliente
                    PeriodoInicialC4 = PRSTMSSALDOS.CPagadasF

                    ' fechaFinPresente starts at FPPago, so getPeriodos measures months from one
                    ' month before FPPago to fecha. Its first argument is an expression, so
                    ' nothing is written back through that ByRef date.
                    If gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("Estado").Value.ToUpper() = "TERMINADO" Then
                        ' como voy de ultima cuota a primer cuota toca hacer esto
                        getPeriodos(fechaFinPresente.AddMonths(-1), fechaInicialC4, PeriodoInicialC4)
                    End If
                    ' Count - (Count - PeriodoInicialC4) reduces to PeriodoInicialC4, so this
                    ' moves FPPago forward by the paid count.
                    fechaFinPresente = fechaFinPresente.AddMonths(gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - (gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - PeriodoInicialC4))

                    ' For funders flagged DiasExactos, a full 30-day month is used instead of the
                    ' Days360 count when fecha falls on the same day of the month as the schedule.
                    ' And does not short-circuit, so both sides are evaluated.
                    If lofondeador.DiasExactos And (Day(fechaFinC4) = Day(fecha)) Then
                        daysC4 = 30
                    Else
                        daysC4 = dys360C4.Days360(fechaInicialC4, fechaFinPresente, True)
                    End If

                    If cuotaTot Then
                        ' The next installment counts at full value and the rest are discounted as
                        ' an annuity over one fewer period, which gives the value on the next due
                        ' date.
                        capital5 = Math.Round(-(Financial.PV(tasaDiaria5, gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - PeriodoInicialC4 - 1, ValorCuotaTotal, 0, DueDate.EndOfPeriod)), oloParametros.Decimales) + ValorCuotaTotal
                    Else
                        capital5 = Math.Round(-(Financial.PV(tasaDiaria5, gxVenta.SelectNodes("RESPUESTA/VXF/VND").Count - PeriodoInicialC4 - 1, ValorCuotaCorriente, 0, DueDate.EndOfPeriod)), oloParametros.Decimales) + ValorCuotaCorriente
                    End If

                    ' Discounts that value back to fecha on an annual 360-day basis. Example: 3
                    ' installments of 1000 at a monthly 0.01 give 1970.40 + 1000 = 2970.40; with
                    ' tasa 0.1268 and 30 days the divisor is about 1.01, giving about 2941.
                    valor = capital5 / (1 + tasa) ^ (daysC4 / 360)

            End Select

        Else
            Throw New Exception("No existe fondeador")
        End If
        Return valor

    End Function

    ''' <summary>
    ''' Applies the Case Else formula of valorAldia to one level flow: periodos installments of
    ''' valorFlujo, valued at the next due date and discounted to fecha over the Days360 count up to
    ''' fechaVencimiento. gxVenta must already hold a sale, because FPPago is read from it.
    ''' </summary>
    Public Function valorAldiaDeFlujos(ByVal valorFlujo As Double, ByVal fecha As Date, ByVal fechaVencimiento As Date, ByVal periodos As Double, ByVal tasa As Double) As Double
        Dim capital5 As Double
        Dim tasaDiaria5 As Decimal
        Dim dys360C4 As PrisaDex.Days360
        Dim fechaFinC4, fechaInicialC4 As Date
        Dim fechaFinPresente As Date
        Dim daysC4 As Integer
        Dim valor As Double

        tasaDiaria5 = ((1 + tasa) ^ (1 / 12)) - 1

        dys360C4 = New Days360

        fechaFinC4 = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FPPago").Value).AddMonths(-1)
        fechaInicialC4 = fecha
        fechaFinPresente = fechaFinC4.AddMonths(1)
        daysC4 = dys360C4.Days360(fechaInicialC4, fechaVencimiento, True)
        ' With periodos equal to 1 the annuity covers zero periods and is zero, so capital5 is
        ' just valorFlujo.
        capital5 = Math.Round(-(Financial.PV(tasaDiaria5, (periodos - 1), valorFlujo, 0, DueDate.EndOfPeriod)), oloParametros.Decimales) + valorFlujo
        valor = capital5 / (1 + tasa) ^ (daysC4 / 360)

        Return valor
    End Function


    ''' <summary>
    ''' Reads FECHA, CUENTAORDEN, PROYECTO and CUOTAS from a RESPUESTA parameter document and
    ''' returns an ERROR/DESCRIPCION document, codes 1 to 4, for the first one missing. TASA is read
    ''' only when the rate lookup is not numeric, and a missing TASA then throws. The result holds
    ''' the value at the calculation date, the interest since the last elapsed due date, the
    ''' client's outstanding capital and the spread difference.
    ''' </summary>
    Public Function getDistribucionValorAlDia(ByVal xmlParametros As XmlDocument) As XmlDocument

        Dim periodoActual As Integer = 0
        Dim capitalCliente As Double = 0
        Dim cuotaHastaAjuste As Integer
        Dim cuotas As Integer
        Dim fechacalculo, fechaAjusteVenta, fechaVencimientoAnterior As Date
        Dim interesCliente, interesVentaTotal As Double
        Dim capital4 As Decimal
        Dim ValorVentaContinua As Decimal
        Dim ValorVentaTotal As Decimal
        Dim valor2 As Double
        Dim capitalVendido As Decimal
        Dim saldoAjuste As Decimal
        Dim frn As New FRNLorrinix(gsIdLorrinix)
        Dim idCuentaOrden, proyecto, result, tasaAjuste As String
        Dim tasa As Decimal = 0.0
        Dim tasaTmp As Decimal


        Dim xmlRespuesta As New XmlDocument

        capitalVendido = 0
        ValorVentaContinua = 0
        saldoAjuste = 0
        ValorVentaTotal = 0

        If Not xmlParametros.SelectSingleNode("RESPUESTA/FECHA") Is Nothing Then
            fechacalculo = CDate(xmlParametros.SelectSingleNode("RESPUESTA/FECHA").InnerText)
        Else
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>FALTA FECHA DE CALCULO</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
        End If

        If Not xmlParametros.SelectSingleNode("RESPUESTA/CUENTAORDEN") Is Nothing Then
            idCuentaOrden = xmlParametros.SelectSingleNode("RESPUESTA/CUENTAORDEN").InnerText
        Else
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>FALTA CUENTA DE ORDEN</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
        End If

        If Not xmlParametros.SelectSingleNode("RESPUESTA/PROYECTO") Is Nothing Then
            proyecto = xmlParametros.SelectSingleNode("RESPUESTA/PROYECTO").InnerText
        Else
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>3</ERROR><DESCRIPCION>FALTA PROYECTO</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
        End If

        If Not xmlParametros.SelectSingleNode("RESPUESTA/CUOTAS") Is Nothing Then
            cuotas = CInt(xmlParametros.SelectSingleNode("RESPUESTA/CUOTAS").InnerText)
        Else
            xmlRespuesta.LoadXml("<RESPUESTA><ERROR>4</ERROR><DESCRIPCION>FALTA CUOTAS VENDIDAS</DESCRIPCION></RESPUESTA>")
            Return xmlRespuesta
        End If


        'Sacar informacion basica 

        'Capital del pagado inicial 
        Dim TablaAmortizacionInicial As New XmlDocument
        TablaAmortizacionInicial = getAmortizacionInicial()
        gxVenta = frn.get_VentaPrestamo(IdPrestamo, proyecto)

        tasaAjuste = frn.getDTFTasaUltimoAjuste(fechacalculo, IdPrestamo, idCuentaOrden, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("TDocF").Value, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("NDoc").Value)
        ' Plazo is the class field as left by an earlier load; the valorAldia call below refreshes
        ' it from this sale. Starting from Plazo - cuotas treats the installments before the sold
        ' ones as already elapsed.
        periodoActual = Plazo - cuotas
        ' A non-numeric adjustment rate falls back to the caller's TASA.
        If Not IsNumeric(tasaAjuste) Then
            tasa = CDec(xmlParametros.SelectSingleNode("RESPUESTA/TASA").InnerText)
        Else
            tasa = CDec(tasaAjuste)
        End If

        ' The literal 0 passed for the ByRef cuota means the installment number valorAldia returns
        ' is discarded.
        valor2 = valorAldia(fechacalculo, tasa, 0, proyecto)
        fechaAjusteVenta = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FCompra").Value)

        ' Counts installments due on or before fechacalculo, stopping at the first later one, and
        ' keeps the last such due date; when none is due, fechaAjusteVenta stays at the purchase
        ' date FCompra. Example: Plazo 24 with 12 sold starts at 12, and two due installments make
        ' it 14.
        For Each xCuota As XmlNode In gxVenta.SelectNodes("RESPUESTA/VXF/VND")
            If fechacalculo >= CDate(xCuota.Attributes.GetNamedItem("FechaVencimiento").Value) Then
                periodoActual = periodoActual + 1
                fechaAjusteVenta = CDate(xCuota.Attributes.GetNamedItem("FechaVencimiento").Value)
            Else
                Exit For
            End If

        Next

        ' Client capital is the amortization balance after periodoActual; when no period has
        ' elapsed, or the table has no such row, it falls back to CapitalInicial.
        If periodoActual <= 0 Then
            capitalCliente = CapitalInicial
        Else

            If Not TablaAmortizacionInicial.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & periodoActual & "']") Is Nothing Then
                capitalCliente = CDbl(TablaAmortizacionInicial.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & periodoActual & "']").Attributes.GetNamedItem("Saldo").Value)
            Else
                capitalCliente = CapitalInicial
            End If
        End If

        cuotaHastaAjuste = (Plazo - cuotas)
        'Consulto la tabla de ajustes en la cuota siguiente a la del ajuste
        Dim doc1 As New XmlDocument
        doc1 = frn.Venta_getAjuste(IdPrestamo, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("TDocF").Value, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("NDoc").Value)
        Dim fechaAjuste As Date
        ' Balance at the point of sale: CapitalInicial when every installment was sold, otherwise
        ' the amortization row of the last unsold installment, which must exist or this line
        ' throws.
        If cuotaHastaAjuste = 0 Then
            saldoAjuste = CapitalInicial
        Else
            saldoAjuste = CDbl(TablaAmortizacionInicial.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & cuotaHastaAjuste & "']").Attributes.GetNamedItem("Saldo").Value)

        End If

        ' capitalVendido starts as the negotiated value above that balance; ValorVentaTotal starts
        ' at the full negotiated value and is reduced per installment below.
        capitalVendido = CDec(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("ValorNegociacion").Value - saldoAjuste)
        ValorVentaTotal = CDbl(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("ValorNegociacion").Value)

        ' Walks the sold installments in order, tracking the gap between the remaining sold value
        ' and the amortization balance. An adjustment recorded for an installment is added only
        ' when its date differs from the previous installment's due date; for the first
        ' installment, that comparison is against the default Date.
        For Each xventa As XmlNode In gxVenta.SelectNodes("RESPUESTA/VXF/VND")
            cuotaHastaAjuste = 0

            cuotaHastaAjuste = CInt(xventa.Attributes.GetNamedItem("Cuota").Value)

            'Consulto la tabla de ajustes en la cuota siguiente a la del ajuste
            If Not doc1.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & cuotaHastaAjuste & "']") Is Nothing AndAlso Not Format(CDate(doc1.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & cuotaHastaAjuste & "']").Attributes.GetNamedItem("Fecha").Value), "yyyy/MM/dd") = Format(fechaVencimientoAnterior, "yyyy/MM/dd") Then
                capitalVendido += CDec(doc1.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & cuotaHastaAjuste & "']").Attributes.GetNamedItem("VActual").Value) - CDec(doc1.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & cuotaHastaAjuste & "']").Attributes.GetNamedItem("VAnterior").Value)
                fechaAjuste = CDate(doc1.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & cuotaHastaAjuste & "']").Attributes.GetNamedItem("Fecha").Value)
            End If

            fechaVencimientoAnterior = CDate(xventa.Attributes.GetNamedItem("FechaVencimiento").Value)
            saldoAjuste = 0

            ' Each sold installment must have a row in the initial amortization table, or this
            ' line throws.
            saldoAjuste = CDbl(TablaAmortizacionInicial.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & cuotaHastaAjuste & "']").Attributes.GetNamedItem("Saldo").Value)

            ' Example: ValorVentaTotal 10000 less CapitalAlVencimiento 400 is 9600; with a balance
            ' of 9150 the gap is 450, and a previous gap of 500 adds 50 to capital4 if this
            ' installment is due after fechacalculo.
            ValorVentaTotal -= CDbl(xventa.Attributes.GetNamedItem("CapitalAlVencimiento").Value)

            ValorVentaContinua = (ValorVentaTotal - saldoAjuste)

            If fechacalculo < CDate(xventa.Attributes.GetNamedItem("FechaVencimiento").Value) Then
                capital4 += (capitalVendido - ValorVentaContinua)
            End If

            ' The current gap becomes the base for the next installment, whether or not it was
            ' counted.
            capitalVendido = ValorVentaContinua

        Next

        tasaAjuste = String.Empty

        ' The rate in force at the last elapsed due date decides how the interest since then is
        ' split.
        tasaAjuste = frn.getDTFTasaUltimoAjuste(fechaAjusteVenta, IdPrestamo, idCuentaOrden, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("TDocF").Value, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("NDoc").Value)

        ' Without a numeric rate there, interest is the change in valorAldia from fechaAjusteVenta
        ' at TASA to fechacalculo at the current rate.
        If Not IsNumeric(tasaAjuste) Then
            tasaTmp = CDec(xmlParametros.SelectSingleNode("RESPUESTA/TASA").InnerText)
            interesVentaTotal = valorAldia(fechacalculo, tasa, 0, proyecto) - valorAldia(fechaAjusteVenta, tasaTmp, 0, proyecto)

        Else
            tasaTmp = CDec(tasaAjuste)

            ' When the rate changed, interest accrues in two parts: at the old rate from
            ' fechaAjusteVenta to the adjustment date, then at the current rate from the day after
            ' the adjustment to the day after fechacalculo. fechaAjuste comes from the last
            ' adjustment matched in the loop above, and each valorAldia call reloads gxVenta.
            If tasaTmp <> tasa Then
                interesVentaTotal = valorAldia(fechaAjuste, tasaTmp, 0, proyecto) - valorAldia(fechaAjusteVenta, tasaTmp, 0, proyecto)
                fechaAjuste = fechaAjuste.AddDays(1)

                interesCliente = valorAldia(fechacalculo.AddDays(1), tasa, 0, proyecto) - valorAldia(fechaAjuste, tasa, 0, proyecto)
                interesVentaTotal += interesCliente
            Else
                interesVentaTotal = valorAldia(fechacalculo, tasa, 0, proyecto) - valorAldia(fechaAjusteVenta, tasaTmp, 0, proyecto)
            End If
        End If

        ' Numbers are joined through implicit string conversion, so their formatting follows the
        ' current culture.
        result = "<RESPUESTA>"
        'Valor al dia
        result += "<VALORDIA>" & valor2 & "</VALORDIA>"
        'Interes de lo que debe la cuenta
        result += "<INTERES>" & interesVentaTotal & "</INTERES>"
        result += "<CAPITALCLIENTE>" & capitalCliente & "</CAPITALCLIENTE>"
        'Diferencia de spread en lo vendido y el periodo actual
        result += "<DEVSPREAD>" & capital4 & "</DEVSPREAD>"

        result += "</RESPUESTA>"
        xmlRespuesta.LoadXml(result)
        Return xmlRespuesta
    End Function

    ''' <summary>
    ''' Returns the last due date on or before fecha, or FCompra when there is none; the loop stops
    ''' at the first later date, so installments must be in date order. No return type is declared,
    ''' so the Date comes back as Object, and gxVenta is reloaded as a side effect.
    ''' </summary>
    Public Function getFechaReal(ByVal fecha As Date, ByVal proyecto As String)
        Dim frn As New FRNLorrinix(gsIdLorrinix)

        gxVenta = frn.get_VentaPrestamo(IdPrestamo, proyecto)

        Dim fechaRes As Date
        fechaRes = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FCompra").Value)
        For Each xventa As XmlNode In gxVenta.SelectNodes("RESPUESTA/VXF/VND")
            If CDate(xventa.Attributes.GetNamedItem("FechaVencimiento").Value) <= fecha Then
                fechaRes = CDate(xventa.Attributes.GetNamedItem("FechaVencimiento").Value)
            Else
                Exit For
            End If
        Next
        Return fechaRes
    End Function

    ''' <summary>
    ''' Counts whole months from fInicial to fFinal into periodos; fInicial is ByRef but never
    ''' written.
    ''' </summary>
    Public Sub getPeriodos(ByRef fInicial As Date, ByVal fFinal As Date, ByRef periodos As Integer)
        Dim fecTmp As Date
        ' The first day of the month after fFinal, built as a year/month/01 string and parsed with
        ' CDate, minus one day gives the last day of fFinal's month.
        fecTmp = fFinal.AddMonths(1)
        Dim fecIniTmpS As String
        fecIniTmpS = fecTmp.Year
        fecIniTmpS = fecIniTmpS & "/" & fecTmp.Month
        fecIniTmpS = fecIniTmpS & "/01"
        Dim ultimoDiaMes As Date
        ultimoDiaMes = CDate(fecIniTmpS).AddDays(-1)

        ' Raw month difference, ignoring the day of the month.
        periodos = CInt(fFinal.Year - fInicial.Year) * 12 + (fFinal.Month - fInicial.Month)

        ' A partial final month is dropped when fFinal's day is before fInicial's, unless fFinal
        ' is the last day of its month, which counts as a full month. Example: from the 15th to
        ' the 10th three months later gives 2; from the 31st to the 30th of a 30-day month three
        ' months later stays 3.
        If fFinal.Day < fInicial.Day And ultimoDiaMes.Day <> fFinal.Day Then
            periodos = periodos - 1
        End If

        ' When fFinal is before fInicial, the negative count is clamped to zero.
        If periodos < 0 Then
            periodos = 0
        End If
    End Sub

#End Region

End Class
