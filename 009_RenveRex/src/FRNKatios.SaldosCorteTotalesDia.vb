' Computes the payoff and cut-off balances of one loan at a given cut date and returns them as a
' single SALDOSCORTE XML element whose attributes are rounded amounts. The method reads header
' balances and pending installments from the loan document, payment rules from the product-by-fund
' configuration, and optional switches from the flags and parameters XML strings. It picks one of
' three paths by where the cut date falls against the loan start: before it, within the first
' month, or later. Only the later path walks the installments to collect the current installment,
' overdue amounts and arrears charges, and accrues interest from the last collected due date.
' Shared totals then add guarantee, refund, complementary-service and collection charges and apply
' any credit balance. With Option Strict Off, many XML text values become numbers and booleans by
' implicit conversion, so malformed text raises a cast exception.
Option Strict Off

Imports System.Xml
Imports System.Math


Imports ElraZo
Imports PrisaDex

Imports System.Data.SqlClient


Imports System.Web.Services
Imports System.Management

Partial Public Class FRNKatios


#Region "PLANES"

#Region "SALDOS"

#Region "SALDOS DE CORTE"

    ''' <summary>
    ''' sParametros is loaded as XML with no guard, so it must have a root element. The loan
    ''' document must contain ENCABEZADO/SALDOS/SaldoAFavor, ENCABEZADO/Intereses and CUOTAAPAGAR.
    ''' The product row must carry PagoTotal, Pagos with a MTAMORA rule, and xAPLPago, plus
    ''' PagoCuota on the later path; otherwise a NullReferenceException or XmlException follows.
    ''' When oCmdEjecutar is given, it is also passed to the concept-charge, product and usury
    ''' lookups.
    ''' </summary>
    Private Function saldosCorteTotalesDia(ByVal xDocPrestamo As XmlDocument, ByVal FechaCorte As Date, ByVal oPrestamo As PRSTSM, Optional ByVal xAmortizacion As XmlDocument = Nothing, Optional ByVal sParametros As String = "", Optional ByVal sFlags As String = "", Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing) As String
        Dim s As String = String.Empty

        Dim xCargoPrestamo As XmlDocument = Nothing

        Dim dblSCap As Double = 0
        ' Variable del total de las cuotas en mora
        Dim dblPMcap As Double = 0
        Dim dblSCap3 As Double = 0
        ' Variable del valor de la cuota del mes
        Dim dblNCXCxCpt As Double = 0
        ' Variable de los otros conceptos
        Dim dblValorDevolucionAval As Double = 0
        ' Variable de la CXC acumulada
        Dim cxcAcumulado As Double = 0
        ' Variable del valor del seguro
        Dim valorSerguro As Double = 0

        'Variable tasa de moratorio por defecto
        Dim dblMoraDefecto As Double = 0.1
        'Variable interes Moratorio 5.93%
        Dim dblInteresMora As Double = 0.0593
        'Variable valor Aval mora
        Dim dblValorAvalMora As Double = 0.0232

        Dim dblImT As Double = 0
        Dim dblIst As Double = 0

        ' All six switches start True. Only a character F at the matching position of the
        ' PARAMETROS attribute turns one off.
        Dim bReversion As Boolean = True
        Dim bPMint As Boolean = True
        Dim bPMseg As Boolean = True
        Dim bPMAval As Boolean = True
        Dim bPMAp As Boolean = True
        Dim bPMcap As Boolean = True

        Dim xDocFlags As XmlDocument = New XmlDocument

        ' Variable para controlar el Aval
        Dim tAval As Decimal = 0

        'Variable Devolucion Aval
        Dim valorDevolucionAvalT As Decimal = 0

        ' Variable scomplementarios
        Dim dblSComplementarios As Decimal = 0

        'Variable gcobranza
        Dim dblGcobranza As Decimal = 0

        ' Involucrar el calculo de la tasa de intes corriente final cuando es financiero.
        Dim tFinalInt As String = ""

        'Variable capital de corte exacto.
        Dim dlbSaldoCapitalCortEx As Decimal = -1

        ' Se agrega la forma del producto que se va a utilizar
        Dim valoresConfiguracionPrestamo As String = getConfiguracionCalculoFinanciero()

        ' VAriable para el manejo del plan al dia
        Dim dtFechaCorte As Date
        ' Holds the due date of the last collected installment, or a fallback date. It is passed
        ' to calcularUsura when the INTFINAL rule asks for a usury-based rate.
        Dim fechaCortePeriodoCapital As Date
        ' Start date for accruing the final interest. If it keeps the default Date value, no
        ' interest accrues on the later path.
        Dim dblFEFIdentificacion As Date

        ' Flags are parsed only when supplied. An empty XmlDocument has an empty OuterXml, which
        ' is how the flag check below knows none were given.
        If sFlags <> "" Then
            xDocFlags.LoadXml(sFlags)
        End If

        ' Consultar los calculos si se consulta el docuemntoe electronicamente
        If oCmdEjecutar IsNot Nothing Then
            ' Concept charges are fetched only when a command is supplied, so without one the
            ' accumulated concept total stays 0.
            xCargoPrestamo = Me.get_VConceptosPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar)
        End If


        Dim dblCXC_AV As Decimal = 0
        Dim dblCXC_ST As Decimal = 0


        ' Sums the TOTAL attribute of every CONCEPTOSXFONDO row. That total later has ISTOTAL
        ' removed and is added to the accumulated CXC.
        If Not xCargoPrestamo Is Nothing Then
            If Not xCargoPrestamo.DocumentElement Is Nothing Then
                For Each xNodo As XmlNode In xCargoPrestamo.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                    dblCXC_AV += CDec(xNodo.Attributes("SC").Value)
                    dblCXC_ST += CDec(xNodo.Attributes("TOTAL").Value)
                Next
            End If
        End If

        Dim cnProductosxFondo As XmlDocument

        ' A product document already attached to the loan takes precedence over a fresh lookup.
        If oPrestamo.XProductoO Is Nothing Then
            cnProductosxFondo = empresa_DProductosxFondoTrx(oPrestamo.Producto, oCmdEjecutar)
        Else
            cnProductosxFondo = oPrestamo.XProductoO
        End If

        Dim xDocProductoPagoTotal As XmlDocument = New XmlDocument
        Dim xProductosXFondo As XmlDocument = New XmlDocument

        ' Variable de validación del aval
        Dim bValoravaldevULT As Boolean = False

        ' The same preference applies here, but the fallback uses the lookup that takes no
        ' command. This document later supplies PagoTotal, PagoCuota and xAPLPago.
        If oPrestamo.XProductoO IsNot Nothing Then
            xProductosXFondo = oPrestamo.XProductoO
        Else
            xProductosXFondo = empresa_DProductosxFondo(oPrestamo.Producto)
        End If

        Dim colCargos As New Dictionary(Of String, Decimal)()

        ' Procesar tdos los cargos 
        Dim xNodoProducto As XmlNode = xProductosXFondo.SelectSingleNode("/RESPUESTA/row")
        ' PagoTotal holds PTOTAL rules keyed by NOMBRE. Each rule is honoured only when its ACTIVO
        ' attribute converts to True.
        xDocProductoPagoTotal.LoadXml(xNodoProducto.Attributes("PagoTotal").InnerText)


        ' When INTFINAL is active and has a VALOR, that text (for example @TASAMAXIMA or
        ' @TASAORIGINACION) later selects how the final interest rate is chosen.
        If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']") IsNot Nothing Then
            If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']").Attributes("ACTIVO").Value = True AndAlso xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']").Attributes("VALOR") IsNot Nothing Then
                tFinalInt = xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']").Attributes("VALOR").Value
            End If
        End If

        ' Verifica si existe el flag de Aval al ciento por ciento
        If xDocFlags.OuterXml.Trim <> "" Then
            ' A DEVOLUCIONAVAL flag of TIPO TOTAL with an APLICA attribute enables both the full
            ' guarantee charge and the guarantee refund below.
            If xDocFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='DEVOLUCIONAVAL' and  @TIPO='TOTAL']") IsNot Nothing Then
                If xDocFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='DEVOLUCIONAVAL' and  @TIPO='TOTAL']").Attributes("APLICA") IsNot Nothing Then
                    bValoravaldevULT = xDocFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='DEVOLUCIONAVAL' and  @TIPO='TOTAL']").Attributes("APLICA").Value
                End If
            End If
        End If

        ' Se verifica si existe en el documento del prducto el valor del aval
        If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='AVAL']") IsNot Nothing Then
            ' AndAlso binds tighter than Or, so this reads as (rule active AndAlso loan configured
            ' for AVAL) Or flag set. The flag alone therefore forces the charge.
            If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='AVAL']").Attributes("ACTIVO").Value AndAlso oPrestamo.getValorConfiguracion("AVAL") Or bValoravaldevULT Then
                ' The guarantee is a fixed 2.32% of initial capital: 1,000,000 gives 23,200. The
                ' installments' aval already counted is subtracted once the loop has counted them.
                tAval = dblValorAvalMora * oPrestamo.CapitalInicial
            End If
        End If

        If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='DEVOLUCIONAVAL']") IsNot Nothing Then
            ' The refund needs both the active product rule and the flag; And evaluates both
            ' operands.
            If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='DEVOLUCIONAVAL']").Attributes("ACTIVO").Value = True And bValoravaldevULT Then

                ' Whole 30-day periods since the due date after the paid installments. With a
                ' start of Jan 15 and Cpagadas 3, counting begins Apr 15; a cut on Jun 15 gives 61
                ' days, and Fix(61/30) yields 2.
                Dim iMesesTranscurridos As Integer = CInt(Fix(Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, DateAdd("m", oPrestamo.PRSTMSSALDOS.Cpagadas, oPrestamo.FechaInicial), FechaCorte, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / 30))

                ' Conseguir el objeto donde esta el cargo 
                Dim prtCargo = oPrestamo.PrestamosCargos.Find(Function(p) p.Attributes = "AVAL")

                If prtCargo IsNot Nothing Then
                    ' The refund is the AVAL charge per term times the terms still ahead. Valor
                    ' 1,200,000, Plazo 12, Cpagadas 3 and iMesesTranscurridos 2 give 100,000 × 7 = 700,000.
                    valorDevolucionAvalT = (prtCargo.Valor / oPrestamo.Plazo) * (oPrestamo.Plazo - oPrestamo.PRSTMSSALDOS.Cpagadas - iMesesTranscurridos)
                End If

            End If
        End If

        ' se carga e document con los parametros
        Dim xDocParametros As XmlDocument = New XmlDocument


        ' Root-level ATRIBUTO elements carry PARAMETROS (a positional switch string) and PGTO
        ' (payoff mode).
        xDocParametros.LoadXml(sParametros)

        If xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PARAMETROS']") IsNot Nothing Then
            Dim sParaDOC As String = xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PARAMETROS']").InnerText
            Dim cSwitchParametro As Integer = 1
            ' Each character position is one switch: 1 CXC, 2 insurance, 3 interest, 4 arrears
            ' breakdown, 5 aporte, 6 reversion. For example, TTFTTT drops only interest.
            ' Characters beyond the sixth are ignored, and a short string leaves the remaining
            ' switches True.
            For Each c As String In sParaDOC.ToCharArray()
                Select Case cSwitchParametro
                    Case 1
                        If c.Trim = "F" Then
                            bPMcap = False
                        End If
                    Case 2
                        If c.Trim = "F" Then
                            bPMseg = False
                        End If
                    Case 3
                        If c.Trim = "F" Then
                            bPMint = False
                        End If
                    Case 4
                        If c.Trim = "F" Then
                            bPMAval = False
                        End If
                    Case 5
                        If c.Trim = "F" Then
                            bPMAp = False
                        End If
                    Case 6
                        If c.Trim = "F" Then
                            bReversion = False
                        End If
                End Select
                cSwitchParametro = cSwitchParametro + 1

            Next
        End If

        'ESTABLECER SI CONSIDERA INTERESES O SEGUROS
        If xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/IMTOTAL") IsNot Nothing Then
            ' InnerText converts implicitly to Double, so these header nodes must hold numeric
            ' text when present.
            dblImT = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/IMTOTAL").InnerText
        End If
        If xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/ISTOTAL") IsNot Nothing Then
            dblIst = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/ISTOTAL").InnerText
        End If
        If xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoCapital") IsNot Nothing Then
            ' SaldoCapital is the starting capital on the later path. Both earlier paths replace
            ' it with the initial capital.
            dblSCap = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoCapital").InnerText
        End If
        If xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SCActual") IsNot Nothing Then
            dblSCap3 = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SCActual").InnerText
        End If

        Dim dblValorCapital As Decimal = 0
        Dim dblValorPeriIns As Decimal = 0
        Dim dblValorPeriAporte As Decimal = 0
        Dim dblValorPeriSeg As Decimal = 0

        Dim diasMora As Integer = 0

        Dim dblValorPeriAval As Decimal = 0
        Dim dblValorAVal As Decimal = 0
        Dim dblValorMoraSeg As Decimal = 0
        Dim dblValorMoraCapital As Decimal = 0

        Dim dblvalorPeriodosVencido As Decimal = 0
        Dim dblvalorPeriodosDevolucionAval As Decimal = 0
        Dim dblSeguros As Decimal = 0
        Dim dblValorMoraAporte As Decimal = 0

        Dim bEntroCuotaActual As Boolean = False

        Dim dblValorCXC_C As Decimal = 0

        ' se quita el saldo a favor
        Dim dblSaldoAFavor As Double = -CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoAFavor").InnerText)

        ' Set when at least one installment is collected from CUOTAAPAGAR. It decides whether the
        ' previous installment from the amortization is consulted instead.
        Dim bBaja As Boolean = False
        Dim bEntroCuotaAnterior As Boolean = False
        Dim bAval As Boolean = False
        Dim bpgto As Boolean = False

        ' In PGTO mode the normal interest accrual is skipped and a separate payoff interest,
        ' reported as InteresTotal, is added later.
        If xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") IsNot Nothing Then
            bpgto = CBool(xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText)
        End If

        ' ISTOTAL is removed from the concept total because it is added back separately wherever
        ' CXC is totalled.
        dblCXC_ST = dblCXC_ST - dblIst

        'TRABAJAR CON EL NUEVO CALCULO DE INTERESES
        Dim xProductoCalculo As New XmlDocument
        ' Pagos holds Regla elements. MTAMORA decides whether capital arrears belong to the
        ' installment itself or to the accumulated CXC.
        xProductoCalculo.LoadXml(cnProductosxFondo.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)

        ' Tipo de calculo de la mora
        Dim sTipoMora As String = xProductoCalculo.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value

        Dim dblPagoTotalAbonosMasivos As Decimal = 0
        ' Starts at the paid count and grows by each collected installment that is not the current
        ' one. It scales how much of the guarantee is already covered.
        Dim cpagadasCons As Integer = oPrestamo.PRSTMSSALDOS.Cpagadas
        Dim dblValorCargoAval As Decimal = 0

        ' Tasa de interes del prestamo
        Dim dblTasaInteres As Decimal = CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/Intereses").InnerText)

        Dim dblValorSubtotal As Double = 0

        ' SAldo corriente puede llevar un calculo para
        Dim SaldoCorriente As Double = 0

        Dim valInteres As Decimal = 0

        ' Objeto para calcular los dias entre fechas
        Dim objKTSDays360 As New PrisaDex.Days360


        ' First path: the cut falls within the first month from the start date. Capital is the
        ' full initial capital, there are no arrears, and interest runs from the start date.
        If FechaCorte < oPrestamo.FechaInicial.AddMonths(1) AndAlso FechaCorte >= oPrestamo.FechaInicial Then

            'Buscar el saldo capital para un saldo capital de corte

            dblSCap = oPrestamo.CapitalInicial
            dblPagoTotalAbonosMasivos = 0

            cxcAcumulado = 0
            dblImT = 0
            dblIst = 0
            dblNCXCxCpt = 0
            dblPMcap = 0

            ' Se inicializa el calculo CXC objet de buscar los datos
            dblNCXCxCpt = 0

            ' Se realiza el calculo para saber si se toma el interes corriente como financiero o lineal.
            Select Case valoresConfiguracionPrestamo.Trim().ToUpper
                Case "LINEAL"

                    ' DateDiff runs from the cut date back to the start date, so it is negative
                    ' and the factor -1 makes it positive. With capital 1,000,000, a rate of 2 and
                    ' 15 days, the result is 1,000,000 × 0.02 / 30 × 15 = 10,000.
                    valInteres = Math.Round((dblSCap - dblPagoTotalAbonosMasivos) * (dblTasaInteres / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, oPrestamo.FechaInicial, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) * -1, 0)

                Case "FINANCIERO"
                    ' Tasa de interes financiero
                    Dim tInt As Double = ((dblTasaInteres / 100) + 1) ^ 12 - 1

                    ' The monthly rate is compounded into an effective annual rate and grown over
                    ' the 360-day year fraction. With a rate of 2 and Days360 returning 30,
                    ' 1.268242^(1/12) gives 1,020,000, so the interest is 20,000.
                    valInteres = Math.Round(FV(tInt, (objKTSDays360.Days360(oPrestamo.FechaInicial, FechaCorte) / 360), 0, -(dblSCap - dblPagoTotalAbonosMasivos), DueDate.EndOfPeriod) - (dblSCap - dblPagoTotalAbonosMasivos), 0)

                Case Else

                    valInteres = Math.Round((dblSCap - dblPagoTotalAbonosMasivos) * (dblTasaInteres / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, oPrestamo.FechaInicial, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) * -1, 0)
            End Select


            ' Se calcula el seguro que tiene el prestamo para generar el primer mes.
            valorSerguro = oPrestamo.getCargo("SEGURO")

        ElseIf FechaCorte < oPrestamo.FechaInicial Then
            ' Second path: the cut precedes the start, so only the initial capital is owed, with
            ' no interest or insurance.
            dblSCap = oPrestamo.CapitalInicial
            dblPagoTotalAbonosMasivos = 0

            cxcAcumulado = 0
            dblImT = 0
            dblIst = 0
            dblNCXCxCpt = 0
            dblPMcap = 0

            ' Se inicializa el calculo CXC objet de buscar los datos
            dblNCXCxCpt = 0

            valInteres = 0

            valorSerguro = 0
        Else

            ' Third path. These names are the concepts read as fixed attributes of each
            ' installment; other non-current concepts are looked up by name.
            Dim cnConcepto As String = "Capital,Interes,Aporte,Aval,Seguro"
            Dim primerCalculoRealizado As Boolean = True
            Dim dblvalorminimPagoTotal As Decimal = 0


            ' Consultar los calculos si se consulta el docuemntoe electronicamente
            xNodoProducto = xProductosXFondo.SelectSingleNode("/RESPUESTA/row")
            ' This overwrites xDocProductoPagoTotal with the PagoCuota rules used by the
            ' installment loop. PagoTotal is reloaded after the branches.
            xDocProductoPagoTotal.LoadXml(xNodoProducto.Attributes("PagoCuota").InnerText)


            ' Consultar los valores para el pago minimo
            Dim xDocProducto As XmlDocument = New XmlDocument

            If xNodoProducto IsNot Nothing Then
                xDocProducto = New XmlDocument
                ' xAPLPago supplies VMINIMO, the smallest installment total that counts as owed.
                xDocProducto.LoadXml(xNodoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If

            If xDocProducto.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then
                dblvalorminimPagoTotal = CDec(xDocProducto.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value)
            End If


            ' Installment attributes hold text and are read by name. Capital, Interes, CuotaTotal,
            ' FechaVencimiento, NoCuota and ValorMoraC must exist on each collected installment.
            If xDocPrestamo.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then

                For Each xNoRes As XmlNode In xDocPrestamo.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes

                    ' Formatting and reparsing drops any time part, so day counts use whole days.
                    dtFechaCorte = CDate(Format(FechaCorte, "yyyy/MM/dd"))

                    ' AndAlso binds tighter than Or. An installment is collected if it is due by
                    ' the cut, or if it falls due in the cut's month and year, even later in that
                    ' month.
                    If CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value) <= FechaCorte Or
                        dtFechaCorte.Month = CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value).Month AndAlso
                        dtFechaCorte.Year = CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value).Year Then

                        ' Installments below the minimum total are skipped entirely and add
                        ' nothing to any sum.
                        If CDec(xNoRes.Attributes.GetNamedItem("CuotaTotal").Value) >= dblvalorminimPagoTotal Then
                            ' Verificar que no sea la cuota actual
                            If CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value) <> oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas) Then
                                ' Only installments other than the one due at start plus Cpagadas
                                ' months are counted as extra paid periods.
                                cpagadasCons += 1
                            End If

                            ' The mora values added here were set by the previously collected
                            ' installment. Each installment's capital and insurance arrears
                            ' therefore reach CXC when the next one is processed.
                            cxcAcumulado = cxcAcumulado + dblValorMoraCapital + dblValorMoraSeg

                            dblValorCapital = CDbl(xNoRes.Attributes.GetNamedItem("Capital").Value)

                            dblvalorPeriodosVencido += CDbl(xNoRes.Attributes.GetNamedItem("Capital").Value)

                            dblValorCXC_C += dblValorCapital

                            If bReversion Then
                                ' Keeps the capital of the last collected installment, reported as
                                ' SaldoCapitalCuotaMes when reversion is on.
                                dlbSaldoCapitalCortEx = dblValorCapital
                            End If

                            dblValorPeriIns = CDbl(xNoRes.Attributes.GetNamedItem("Interes").Value)

                            ' Se verifica si la cuota tiene el valor de usura
                            If xNoRes.Attributes.GetNamedItem("BUsura") IsNot Nothing Then
                                ' A BUsura amount is taken off the period interest.
                                dblValorPeriIns -= CDbl(xNoRes.Attributes.GetNamedItem("BUsura").Value)
                            End If


                            ' Se agrega la asignacion del numero de dias de mora
                            If Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value), dtFechaCorte, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > diasMora Then
                                ' Keeps the largest number of days past due among collected
                                ' installments. Installments due later in the cut month give
                                ' negative counts, which never raise it above 0.
                                diasMora = Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value), dtFechaCorte, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                            End If


                            ' Ends as the last collected due date.
                            fechaCortePeriodoCapital = CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value)

                            ' Despite the name, this accumulates interest net of BUsura across
                            ' collected installments and is reported as ValorMoraIntereses.
                            dblvalorPeriodosDevolucionAval += CDbl(xNoRes.Attributes.GetNamedItem("Interes").Value)

                            If xNoRes.Attributes.GetNamedItem("BUsura") IsNot Nothing Then
                                dblvalorPeriodosDevolucionAval -= CDbl(xNoRes.Attributes.GetNamedItem("BUsura").Value)
                            End If


                            If xNoRes.Attributes.GetNamedItem("Aporte") IsNot Nothing Then
                                dblValorPeriAporte = CDbl(xNoRes.Attributes.GetNamedItem("Aporte").Value)
                                ' Calculo del aporte
                                dblValorMoraAporte = dblValorMoraAporte + CDbl(xNoRes.Attributes.GetNamedItem("Aporte").Value)

                            End If


                            If xNoRes.Attributes.GetNamedItem("Aval") IsNot Nothing Then
                                dblValorPeriAval = CDbl(xNoRes.Attributes.GetNamedItem("Aval").Value)
                                dblValorAVal = dblValorAVal + CDbl(xNoRes.Attributes.GetNamedItem("Aval").Value)


                                If xNoRes.Attributes.GetNamedItem("ValorMoraAV") IsNot Nothing Then
                                    ' Guarantee arrears go straight into the accumulated CXC.
                                    cxcAcumulado += CDec(xNoRes.Attributes.GetNamedItem("ValorMoraAV").Value)
                                End If

                            End If

                            If xNoRes.Attributes.GetNamedItem("Seguro") IsNot Nothing Then
                                dblValorPeriSeg = CDbl(xNoRes.Attributes.GetNamedItem("Seguro").Value)
                                dblSeguros = dblSeguros + CDbl(xNoRes.Attributes.GetNamedItem("Seguro").Value)
                            End If

                            If xNoRes.Attributes.GetNamedItem("ValorMoraS") IsNot Nothing Then
                                dblValorMoraSeg = CDbl(xNoRes.Attributes.GetNamedItem("ValorMoraS").Value)
                            End If

                            Dim valorMoraCxC As Decimal = 0


                            ' With MTAMORA 1, capital arrears become part of this installment's
                            ' amount. Otherwise they are held in dblValorMoraCapital until the
                            ' next iteration adds them to CXC.
                            Select Case sTipoMora
                                Case "1"
                                    dblValorMoraCapital = 0
                                    valorMoraCxC += CDbl(xNoRes.Attributes.GetNamedItem("ValorMoraC").Value)
                                Case Else
                                    dblValorMoraCapital = CDbl(xNoRes.Attributes.GetNamedItem("ValorMoraC").Value)
                            End Select

                            ' Capital counted here is taken off the outstanding capital everywhere
                            ' below. It is counted unless SCAK is nonzero and this is installment
                            ' number Cpagadas.
                            If (oPrestamo.PRSTMSSALDOS.SCAK = 0.0 OrElse oPrestamo.PRSTMSSALDOS.Cpagadas <> CDbl(xNoRes.Attributes.GetNamedItem("NoCuota").Value)) Then
                                dblPagoTotalAbonosMasivos += dblValorCapital
                            End If

                            ' PCUOTA rules with CORRIENTE 0 that are not fixed concepts are read
                            ' from installment attributes named after them.
                            For Each conceptoAdicional As XmlNode In xDocProductoPagoTotal.SelectNodes("PGCUOTA/PCUOTA[@CORRIENTE='0']")

                                If Not cnConcepto.Trim().ToUpper().Split(","c).Contains(conceptoAdicional.Attributes("NOMBRE").Value.Trim().ToUpper()) Then

                                    Dim columnaCapitalMora As String = conceptoAdicional.Attributes("NOMBRE").Value.Trim().ToUpper()

                                    Try
                                        Dim primerCaracterColumnaMora As Char = columnaCapitalMora.First()

                                        ' The attribute name is the rule name with only its first
                                        ' letter upper case; for example, GCOBRANZA is read as
                                        ' Gcobranza. Any failure, such as a missing attribute, is
                                        ' swallowed and that concept is skipped.
                                        columnaCapitalMora = primerCaracterColumnaMora.ToString().ToUpper() & columnaCapitalMora.Substring(1, columnaCapitalMora.Length - 1).ToLower().Trim()

                                        valorMoraCxC += CDbl(xNoRes.Attributes.GetNamedItem(columnaCapitalMora).Value)

                                        If xNoRes.Attributes.GetNamedItem("ValorMora" & conceptoAdicional.Attributes("SIGLA").Value.Trim()) IsNot Nothing Then
                                            cxcAcumulado += CDec(xNoRes.Attributes.GetNamedItem("ValorMora" & conceptoAdicional.Attributes("SIGLA").Value.Trim()).Value)
                                        End If

                                    Catch ex As Exception
                                        ' No hay nada
                                    End Try


                                End If

                            Next

                            ' Total of the latest collected installment. Only the last one
                            ' survives the loop and is reported as CuotaMes.
                            dblNCXCxCpt = dblValorCapital + dblValorPeriIns + dblValorPeriAporte + dblValorPeriSeg + dblValorPeriAval + valorMoraCxC


                            ' VErificar si el aval es diferente a cero

                            If dblValorPeriAval = 0 Then
                                bAval = False
                            Else
                                bAval = True
                            End If


                            ' Running total of every collected installment. Subtracting the last
                            ' installment's total leaves the arrears (SaldoMora).
                            dblPMcap += (dblValorCapital + dblValorPeriIns + dblValorPeriAporte + dblValorPeriSeg + dblValorPeriAval + valorMoraCxC)
                            valorSerguro = oPrestamo.getCargo("SEGURO")
                            ' Interest later accrues from the last collected due date.
                            dblFEFIdentificacion = CDate(xNoRes.Attributes.GetNamedItem("FechaVencimiento").Value)
                            bBaja = True

                        End If
                    End If
                Next

            Else

                ' With no pending installments, accrual starts one month before the next unpaid
                ' due date. With a start of Jan 15 and Cpagadas 3, that gives Mar 15.
                fechaCortePeriodoCapital = oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas - 1)
                valorSerguro = oPrestamo.getCargo("SEGURO")
                dblFEFIdentificacion = oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas - 1)
            End If

            ' Se verifica la cuota anterior
            Dim sMsgC As String
            Dim xMsgCA As XmlDocument = New XmlDocument
            Dim cAnterior As XmlNode

            sMsgC = "<CUOTAANTERIOR>"
            ' The fragment is wrapped in a root so it can be parsed. It is built even when no
            ' amortization is passed, though it is used only when one is.
            sMsgC += armarXMLPagoC(xAmortizacion, oPrestamo.PRSTMSSALDOS.Cpagadas, oPrestamo)
            sMsgC += "</CUOTAANTERIOR>"

            xMsgCA.LoadXml(sMsgC)
            cAnterior = xMsgCA.SelectSingleNode("CUOTAANTERIOR/Cuota")

            ' The previous installment is used only when no pending installment was collected and
            ' it is already due. Its values then set the accrual start, and they are kept out of
            ' the mora subtraction below.
            If bBaja = False And xAmortizacion IsNot Nothing Then

                If cAnterior IsNot Nothing Then

                    If CDate(cAnterior.Attributes.GetNamedItem("FechaVencimiento").Value) <= FechaCorte Then
                        dblValorCapital = CDbl(cAnterior.Attributes.GetNamedItem("Capital").Value)
                        dblValorPeriIns = CDbl(cAnterior.Attributes.GetNamedItem("Interes").Value)

                        If cAnterior.Attributes.GetNamedItem("Aporte") IsNot Nothing Then
                            dblValorPeriAporte = CDbl(cAnterior.Attributes.GetNamedItem("Aporte").Value)
                        End If

                        If cAnterior.Attributes.GetNamedItem("Seguro") IsNot Nothing Then
                            dblValorPeriSeg = CDbl(cAnterior.Attributes.GetNamedItem("Seguro").Value)
                        End If

                        If cAnterior.Attributes.GetNamedItem("Aval") IsNot Nothing Then
                            dblValorPeriAval = CDbl(cAnterior.Attributes.GetNamedItem("Aval").Value)
                        End If

                        If cAnterior.Attributes.GetNamedItem("ValorMoraS") IsNot Nothing Then
                            dblValorMoraSeg = CDbl(cAnterior.Attributes.GetNamedItem("ValorMoraS").Value)
                        End If


                        dblValorMoraCapital = CDbl(cAnterior.Attributes.GetNamedItem("ValorMoraC").Value)


                        ' Marks that the per-period values came from the previous installment, so
                        ' the breakdown totals are not reduced by them.
                        bEntroCuotaActual = True

                        valorSerguro = oPrestamo.getCargo("SEGURO")

                        dblFEFIdentificacion = CDate(cAnterior.Attributes.GetNamedItem("FechaVencimiento").Value)

                    End If
                End If
            End If

            ' Insurance falls back to the loan's SEGURO charge whenever nothing above set it.
            If valorSerguro = 0 Then
                valorSerguro = oPrestamo.getCargo("SEGURO")
            End If

            ' Adds the concept totals (already net of ISTOTAL) to CXC.
            cxcAcumulado += dblCXC_ST


            ' Interest accrues only with a start date, a positive outstanding capital, and outside
            ' payoff mode.
            If dblFEFIdentificacion <> Nothing AndAlso
                dblSCap - dblPagoTotalAbonosMasivos > 0 AndAlso
                Not bpgto Then

                Dim tasaInteresCorriente As Decimal = 0

                tasaInteresCorriente = oPrestamo.Interes

                ' Se verifica si existe el parametro de produccion.
                Select Case tFinalInt.Trim.ToUpper
                    ' @TASAMAXIMA uses the usury rate whenever calcularUsura returns something
                    ' other than -1, which signals no rate.
                    Case "@TASAMAXIMA"

                        Dim valTasaUsura As Decimal = oPrestamo.calcularUsura(xAmortizacion, fechaCortePeriodoCapital, oCmdEjecutar)

                        If valTasaUsura <> Decimal.MinusOne Then
                            tasaInteresCorriente = valTasaUsura
                        End If

                    Case "@TASAORIGINACION"
                        Dim valTasaUsura As Decimal = oPrestamo.calcularUsura(xAmortizacion, fechaCortePeriodoCapital, oCmdEjecutar)
                        ' @TASAORIGINACION keeps the loan's rate unless the usury rate is lower.
                        If (valTasaUsura < oPrestamo.Interes) AndAlso valTasaUsura <> Decimal.MinusOne Then
                            tasaInteresCorriente = valTasaUsura
                        End If
                End Select

                ' Se realiza el calculo para saber si se toma el interes corriente como financiero o lineal.
                Select Case valoresConfiguracionPrestamo.Trim().ToUpper
                    Case "LINEAL"

                        ' Same linear formula as the first path, but from the last due date and
                        ' with the rate chosen above. For example, 500,000 at 1.5 over 20 days
                        ' gives 5,000.
                        valInteres = Math.Round((dblSCap - dblPagoTotalAbonosMasivos) * (tasaInteresCorriente / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, dblFEFIdentificacion, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) * -1, 0)

                    Case "FINANCIERO"
                        ' Tasa de interes financiero
                        Dim tInt As Double = ((tasaInteresCorriente / 100) + 1) ^ 12 - 1

                        ' The FINANCIERO case also compounds the chosen rate, here from the last
                        ' due date to the cut.
                        valInteres = Math.Round(FV(tInt, (objKTSDays360.Days360(dblFEFIdentificacion, FechaCorte) / 360), 0, -(dblSCap - dblPagoTotalAbonosMasivos), DueDate.EndOfPeriod) - (dblSCap - dblPagoTotalAbonosMasivos), 0)

                    Case Else

                        valInteres = Math.Round((dblSCap - dblPagoTotalAbonosMasivos) * (tasaInteresCorriente / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, dblFEFIdentificacion, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) * -1, 0)

                End Select


            End If


        End If

        ' Consultar los calculos si se consulta el docuemntoe electronicamente
        xNodoProducto = xProductosXFondo.SelectSingleNode("/RESPUESTA/row")
        ' PagoTotal is reloaded because the later path replaced it with PagoCuota. The
        ' complementary-service and collection rules below read PagoTotal.
        xDocProductoPagoTotal.LoadXml(xNodoProducto.Attributes("PagoTotal").InnerText)


        If tAval <> 0 Then
            ' Removes the guarantee already billed in installments: the aval per installment from
            ' calcularCuotaE times cpagadasCons. For example, 23,200 − 1,000 × 5 = 18,200.
            tAval = tAval - (oPrestamo.calcularCuotaE("Aval", False, -1, -1) * cpagadasCons)
        End If

        ' Se realiza la validacion de la devolucion del aval.
        Dim fechaVCXM As Date

        fechaVCXM = CDate(Format(oPrestamo.FechaInicial, "yyyy/MM/dd"))
        Dim fechaCorteR As Date = CDate(Format(FechaCorte, "yyyy/MM/dd"))

        ' Month DateDiff counts calendar boundaries, ignoring days. With a start of Jan 20 and a
        ' cut of Mar 10, it gives 2, so fechaVCXM becomes Mar 20, after the cut.
        Dim dchangei As Integer = DateAndTime.DateDiff(DateInterval.Month, fechaVCXM, fechaCorteR, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        fechaVCXM = fechaVCXM.AddMonths(dchangei)

        Dim xProductoCalculo2 As XmlDocument

        xProductoCalculo2 = New XmlDocument

        If xNodoProducto IsNot Nothing Then
            xProductoCalculo2 = New XmlDocument
            xProductoCalculo2.LoadXml(xNodoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
        End If

        Dim valorMinimpPagoDEVAvaL As Decimal = 0


        If xProductoCalculo2.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then
            valorMinimpPagoDEVAvaL = CDec(xProductoCalculo2.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value)
        End If

        ' When the cut is on or before the monthly anniversary, a credit balance larger than the
        ' minimum is applied to the current installment. Interest and insurance are then zeroed
        ' even without a credit.
        If fechaCorteR <= fechaVCXM Then
            If dblNCXCxCpt > 0 AndAlso dblSaldoAFavor < 0 AndAlso Math.Abs(dblSaldoAFavor) > valorMinimpPagoDEVAvaL Then
                Dim sAlFDev As Decimal = dblSaldoAFavor
                ' A credit of −500,000 against an installment of 300,000 leaves −200,000 and
                ' clears both the installment and the arrears.
                If dblNCXCxCpt <= -sAlFDev Then
                    dblSaldoAFavor = dblSaldoAFavor + dblNCXCxCpt
                    dblNCXCxCpt = 0
                    dblPMcap = 0
                Else
                    dblSaldoAFavor = 0
                    dblNCXCxCpt = dblNCXCxCpt + sAlFDev
                    ' A credit of −100,000 against 300,000 leaves an installment of 200,000.
                    ' Setting dblPMcap equal to it makes the reported arrears 0.
                    dblPMcap = dblNCXCxCpt
                End If
            End If

            valInteres = 0
            valorSerguro = 0
        End If

        '# Sumadas de los rubros

        If (dblSCap - dblPagoTotalAbonosMasivos) > 0 Then
            ' Outstanding capital is capital minus collected installment capital, floored at 0 and
            ' rounded to whole units.
            dblValorSubtotal = Math.Round(dblSCap - dblPagoTotalAbonosMasivos, 0)
        Else
            dblValorSubtotal = 0
        End If

        If bPMcap = True Then
            ' CXC covers accumulated arrears charges and concept totals plus the IMTOTAL and
            ' ISTOTAL header balances.
            dblValorSubtotal += Math.Round(cxcAcumulado + dblImT + dblIst, 0)
        End If

        dblValorSubtotal += Math.Round(dblNCXCxCpt, 0)

        ' Adds arrears separately from the current installment. Together they equal dblPMcap, but
        ' each is rounded on its own.
        dblValorSubtotal += Math.Round(dblPMcap - dblNCXCxCpt, 0)

        If bPMint = True Then
            dblValorSubtotal += Math.Round(valInteres, 0)
        End If

        If bPMseg = True Then
            dblValorSubtotal += Math.Round(valorSerguro, 0)
        End If

        ' The credit is stored negated, so adding it lowers the subtotal.
        dblValorSubtotal += Math.Round(dblSaldoAFavor, 0)


        ' se quita el saldo a favor
        SaldoCorriente = Math.Round(dblSCap - dblPagoTotalAbonosMasivos + dblNCXCxCpt + dblSaldoAFavor, 0)

        ' Unlike the subtotal, the current balance does not floor capital and leaves out arrears,
        ' guarantee, refund and other charges.
        If bPMcap = True Then
            SaldoCorriente += Math.Round(cxcAcumulado + dblImT + dblIst, 0)
        End If

        If bPMint = True Then
            SaldoCorriente += Math.Round(valInteres, 0)
        End If

        If bPMseg = True Then
            SaldoCorriente += Math.Round(valorSerguro, 0)
        End If

        ' The refund lowers the subtotal, while its rounded amount is added positively to
        ' OtrosConceptos.
        dblValorSubtotal -= Math.Round(valorDevolucionAvalT, 0)
        dblValorDevolucionAval += Math.Round(valorDevolucionAvalT, 0)

        dblValorSubtotal += Math.Round(tAval, 0)
        dblValorDevolucionAval += Math.Round(tAval, 0)

        ' Se totaliza el scomplementarios
        If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='SCOMPLEMENTARIOS']") IsNot Nothing Then
            If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='SCOMPLEMENTARIOS']").Attributes("ACTIVO").Value AndAlso oPrestamo.getValorConfiguracion("SCOMPLEMENTARIOS") Then

                ' A fixed 5.93% of the capital from calcularCapitalInicial(False): 1,000,000 gives
                ' 59,300.
                dblSComplementarios = CDbl(oPrestamo.calcularCapitalInicial(False)) * dblInteresMora

                dblSComplementarios = Math.Round(dblSComplementarios, 0)

                dblValorSubtotal += Math.Round(dblSComplementarios, 0)

                dblValorDevolucionAval += Math.Round(dblSComplementarios, 0)

            End If

        End If

        ' Gestion de Cobranza
        ' Se totaliza la gestion de cobranza
        If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='GCOBRANZA']") IsNot Nothing Then
            If xDocProductoPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='GCOBRANZA']").Attributes("ACTIVO").Value AndAlso oPrestamo.getValorConfiguracion("GCOBRANZA") Then

                Dim valorPorcentajetmp As Decimal = 0

                ' Each CALCULO tier is checked in order, and a later matching tier overwrites an
                ' earlier one. With tiers 0–30 at 0.05 and from 30 at 0.1, 45 days past due picks
                ' 0.1.
                For Each nodoCalculo As XmlNode In xDocProductoPagoTotal.SelectNodes("PGTOTAL/PTOTAL[@NOMBRE='GCOBRANZA']/CALCULO")
                    Dim bEntreLimites As Boolean = False

                    ' A Dim without an initializer inside a loop body keeps its value between
                    ' iterations in Visual Basic. A tier lacking INICIO, FIN or VALOR therefore
                    ' reuses the previous tier's value.
                    Dim valInicio As Decimal
                    Dim valFin As Decimal
                    Dim valPorcentaje As Decimal

                    If nodoCalculo.Attributes("INICIO") IsNot Nothing Then
                        valInicio = CDec(nodoCalculo.Attributes("INICIO").Value)
                    End If

                    If nodoCalculo.Attributes("FIN") IsNot Nothing Then
                        valFin = CDec(nodoCalculo.Attributes("FIN").Value)
                        bEntreLimites = True
                    End If

                    If nodoCalculo.Attributes("VALOR") IsNot Nothing Then
                        valPorcentaje = CDec(nodoCalculo.Attributes("VALOR").Value)
                    End If

                    If bEntreLimites Then
                        ' Bounds are exclusive at INICIO and inclusive at FIN, so exactly 30 days
                        ' falls in a 0–30 tier.
                        If diasMora > valInicio And diasMora <= valFin Then
                            valorPorcentajetmp = valPorcentaje
                        End If
                    Else
                        If diasMora > valInicio Then
                            valorPorcentajetmp = valPorcentaje
                        End If

                    End If
                Next

                ' VALOR is applied as a fraction of the arrears only: 400,000 at 0.1 gives 40,000.
                dblGcobranza = (dblPMcap - dblNCXCxCpt) * valorPorcentajetmp
                dblGcobranza = Math.Round(dblGcobranza, 0)
                dblValorDevolucionAval += Math.Round(dblGcobranza, 0)
                dblValorSubtotal += Math.Round(dblGcobranza, 0)

            End If
        End If

        Dim dblSCPagoTotal As Decimal = 0

        If bpgto = True Then

            If dblSCap - dblPagoTotalAbonosMasivos > 0 Then

                ' If the anniversary in the cut month is still ahead, payoff interest starts a
                ' month earlier. A cut on Mar 10 with a Mar 20 anniversary starts on Feb 20.
                If DateDiff(DateInterval.Day, fechaVCXM, fechaCorteR, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                    fechaVCXM = fechaVCXM.AddMonths(-1)
                End If

                ' Linear payoff interest at the loan rate over actual days: 1,000,000 at 2 for 18
                ' days gives 12,000.
                dblSCPagoTotal = Math.Round((dblSCap - dblPagoTotalAbonosMasivos) * (oPrestamo.Interes / 100) / 30 * DateDiff(DateInterval.Day, fechaVCXM, fechaCorteR, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), 0)
                dblValorSubtotal = dblValorSubtotal + dblSCPagoTotal
            Else
                dblValorSubtotal = dblValorSubtotal + 0
            End If
        End If


        ' Removes the last collected installment's own amounts, so the breakdown reports only
        ' earlier installments. For example, two collected capitals of 100,000 leave 100,000.
        If bEntroCuotaActual = False Then
            dblvalorPeriodosVencido = dblvalorPeriodosVencido - dblValorCapital
            dblvalorPeriodosDevolucionAval = dblvalorPeriodosDevolucionAval - dblValorPeriIns
            dblValorMoraAporte = dblValorMoraAporte - dblValorPeriAporte
            dblSeguros = dblSeguros - dblValorPeriSeg
            dblValorAVal = dblValorAVal - dblValorPeriAval
        End If

        s = "<SALDOSCORTE"

        ' Apostrophes are dropped, and ampersands and angle brackets escaped, so the description
        ' cannot break the single-quoted attribute.
        s &= " Libranza='" & oPrestamo.Descripcion.TrimEnd.Replace("'", "").Replace("&", "&amp;").Replace("<", "&lt;") & "'"
        ' Numbers are joined with the & operator, so their text follows the current culture's
        ' number format.
        s &= " OtrosConceptos='" & dblValorDevolucionAval & "'"
        s &= " Documento='" & oPrestamo.NDoc & "'"

        If Math.Round(dblSCap - dblPagoTotalAbonosMasivos, 0) > 0 Then
            s &= " SaldoCapital='" & Math.Round(dblSCap - dblPagoTotalAbonosMasivos, 0) & "'"
        Else
            s &= " SaldoCapital='" & 0 & "'"
        End If

        s &= " InteresTotal='" & Math.Round(dblSCPagoTotal, 0) & "'"
        s &= " ValorTotalMoraCapital='" & Math.Round(dblValorCXC_C, 0) & "'"
        ' Equals the arrears plus the current installment, each rounded separately.
        s &= " ValorTotalMora='" & Math.Round(dblPMcap - dblNCXCxCpt, 0) + Math.Round(dblNCXCxCpt, 0) & "'"


        ' Se verifical so conceptos en mora
        If Not bPMAval Then
            ' With the fourth parameter off, the whole arrears breakdown is reported as 0.
            s &= " ValorMoraCapital='" & 0 & "'"
            s &= " ValorMoraIntereses='" & 0 & "'"
            s &= " ValorMoraSeguro='" & 0 & "'"
            s &= " ValorMoraAporte='" & 0 & "'"
            s &= " ValorMoraAval='" & 0 & "'"
        Else
            s &= " ValorMoraCapital='" & dblvalorPeriodosVencido & "'"
            s &= " ValorMoraIntereses='" & dblvalorPeriodosDevolucionAval & "'"
            s &= " ValorMoraSeguro='" & dblSeguros & "'"
            s &= " ValorMoraAporte='" & dblValorMoraAporte & "'"
            s &= " ValorMoraAval='" & dblValorAVal & "'"
        End If

        If bPMcap = True Then
            s &= " CXC='" & Math.Round(cxcAcumulado + dblImT + dblIst, 0) & "'"
        Else
            s &= " CXC='0'"
        End If

        s &= " CuotaMes='" & Math.Round(dblNCXCxCpt, 0) & "'"
        s &= " SaldoMora='" & Math.Round(dblPMcap - dblNCXCxCpt, 0) & "'"

        ' SE verifica el saldoCapital de cuota en Mora

        If dlbSaldoCapitalCortEx = Decimal.MinusOne Then
            ' -1 marks that no installment capital was recorded, so it is reported as 0.
            dlbSaldoCapitalCortEx = 0
        End If

        If bReversion Then
            s &= " SaldoCapitalCuotaMes='" & Math.Round(dlbSaldoCapitalCortEx, 0) & "'"
        Else
            s &= " SaldoCapitalCuotaMes='" & 0 & "'"
        End If


        If bPMint = True Then
            s &= " IntFinales='" & Math.Round(valInteres, 0) & "'"
        Else
            s &= " IntFinales='0'"
        End If

        If bPMseg = True Then
            s &= " SegFinales='" & Math.Round(valorSerguro, 0) & "'"
        Else
            s &= " SegFinales='0'"
        End If

        s &= " OtrosDescuentos='0'"
        s &= " Aval='" & Math.Round(tAval, 0) & "'"
        ' The refund is reported with a negative sign, matching its effect on the subtotal.
        s &= " DEVOLUCIONAVAL='" & -Math.Round(valorDevolucionAvalT, 0) & "'"
        s &= " SComplementarios='" & Math.Round(dblSComplementarios, 0) & "'"
        s &= " GCobranza='" & Math.Round(dblGcobranza, 0) & "'"
        ' Subtotal and ValorTotal carry the same amount.
        s &= " Subtotal='" & Math.Round(dblValorSubtotal, 0) & "'"
        s &= " SaldoCorriente='" & Math.Round(SaldoCorriente, 0) & "'"
        s &= " ValorTotal='" & Math.Round(dblValorSubtotal, 0) & "'"
        ' Reports the start date plus one month, whatever the cut date.
        s &= " FechaVencimiento='" & Format(oPrestamo.FechaInicial.AddMonths(1), "yyyy/MM/dd") & "'"
        s &= " SaldoFavor='" & Math.Round(dblSaldoAFavor, 0) & "'>"
        s &= "</SALDOSCORTE>"

        Return s

    End Function

#End Region

#End Region

#End Region


End Class
