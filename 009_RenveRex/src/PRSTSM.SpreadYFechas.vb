' Computes how a sale's spread is retained and then released across loan installments, returning
' SRETENIDO elements with a date and a value, plus the financial helpers behind it: installment
' discounting, business-day adjustment, 30/360 day counts and present value of maturing capital.
' getSpreadRet wraps SpreadCCC or SpreadGeneral in RESPUESTA; SpreadCCC writes Spread and
' PRetenida onto the project and SpreadGeneral reads them. Holiday checks share the fields
' oFestivos and gsFFestivo, so getValorDescuentosCliente loads the holidays before
' getFechaSinFestivos tests dates through buscaFestivo. The last two members fill a sale detail
' from a Ventas request and serialize a ProyPagos to XML.
Imports PrisaDex
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Math
Imports System.IO

Partial Public Class PRSTSM


#Region "Propiedades variables gerenales"

#End Region

    ''' <summary>
    ''' Only the methodology "CPCC" uses SpreadCCC; any other value uses SpreadGeneral. If the
    ''' chosen method emits nothing, the answer is an empty RESPUESTA element.
    ''' </summary>
    Public Function getSpreadRet(sMetedologia As String, ByRef oProyecto As ProyVentasDetalle, _
                                 FCompra As Date, xPrestamo As XmlDocument, _
                                 Optional oPrestamo As Prestamos = Nothing, _
                                 Optional oList As List(Of DPTitulos) = Nothing) As String
        Dim sRet As String
        Dim nSpread As Decimal
        nSpread = oProyecto.Spread
        sRet = "<RESPUESTA>"
        Dim nVCambiar, nFCambiar As Decimal
        nVCambiar = oProyecto.VNegociadoV - oProyecto.CapitalVendido
        nFCambiar = 0
        Dim nVNegociado As Decimal
        nVNegociado = oProyecto.VNegociadoV
        Select Case sMetedologia
            Case "CPCC"
                sRet &= SpreadCCC(oProyecto, FCompra, xPrestamo, oPrestamo, oList)
            Case Else
                sRet &= SpreadGeneral(oProyecto, FCompra, xPrestamo, oPrestamo, oList)
        End Select
        sRet &= "</RESPUESTA>"
        Return sRet
    End Function

    ''' <summary>
    ''' Spread is the negotiated value minus the present value of the outstanding installments; the
    ''' installments are then replayed to find where half of it is consumed. oPrestamo is used when
    ''' given, otherwise oList must be set, and the opening spread must be non-zero since it divides
    ''' every ratio. The result stays Nothing when no installment crosses 50%, but Spread and
    ''' PRetenida are written back either way.
    ''' </summary>
    Public Function SpreadCCC(ByRef oProyecto As ProyVentasDetalle, FCompra As Date, xPrestamo As XmlDocument, _
                              Optional oPrestamo As Prestamos = Nothing, _
                              Optional oList As List(Of DPTitulos) = Nothing) As String
        Dim nTasaCCC, nUltSpread As Decimal
        Dim nSpread As Decimal
        Dim nPRetenida As Decimal = 0

        Dim nValorDcto, nValorDctoAcum, nValorDctoAcumUlt, nVNegociado As Decimal
        Dim oDetPrestamo As DPrestamo
        Dim oDetTitulo As DPTitulos
        ' Interes above 1 is read as a percentage: 2 becomes 0.02, compounded to 1.02^12 - 1 ≈
        ' 0.2682 a year.
        nTasaCCC = Interes
        If nTasaCCC > 1 Then
            nTasaCCC = nTasaCCC / 100
        End If
        nTasaCCC = 1 + nTasaCCC
        nTasaCCC = nTasaCCC ^ 12 - 1
        ' Example: negotiated 9,000, cuota 100 with CantidadVendidos 100 and discounts of 1,500
        ' give 9,000 - (10,000 - 1,500) = 500.
        nValorDctoAcumUlt = oProyecto.VNegociadoV - (ValorCuotaCorriente * oProyecto.CantidadVendidos - getValorDescuentosCliente(FCompra, oProyecto.FPPago, nTasaCCC, oProyecto.CantidadVendidos))
        nUltSpread = 0
        nVNegociado = oProyecto.VNegociadoV

        nSpread = nValorDctoAcumUlt
        nPRetenida = nValorDctoAcumUlt
        nValorDcto = nValorDctoAcumUlt
        Dim nCuota As Integer = 0
        Dim FPPago As Date = oProyecto.FPPago
        If Not oPrestamo Is Nothing Then
            For Each oDetPrestamo In oPrestamo.DPrestamo
                nVNegociado = nVNegociado - oDetPrestamo.CapitalVencimiento
                ' Each step takes off the installment's capital and revalues what remains from its
                ' maturity date; the drop from the previous step accumulates in nUltSpread.
                nValorDctoAcum = (nVNegociado - (ValorCuotaCorriente * (oProyecto.CantidadVendidos - (nCuota + 1)) - getValorDescuentosCliente(oDetPrestamo.FVencimiento, oDetPrestamo.FVencimiento, nTasaCCC, oProyecto.CantidadVendidos - nCuota)))
                nUltSpread = nUltSpread + (nValorDctoAcumUlt - nValorDctoAcum)
                ' With spread 500 and drops of 120 then 150, the cumulative 24% passes and 54%
                ' crosses, so 120 (retained through the previous step) goes at FCompra and 380 at
                ' FPPago, the previous maturity, or oProyecto.FPPago when the first installment
                ' crosses.
                If Round(nUltSpread / nSpread * 100, 2) > 50 Then
                    SpreadCCC = SpreadCCC & "<SRETENIDO FECHA='" & FCompra & "' VALOR='" & nPRetenida & "' />"
                    SpreadCCC = SpreadCCC & "<SRETENIDO FECHA='" & FPPago & "' VALOR='" & nSpread - nPRetenida & "' />"
                    Exit For
                Else
                    nPRetenida = nUltSpread
                End If

                FPPago = oDetPrestamo.FVencimiento
                nValorDctoAcumUlt = nValorDctoAcum
                nCuota += 1
            Next
        Else
            For Each oDetTitulo In oList
                nVNegociado = nVNegociado - oDetTitulo.CapitalVencimiento
                nValorDctoAcum = (nVNegociado - (ValorCuotaCorriente * (oProyecto.CantidadVendidos - (nCuota + 1)) - getValorDescuentosCliente(oDetTitulo.FVencimiento, oDetTitulo.FVencimiento, nTasaCCC, oProyecto.CantidadVendidos - nCuota)))
                ' Here the test is on the remaining spread, rounded to whole percent: at 240 of
                ' 500 (48%) it emits 240 at FCompra and 260 at the previous maturity.
                If Round(nValorDctoAcum / nSpread * 100, 0) < 50 Then
                    SpreadCCC = SpreadCCC & "<SRETENIDO FECHA='" & FCompra & "' VALOR='" & nValorDctoAcum & "' />"
                    SpreadCCC = SpreadCCC & "<SRETENIDO FECHA='" & FPPago & "' VALOR='" & nSpread - nValorDctoAcum & "' />"
                    Exit For
                End If
                FPPago = oDetTitulo.FVencimiento
                nValorDctoAcumUlt = nValorDctoAcum
                nCuota += 1
            Next
        End If
        ' Empty installment lists leave nValorDctoAcum at 0, so PRetenida becomes 0.
        oProyecto.PRetenida = Round(nValorDctoAcum / nSpread, 2)
        oProyecto.Spread = nSpread
    End Function

    'Funcion de Formatilla general
    Function SpreadGeneral(oProyecto As ProyVentasDetalle, FCompra As Date, _
                           xPrestamo As XmlDocument, Optional oPrestamo As Prestamos = Nothing, _
                           Optional oList As List(Of DPTitulos) = Nothing) As String

        Dim nVCambiar As Decimal = oProyecto.VNegociadoV - oProyecto.CapitalVendido
        Dim nFCambiar As Decimal = 0
        Dim nVProyectado As Decimal
        Dim nVNegociado As Decimal = oProyecto.VNegociadoV
        Dim nRet, nRetAcum, nRetAcumUlt As Decimal
        Dim sRet As String
        Dim oDetPrestamo As DPrestamo
        Dim oDetTitulo As DPTitulos
        Dim nSwitch As Decimal
        ' Example: Spread 1,000 and PRetenida 0.4 emit 600 at FCompra, seed nRetAcum with 600 and
        ' leave nSwitch at 400. With PRetenida 0 the exit test below never fires, so the result is
        ' Nothing.
        If Not oProyecto.PRetenida = 0 Then
            sRet = sRet & "<SRETENIDO FECHA='" & FCompra & "' VALOR='" & (oProyecto.Spread * (1 - oProyecto.PRetenida)) & "' />"
            nRetAcum = oProyecto.Spread * (1 - oProyecto.PRetenida)
        End If
        nSwitch = oProyecto.Spread - nRetAcum
        nRetAcumUlt = nSwitch
        If Not oPrestamo Is Nothing Then
            For Each oDetPrestamo In oPrestamo.DPrestamo
                ' Every installment number needs an AmortizacionAlDia/Cuota node with Saldo, else
                ' SelectSingleNode returns Nothing and this throws; the text converts to Decimal
                ' by the current culture.
                nVProyectado = xPrestamo.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & oDetPrestamo.Cuota & "']").Attributes("Saldo").Value
                nFCambiar = nVNegociado - oDetPrestamo.CapitalVencimiento - nVProyectado
                ' nRet is how far the value left after capital and projected balance moved since
                ' the previous installment, and it is drawn from nRetAcum; when nRetAcum reaches 0
                ' the remaining nSwitch is released at this maturity.
                nRet = nVCambiar - nFCambiar
                nRetAcum = nRetAcum - nRet
                If oProyecto.PRetenida <> 0 And nRetAcum <= 0 Then
                    'Cuota que hace superar el limite para seguir negociando  - cruzar los valores de las cuotas
                    'Spread - Spread retenido
                    sRet = sRet & "<SRETENIDO FECHA='" & oDetPrestamo.FVencimiento & "' VALOR='" & nSwitch & "' />"
                    Exit For
                End If
                nVCambiar = nFCambiar
                nVNegociado = nVNegociado - oDetPrestamo.CapitalVencimiento
            Next
        Else
            ' Same walk as the loan branch, over the title list.
            For Each oDetTitulo In oList
                'Consultar el saldo al día para compara los abonos
                nVProyectado = xPrestamo.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & oDetTitulo.Cuota & "']").Attributes("Saldo").Value
                nFCambiar = nVNegociado - oDetTitulo.CapitalVencimiento - nVProyectado
                'Valor a cambiar la plata que se queda en el fondo para seguir negociando detodas maneras
                'Este es el que extiende la mesada pensionral.
                nRet = nVCambiar - nFCambiar
                nRetAcum = nRetAcum - nRet
                'Este es el importante, porque este es el que dice si termina y se devuelve la plata o no.
                If oProyecto.PRetenida <> 0 And nRetAcum <= 0 Then
                    'Cuota que hace superar el limite para seguir negociando  - cruzar los valores de las cuotas
                    sRet = sRet & "<SRETENIDO FECHA='" & oDetTitulo.FVencimiento & "' VALOR='" & nSwitch & "' />"
                    Exit For
                End If
                nVCambiar = nFCambiar
                nVNegociado = nVNegociado - oDetTitulo.CapitalVencimiento
            Next
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Sums, for plazo installments falling monthly from fPago and moved to business days, the
    ''' installment minus its present value at annual rate tasa over actual days/365 from fVenta;
    ''' dates not after fVenta add nothing, and plazo 0 returns 0.
    ''' </summary>
    Function getValorDescuentosCliente(fVenta As Date, fPago As Date, tasa As Decimal, plazo As Integer) As Decimal
        Dim accum As Decimal = 0
        Dim Dias As Integer
        Dim valor As Decimal
        Dim fechacalculo As Date = fPago

        'obtengo los festivos pertenecientes al lorrinix.
        Dim ofrn As New FRNLorrinix(gsIdLorrinix)
        ' Reloads oFestivos on every call; getFechaSinFestivos depends on it.
        oFestivos = ofrn.get_Festivos()

        For i As Integer = 0 To plazo - 1
            valor = 0 'limpio la variable
            Dias = 0
            fechacalculo = fPago.AddMonths(i)
            fechacalculo = getFechaSinFestivos(fechacalculo)
            Dias = DateDiff(DateInterval.Day, fVenta, fechacalculo)
            'Solo se aplica rentera si la fecha simulada es mayor a la de hoy
            If Dias > 0 Then
                'calculo del la renta
                Dim Fvalor As Decimal
                ' Example: 100 at 0.2682 over 365 days adds 100 * (1 - 1/1.2682) ≈ 21.15.
                Fvalor = ValorCuotaCorriente * (1 - (1 / ((1 + tasa) ^ (Dias / 365))))
                'acumulo el valor
                accum += Fvalor
            End If
        Next
        Return accum
    End Function

    ''' <summary>
    ''' Adds Valor, as Double, of charges whose TipoCargo is ADMIN in any letter case; 0 when none.
    ''' </summary>
    Public Function getValorAdmin() As Double
        Dim val As Double
        For Each oFila As PrestamosCargos In oPrestamosCargos
            If oFila.TipoCargo.ToUpper = "ADMIN" Then
                val += CType(oFila.Valor, Double)
            End If
        Next
        Return val
    End Function

#Region "Metodos de utilidades de la Fachada"

    'Buscar los festivos
    Private Function buscaFestivo(ByVal pi_oFestivo As Festivos) As Boolean
        ' List.Exists passes only the element, so the searched date comes from gsFFestivo;
        ' matching is exact Date equality, including time.
        Dim stmp As Boolean = False
        If pi_oFestivo.Fecha = gsFFestivo Then
            stmp = True
        End If
        Return stmp
    End Function

    ''' <summary>
    ''' Example with Method True: 31 Jan to 1 Mar becomes 30 Jan to 1 Mar, 2 * 30 + (1 - 30) = 31.
    ''' Without it, an end day of 31 always becomes 30.
    ''' </summary>
    Function Days360(ByVal StartDate As Date, ByVal EndDate As Date, Optional ByVal Method As Boolean = False) As Long

        ' Local variables
        Dim lMonths As Long     ' The difference in months between dates
        Dim lSDay As Long       ' The day value of StartDate
        Dim lEDay As Long       ' The day value of EndDate

        lSDay = Day(StartDate)
        lEDay = Day(EndDate)

        If Method = False Then
            ' NASD Method

            If lSDay > 30 Then
                ' Start date is 31st, change it to 30th of the same month
                StartDate = DateAdd("d", -1, StartDate)
            End If

            If (lEDay = 31) And (lSDay > 30) Then
                ' End date is the 31st and start date is the 31st or later,
                ' change end date to the 30th of the same month
                EndDate = DateAdd("d", -1, EndDate)
            Else
                If lEDay = 31 Then
                    ' End date is the 31st but start date is not the 31st,
                    ' reducing it will reduce non-existent days in the calculation
                    EndDate = DateAdd("d", -1, EndDate)
                End If
            End If
        Else
            ' European method

            If lSDay > 30 Then
                ' Start date is after the 30th, change it to the 30th
                StartDate = DateAdd("d", -1, StartDate)
            End If

            If lEDay > 30 Then
                ' End date is after the 30th, change it to the 30th
                EndDate = DateAdd("d", -1, EndDate)
            End If
        End If

        lSDay = Day(StartDate)
        lEDay = Day(EndDate)

        ' Get the difference in months
        lMonths = DateDiff("M", StartDate, EndDate)

        ' Return the difference in days, taking into account the month difference
        ' and assuming that all months have 30 days
        Return ((lMonths * 30) + (lEDay - lSDay))

    End Function

    ''' <summary>
    ''' No return type is declared, so the Decimal result comes back as Object. Financial.PV is
    ''' negative for a positive payment, hence each * -1.
    ''' </summary>
    Private Function calcularCapitalVencimiento(ByVal Metodologia As String, _
                                                ByVal Tasa As Decimal, _
                                                ByVal Fecha As Date, _
                                                ByVal FPPago As Date, _
                                                ByVal cuotas As Decimal, _
                                                ByVal list As List(Of DPTitulos))
        Dim oDetTitulo As DPTitulos
        Dim nDias As Integer

        Dim nValorCapDia As Decimal = 0


        Dim bPrimero As Boolean = True

        culture()


        Select Case Trim(Metodologia)
            Case "DETALLADA"
                For Each oDetTitulo In list
                    If oDetTitulo.FVencimiento > Fecha Then
                        If bPrimero Then bPrimero = False


                        ' ************** Dia Actual  ************
                        nDias = DateDiff(DateInterval.Day, Fecha, oDetTitulo.FVencimiento)
                        ' Only titles maturing after Fecha count, each discounted at annual Tasa
                        ' over actual days/365: 100 at 0.2682 over 365 days gives ≈ 78.85.
                        nValorCapDia += Round(PV(Tasa, nDias / 365, 0, Round(ValorCuotaCorriente, oloParametros.Decimales)) * -1, oloParametros.Decimales)

                    End If

                Next
            Case "XFINTERES"
                Dim odias360 As New PrisaDex.Days360
                Dim tasamesr As Decimal, vcuotaemit As Double, nDias360 As Integer
                ' Monthly equivalent of annual Tasa rounded to three decimals: 0.2682 gives 0.020.
                tasamesr = Round(((1 + Tasa) ^ (1 / 12)) - 1, 3)
                ' ************** Dia Actual  ************
                Dim fechafinal, fechaInicial, fechafinalprox As Date
                fechafinal = FPPago.AddMonths(-1)

                fechaInicial = Fecha
                Dim Periods = 0
                fechafinalprox = fechafinal.AddMonths(1)
                getPeriodos(fechafinal, Fecha, Periods)
                ' fechafinal is one month before FPPago; moved forward by the periods from
                ' getPeriodos it gives the target date for the day count, and cuotas - Periods
                ' installments remain.
                fechafinalprox = fechafinal.AddMonths(Periods)
                nDias360 = odias360.Days360(fechaInicial, fechafinalprox, True)
                vcuotaemit = Round((PV(tasamesr, cuotas - Periods, ValorCuotaCorriente)) * -1, 2)
                ' Simple daily interest tasamesr/30 is taken off for each counted day: at 0.02 and
                ' 15 days, 1,000 becomes 990.
                nValorCapDia = vcuotaemit * (1 + ((tasamesr / 30) * -nDias360))
            Case "+INTERES", "+INTERESPRE"
                Dim odias360 As New PrisaDex.Days360
                Dim vcuotaemit As Double, nDias360 As Integer
                ' ************** Dia Actual  ************
                Dim fechafinal, fechaInicial, fechafinalprox As Date
                Dim Periods As Integer
                fechafinal = FPPago.AddMonths(-1)

                fechaInicial = Fecha

                Periods = 0
                fechafinalprox = fechafinal.AddMonths(1)
                getPeriodos(fechafinal, Fecha, Periods)
                fechafinalprox = fechafinal.AddMonths(Periods)
                nDias360 = odias360.Days360(fechafinalprox, fechaInicial, True)
                nValorCapDia = Round((PV(Tasa / 12, cuotas - Periods, ValorCuotaCorriente)) * -1, 2)
                ' Here simple interest Tasa/360 per day is added instead: 0.24 on 1,000 for 10
                ' days adds 6.67.
                vcuotaemit = Round(Tasa / 360 * nValorCapDia * nDias360, 2)
                nValorCapDia += vcuotaemit
            Case "+INTERESXCAPITAL"
                Dim odias360 As New PrisaDex.Days360
                Dim vcuotaemit As Double, csaldoprox As Decimal, nDias360 As Integer
                ' ************** Dia Actual  ************
                Dim fechafinal, fechaInicial, fechafinalprox As Date
                Dim Periods As Integer
                fechafinal = FPPago.AddMonths(-1)
                csaldoprox = 0
                fechaInicial = Fecha

                Periods = 0
                fechafinalprox = fechafinal.AddMonths(1)
                getPeriodos(fechafinal, Fecha, Periods)
                fechafinalprox = fechafinal.AddMonths(Periods)
                nDias360 = odias360.Days360(fechafinalprox, fechaInicial, True)
                nValorCapDia = Round((PV(Tasa / 12, cuotas - Periods, ValorCuotaCorriente)) * -1, 2)
                'calculo del SALDO a la cuota siguiente. teniendo encue nta que la proxima cuota se restara la amortizacion capital de la actual.
                csaldoprox = Round((PV(Interes / 100, cuotas - Periods + 1, ValorCuotaCorriente)) * -1, 2)
                vcuotaemit = Round(Tasa / 360 * csaldoprox * nDias360, 2)
                nValorCapDia += vcuotaemit
            Case Else
                Dim tasamesr As Decimal
                Dim nCapitalVto As Double
                tasamesr = (((1 + Tasa) ^ (1 / 12)) - 1)
                ' ************** Dia Actual  ************27
                'cualquier modalidad que no sea detallada, se asumiba calculo de xfinteres
                Dim oDias360 As New PrisaDex.Days360
                Dim nDias360, nPeriodos1 As Integer
                Dim fechafinal As Date
                Dim fechaInicial As Date
                fechafinal = FPPago.AddMonths(-1)

                fechaInicial = Fecha

                nPeriodos1 = 0
                Dim fechafinalprox As Date = fechafinal.AddMonths(1)
                getPeriodos(fechafinalprox.AddMonths(-1), fechaInicial, nPeriodos1)
                ' cuotas - (cuotas - nPeriodos1) equals nPeriodos1, so the date is nPeriodos1
                ' months after fechafinal plus one month.
                fechafinalprox = fechafinalprox.AddMonths(cuotas - (cuotas - nPeriodos1))
                nDias360 = oDias360.Days360(fechaInicial, fechafinalprox, True)
                'calculo del capital a la fecha+ intereses vencidos dias antes.
                nCapitalVto = Round((PV(tasamesr, cuotas - nPeriodos1 - 1, ValorCuotaCorriente)) * -1, loParametros.Decimales) + ValorCuotaCorriente
                nValorCapDia = nCapitalVto / ((1 + Tasa) ^ ((nDias360) / 360))
        End Select
        Return nValorCapDia
    End Function


    ''' <summary>
    ''' Saturday jumps two days, Sunday and holidays one, rechecking each time, so a Saturday before
    ''' a holiday Monday lands on Tuesday. gsFFestivo tracks each move for buscaFestivo, and
    ''' oFestivos must already be loaded.
    ''' </summary>
    Public Function getFechaSinFestivos(ByVal fFinal As Date) As Date

        gsFFestivo = fFinal

        Do While fFinal.DayOfWeek = DayOfWeek.Sunday OrElse fFinal.DayOfWeek = DayOfWeek.Saturday _
                OrElse oFestivos.Exists(AddressOf buscaFestivo)
            If fFinal.DayOfWeek = DayOfWeek.Sunday Then
                fFinal = fFinal + TimeSpan.FromDays(1)
                gsFFestivo = fFinal
            ElseIf fFinal.DayOfWeek = DayOfWeek.Saturday Then
                fFinal = fFinal + TimeSpan.FromDays(2)
                gsFFestivo = fFinal
            ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                fFinal = fFinal + TimeSpan.FromDays(1)
                gsFFestivo = fFinal
            End If
        Loop

        Return fFinal
    End Function

    ''' <summary>
    ''' Builds a Ventas request from this instance's plan XML, product transactions, gsIdEstado and
    ''' Asociado1 accounts, and through ByRef replaces the caller's oProyVentasDetalle with what
    ''' get_ProyVentasTVenta returns.
    ''' </summary>
    Public Sub CargaValoresPrestamoV2(ByRef oPrestamo As Prestamos, ByRef oProyVentasDetalle As ProyVentasDetalle,
                                    oProyVenta As ProyVentas, sCuentaDest As String, oCmdEjecutar As SqlClient.SqlCommand, Optional FVenta As Boolean = False)
        Dim sError As String = ""
        Dim soProyVentasDetalle As ProyVentasDetalle
        Dim ofrn As New FRNLorrinix(gsIdLorrinix)

        Dim oVentas As New Ventas

        oVentas.Prestamo = TraerPlanXML(False).OuterXml
        oVentas.Aprox = 0
        Dim xProd As XmlDocument, xPrd As New XmlDocument
        xPrd = ofrn.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        xProd = New XmlDocument
        xProd.XmlResolver = Nothing
        ' The transactions arrive as XML text in the Trxs attribute of /RESPUESTA/row, so they are
        ' parsed into their own document; XmlResolver Nothing stops external resources being
        ' resolved.
        xProd.LoadXml(xPrd.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
        oVentas.Prod = xProd.OuterXml
        sError = gsIdEstado
        oPrestamo.TipoPrestamo = IdTipoPrestamo

        oVentas.IdEstado = sError
        Try
            ' Only the first two hyphen-separated parts of Asociado1 reach cargarCuentas; any
            ' exception leaves CuentaMemo unset.
            oVentas.CuentaMemo = If(Not Asociado1 Is Nothing AndAlso Asociado1.Contains("-"), ofrn.cargarCuentas(Asociado1.Split("-").GetValue(0), Asociado1.Split("-").GetValue(1)), String.Empty)
        Catch ex As Exception

        End Try

        oVentas.IUEmpresa = ""
        oVentas.TDocIUEmpresa = ""

        oPrestamo.CuentaDestino = sCuentaDest
        oPrestamo.CuentaDestino = "12"
        soProyVentasDetalle = ofrn.get_ProyVentasTVenta(oPrestamo, oVentas, oProyVentasDetalle)
        oProyVentasDetalle = soProyVentasDetalle
    End Sub

    ''' <summary>
    ''' Applies registrarCambioPago to each detail index in order, then returns the project
    ''' serialized by XmlSerializer as an XmlDocument, typed Object since no return type is
    ''' declared.
    ''' </summary>
    Function registrarProYPagoUpdate(ByRef ioProyecto As ProyPagos, sConexion As String)
        Dim ofrn As New FRNLorrinix(gsIdLorrinix)
        Dim oGlobales As Globales = Globales.GetInstance()

        If Not ioProyecto Is Nothing Then
            For k As Integer = 0 To ioProyecto.Detalle.Count - 1
                registrarCambioPago(ioProyecto, k, Nothing)
            Next
        End If


        Dim xres As New XmlDocument
        Dim ooXML As New XmlSerializer(GetType(ProyPagos))
        Dim stmContexto = New System.IO.MemoryStream()
        Try
            ooXML.Serialize(stmContexto, ioProyecto)
            stmContexto.Flush()
            ' Rewinding is needed because Load reads from the current position; at the end it
            ' would find no root element.
            stmContexto.Seek(0, SeekOrigin.Begin)
            xres.Load(stmContexto)
        Finally
            If Not stmContexto Is Nothing Then
                stmContexto.Dispose()
            End If
        End Try
        Return xres
    End Function

#End Region


End Class
