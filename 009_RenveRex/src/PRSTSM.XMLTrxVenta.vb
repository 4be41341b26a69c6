' Builds a sale transaction for the loan's unpaid installments and returns the updated sale
' project as XML. It first runs a real amortization inside a short SQL transaction. It then walks
' each remaining installment, decides whether it can be sold, and prices it as a discounted title
' with interest, four-per-thousand cost, reserves and note-sheet data. Sold and unsold amounts are
' added up in one ProyVentasDetalle, which feeds a TRX saldo document for getXMLFlujos. The detail
' is appended to ioProyecto, and the serialized project is returned. Shared class state
' (FechaInicial, Plazo, PRSTMSSALDOS, IdEstado, iCuota, gsFFestivo, TDocFondeador, NDocFondeador)
' is read and written along the way.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Partial Public Class PRSTSM

    ''' <summary>
    ''' ioProyecto is changed in place: FPPago can move forward and a new detail is added to
    ''' Detalle. lError and sError are handed to crearTransaccion. A positive tasa overrides the
    ''' project rate. bVParciales and bMProyectos are passed to the flow-existence checks.
    ''' bModificar also requires an existing current flow. sTipoPago "CUOTA" recomputes the first
    ''' payment date, while "HEREDADA", empty or other values keep ioProyecto.FPPago.
    ''' </summary>
    Public Function getXMLTrxVenta(ByVal gsConexion As String, ByRef ioProyecto As PrisaDex.ProyVentas, ByVal isCuentaDestino As String, ByVal ioNodoTrxProducto As XmlNode, _
                                  ByVal ioListaCuentas As ListaCuentas, ByRef lError As Long, ByRef sError As String, tasa As Decimal, bVParciales As Boolean, bMProyectos As Boolean, _
                                  bModificar As Boolean, ByVal sTipoPago As String) As XmlDocument
        Dim aoFRN As New FRNLorrinix(gsIdLorrinix)
        Dim sXMLFlujo As String = ""
        Dim laFestivos As New List(Of PrisaDex.Festivos)
        Dim loVal As New XmlDocument
        Dim loCmd As New System.Data.SqlClient.SqlCommand
        ' Holds PRSTMSSALDOS.SaldoCapital while it is temporarily replaced for a CREADO loan, so
        ' it can be put back after the amortization call.
        Dim ldSaldoCapital As Double = 0
        ' Month offset from ioProyecto.FPPago, used to set the next payment date after each
        ' accepted title; it starts at 1 and grows by one per accepted title.
        Dim lcMes As Integer = 1
        ' Running sum of the per-title FReserva2 values; it is reset to 0 whenever a title is
        ' processed with PFR2 equal to 0.
        Dim ldFReserva2 As Double = 0
        Dim ao As New PrisaDex.ProyVentasDetalle
        Dim datos As New XmlDocument
        Dim subestadosDB As String = ""
        Dim loAmort As New XmlDocument
        Dim loParams As New XmlDocument
        ''---------------------- LLENADO PARÀMETROS PARA AJUSTE DE UNA VENTA ----------------------------------
        Dim gsParametros As String = "<PARAMETROS>" & _
                                     "<ATRIBUTO ID='FPG'>" & FechaInicial.AddMonths(Plazo).ToString("yyyy/MM/dd") & "</ATRIBUTO>" & _
                                     "<ATRIBUTO ID='AMR'>1</ATRIBUTO>" & _
                                     "<ATRIBUTO ID='AMRS'>1</ATRIBUTO>" & _
                                     "<ATRIBUTO ID='EXTRACTO'>1</ATRIBUTO>"
        Dim aoGSQL As New GSQL(gsConexion)
        Dim loPrestamo As New XmlDocument
        Dim lTit As New List(Of PrisaDex.DPTitulos)
        Dim ldFpago As Date = ioProyecto.FPPago
        Dim ldCapitalConsignar As Double = 0
        Dim aoFondeador As New PrisaDex.Fondeador
        Dim lcCostoXMilAvalado As Decimal = 0
        ' Becomes True at the first accepted installment, so lcCapitalInmediato is captured only
        ' once.
        Dim lbPrimera As Boolean = False
        ' Tells the CUOTA date-shifting code whether any installment has been accepted yet; once
        ' one has, rejected installments no longer move FPPago.
        Dim lbExiste As Boolean = False
        ' valida and diasDescuento keep the day count of the first installment that reaches the
        ' day calculation; the +INTERESXCAPITAL pricing uses that count.
        Dim valida As Boolean = False
        Dim diasDescuento As Integer
        Dim lcCapitalInmediato As Double
        Dim lcValorAUM1 As Double
        Dim ldFVencimientoTrx As Date
        Dim ldFInicio As Date
        Dim sTrx As String
        Try

            ' In CUOTA mode the first payment date becomes FechaInicial plus (Cpagadas + 1)
            ' months, e.g. 3 paid installments gives FechaInicial + 4 months. Formatting to
            ' yyyy/MM/dd and parsing back keeps only the date part. The result is written back to
            ' ioProyecto.FPPago.
            If Not (sTipoPago Is Nothing OrElse sTipoPago.Trim.Equals(String.Empty)) Then
                Select Case sTipoPago.ToUpper
                    Case "HEREDADA" 'Se toma la informacion de la 573
                    Case "CUOTA"
                        ldFpago = CDate(FechaInicial.AddMonths(PRSTMSSALDOS.Cpagadas + 1).ToString("yyyy/MM/dd"))
                        ioProyecto.FPPago = ldFpago
                    Case Else
                End Select
            End If

            ' Holiday list used below to move payment dates off non-working days.
            laFestivos = aoFRN.get_Festivos

            loVal.LoadXml("<VALIDACIONES/>")
            ao.NoPrestamo = CType(Ctivo, Int64)
            ao.Nombre = Descripcion
            ao.IdPrestamo = CDbl(IdPrestamo)
            aoFondeador = aoFRN.get_FondeadoreXDocumento(ioProyecto.TDocFondeador & "-" & ioProyecto.NDocFondeador)
            ' The fondeador decides whether the title value is the total installment or the
            ' current installment.
            If aoFondeador.CuotaTotal Then ao.ValorCuota = ValorCuotaTotal Else ao.ValorCuota = gdValorCuotaCorriente 'el valor cuota en inmediato es el corriente


            ' A project-level CuotaTotal of "TRUE" or "FALSE" (trimmed, any case) overrides the
            ' fondeador choice. Nothing, "NULL" or any other text leaves the fondeador choice in
            ' place.
            If Not ioProyecto.CuotaTotal Is Nothing Then
                If Not (ioProyecto.CuotaTotal.Trim.ToUpper.Equals("NULL")) Then
                    If ioProyecto.CuotaTotal.Trim.ToUpper.Equals("TRUE") Then
                        ao.ValorCuota = ValorCuotaTotal
                    ElseIf ioProyecto.CuotaTotal.Trim.ToUpper.Equals("FALSE") Then
                        ao.ValorCuota = gdValorCuotaCorriente
                    End If
                End If
            End If

            ao.Desembolso = CapitalInicial

            ''08-01-2011
            If tasa > 0 Then
                ' A positive tasa argument wins; zero or a negative value falls back to
                ' ioProyecto.PTasa.
                ao.Tasa = tasa
            Else ''esta validación se puso porque la tasa 365 no mantenia en proyvtasdetalle, solo en fondeadores
                ao.Tasa = ioProyecto.PTasa
            End If
            ao.VendidoInteres = ioProyecto.PTasa
            ao.PFReserva = ioProyecto.PFR1
            ao.Estado = "ACTIVA"
            ao.FPPago = ioProyecto.FPPago

            ' The sale is built only when validaciones returns False for the current plan.
            ' Otherwise no branch runs and the function returns Nothing.
            If Not validaciones(TraerPlanXML(False), loVal) Then
                'EMPIEZO REVISANDO SI EXISTE PLAN DE SUBESTADOS EN LA DATA 330
                datos = aoFRN.empresa_ProcesosV2("VENTA")
                ' Collects SubEstadoOri values only from subestado nodes that have children,
                ' joined by commas, e.g. A and B become "A,B,Procesar".
                For Each nodoEstado As XmlNode In datos.SelectNodes("/RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri != '']")
                    If nodoEstado.HasChildNodes() Then
                        subestadosDB &= "," & nodoEstado.Attributes("SubEstadoOri").InnerText
                    End If
                Next
                subestadosDB = subestadosDB.TrimStart(","c)
                subestadosDB &= ",Procesar"

                ' Closes the parameter XML that was opened at declaration with FPG (FechaInicial +
                ' Plazo months) and the AMR, AMRS and EXTRACTO flags. It becomes well formed only
                ' after these two appends, just before LoadXml.
                gsParametros &= "<ATRIBUTO ID='FLAGS'>" & getFlagsDefecto(0, False, Nothing, 0, Nothing) & "</ATRIBUTO>"
                gsParametros &= "</PARAMETROS>"
                ''---------------------- FIN LLENADO PARÀMETROS PARA AJUSTE DE UNA VENTA -----------------------------
                loParams.LoadXml(gsParametros)

                ' The amortization runs against this command's transaction. Commit and close
                ' happen only when crearTransaccion returned a command.
                loCmd = aoGSQL.crearTransaccion(lError, sError)
                ' For a CREADO loan, SaldoCapital is set to CapitalInicial so the schedule covers
                ' the full original capital. The saved value is restored right after the
                ' amortization call.
                If IdEstado.ToUpper.Trim = "CREADO" Then
                    ldSaldoCapital = PRSTMSSALDOS.SaldoCapital
                    PRSTMSSALDOS.SaldoCapital = CapitalInicial
                End If
                loPrestamo = Me.getAmortizacionRealTrx(False, False, FechaInicial.AddMonths(Plazo), loCmd, loParams, False, Nothing, True, False, False, Nothing, True, Nothing, False)
                If Not loCmd Is Nothing Then
                    loCmd.Transaction.Commit()
                    aoGSQL.closeConnection()
                End If
                If IdEstado.ToUpper.Trim = "CREADO" Then PRSTMSSALDOS.SaldoCapital = ldSaldoCapital

                ' The AmortizacionAlDia content is rewrapped as its own root so the
                ' "AmortizacionAlDia/Cuota[@NoCuota=n]" lookups below work. If the node is
                ' missing, loAmort stays empty, no installment is accepted, and the empty-titles
                ' error response is returned.
                If Not loPrestamo.SelectSingleNode("PRESTAMO/AmortizacionAlDia") Is Nothing Then
                    loAmort = New XmlDocument
                    loAmort.LoadXml("<AmortizacionAlDia>" & loPrestamo.SelectSingleNode("PRESTAMO/AmortizacionAlDia").InnerXml & "</AmortizacionAlDia>")
                End If

                ' With exact days, the day count starts one month before the first payment date;
                ' otherwise it starts at the purchase date FCompra.
                If aoFondeador.DiasExactos Then
                    ldFInicio = ldFpago.AddMonths(-1)
                Else
                    ldFInicio = ioProyecto.FCompra
                End If

                ' Walks the unpaid installments, e.g. Plazo 24 with 6 paid gives 18 passes with
                ' iCuota 7 to 24. lnI is the 1-based position among them; it is used as the
                ' discount period count and as the row key in the notes sheet.
                iCuota = PRSTMSSALDOS.Cpagadas
                lbExiste = False
                For lnI As Integer = 1 To Plazo - PRSTMSSALDOS.Cpagadas
                    iCuota = iCuota + 1

                    ' An installment that already has a sale flow goes to the Else branch, which
                    ' only shifts dates in CUOTA mode. With bModificar, an installment that has no
                    ' current flow is skipped entirely, and ldFpago is not advanced.
                    If Not aoFRN.ExisteFlujoVenta(IdPrestamo, CInt(iCuota), ldFpago, ioProyecto, bVParciales, bMProyectos) Then
                        If bModificar Then
                            If Not aoFRN.ExisteFlujoActual(IdPrestamo, CInt(iCuota), ldFpago, ioProyecto, bVParciales, bMProyectos) Then
                                GoTo siguiente
                            End If
                        End If
                        Dim loDPTitulo As New PrisaDex.DPTitulos()
                        loDPTitulo.Cuota = CInt(iCuota)
                        loDPTitulo.TDocumento = "CHEQUE"

                        ' gsFFestivo is kept in step with ldFpago on every shift, so it always
                        ' holds the date under test.
                        gsFFestivo = ldFpago

                        If ioProyecto.Fhabiles Then

                            ' Moves a payment date onto a working day: Sunday +1, Saturday +2, and
                            ' a listed holiday +1. The loop repeats, so a Saturday followed by a
                            ' holiday Monday ends on Tuesday.
                            While ldFpago.DayOfWeek = DayOfWeek.Sunday OrElse ldFpago.DayOfWeek = DayOfWeek.Saturday OrElse _
                                  laFestivos.Exists(AddressOf buscaFestivo)

                                If ldFpago.DayOfWeek = DayOfWeek.Sunday Then
                                    ldFpago = ldFpago.AddDays(1)
                                    gsFFestivo = ldFpago
                                ElseIf ldFpago.DayOfWeek = DayOfWeek.Saturday Then
                                    ldFpago = ldFpago.AddDays(2)
                                    gsFFestivo = ldFpago
                                ElseIf laFestivos.Exists(AddressOf buscaFestivo) Then
                                    ldFpago = ldFpago.AddDays(1)
                                    gsFFestivo = ldFpago
                                End If
                            End While
                        End If

                        ' A 360-day annuity basis counts days with Days360 (third argument True);
                        ' any other basis uses actual calendar days.
                        If ioProyecto.ValorAnualidad = 360 Then
                            Dim i360 As New PrisaDex.Days360
                            Dim loDays360 As New PrisaDex.Days360
                            loDPTitulo.DiasVenta = loDays360.Days360(ldFInicio, ldFpago, True)
                            If Not valida Then
                                diasDescuento = loDPTitulo.DiasVenta
                                valida = True
                            End If
                        Else
                            loDPTitulo.DiasVenta = CInt(DateDiff(DateInterval.Day, ldFInicio, ldFpago))
                            If Not valida Then
                                diasDescuento = loDPTitulo.DiasVenta
                                valida = True
                            End If
                        End If

                        ' With exact days, a count that is not a multiple of 30 is rounded to the
                        ' nearest month by CInt. For example, 47 gives 1.57, then 2, then 60; 44
                        ' gives 30. With banker's rounding, 75 (2.5) gives 60.
                        If aoFondeador.DiasExactos Then
                            If (loDPTitulo.DiasVenta Mod 30) <> 0 Then
                                Dim lcDiasVenta As Integer = CInt(loDPTitulo.DiasVenta / 30)
                                loDPTitulo.DiasVenta = lcDiasVenta * 30
                            End If
                        End If

                        loDPTitulo.FVencimiento = ldFpago

                        ' Only installments present in the amortization schedule are priced; the
                        ' schedule's due date and amount are read from that row.
                        If Not loAmort.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuota & "']") Is Nothing Then
                            Dim ldCuotaTotal As Decimal = 0
                            ldFVencimientoTrx = CType(loAmort.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuota & "']").Attributes("FechaVencimiento").Value, Date)

                            ' The amount is chosen the same way as ValorCuota above: fondeador
                            ' first, then the project TRUE/FALSE override.
                            If aoFondeador.CuotaTotal Then
                                ldCuotaTotal = CType(loAmort.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuota & "']").Attributes("CuotaTotal").Value, Decimal)
                            Else
                                ldCuotaTotal = CType(loAmort.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuota & "']").Attributes("CuotaCorriente").Value, Decimal)
                            End If

                            If Not ioProyecto.CuotaTotal Is Nothing Then
                                If Not (ioProyecto.CuotaTotal.Trim.ToUpper.Equals("NULL")) Then
                                    If ioProyecto.CuotaTotal.Trim.ToUpper.Equals("TRUE") Then
                                        ldCuotaTotal = CType(loAmort.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuota & "']").Attributes("CuotaTotal").Value, Decimal)
                                    ElseIf ioProyecto.CuotaTotal.Trim.ToUpper.Equals("FALSE") Then
                                        ldCuotaTotal = CType(loAmort.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuota & "']").Attributes("CuotaCorriente").Value, Decimal)
                                    End If
                                End If
                            End If

                            ''SI FVENCIMIENTO < FCOMPRA  PASO al siguiente -----> CUOTA ya Vencio
                            If Not (ldFpago < ioProyecto.FCompra OrElse ldCuotaTotal < Math.Round(ValorCuotaCorriente, 0) OrElse ldFVencimientoTrx < ioProyecto.FCompra) Then

                                ' Accepted only if neither the payment date nor the schedule due
                                ' date is before FCompra, and the amount is at least
                                ' ValorCuotaCorriente rounded to units. For example, 1234.6
                                ' requires 1235.
                                lbExiste = True
                                ' The capital sold is taken at the first accepted installment:
                                ' CapitalInicial for installment 1, otherwise the schedule Saldo
                                ' of the previous installment.
                                If Not lbPrimera Then
                                    If iCuota - 1 <= 0 Then
                                        lcCapitalInmediato = CapitalInicial
                                    Else
                                        lcCapitalInmediato = CType(loAmort.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuota - 1 & "']").Attributes("Saldo").Value, Double)
                                    End If
                                    lbPrimera = True
                                End If

                                ' A title is unsold only when a sale limit date is set (not
                                ' Nothing and not 1900/01/01) and the payment date falls after it.
                                If Not (ioProyecto.FechaLimiteVTA = Nothing OrElse ioProyecto.FechaLimiteVTA = CDate("1900/01/01") OrElse ldFpago <= ioProyecto.FechaLimiteVTA) Then
                                    loDPTitulo.Vendido = False
                                Else
                                    loDPTitulo.Vendido = True
                                End If

                                loDPTitulo.ValorTitulo = Math.Round(ldCuotaTotal, oloParametros.Decimales)

                                Dim lcVDesembolso As Decimal
                                Try
                                    ' PV returns a negative value for a positive future value,
                                    ' hence the *-1. For +INTERES, Tasa 0.24, title 1000 and lnI 2
                                    ' give 1000/1.02^2 = 961.17. In the default case, an annual
                                    ' rate over DiasVenta/ValorAnualidad years applies: Tasa 0.2
                                    ' over 90/360 gives 1000/1.2^0.25 ≈ 955.44. Any exception
                                    ' leaves lcVDesembolso at 0.
                                    Select Case ioProyecto.Metodologia.Trim.ToUpper
                                        Case "+INTERES", "+INTERESPRE"
                                            lcVDesembolso = Math.Round(PV(ao.Tasa / 12, lnI, 0, loDPTitulo.ValorTitulo) * -1, oloParametros.Decimales)
                                        Case "+INTERESXCAPITAL" 'METODOLOGIA 4
                                            ' +INTERESXCAPITAL discounts at the monthly equivalent
                                            ' of the annual rate. It then adds a second term for
                                            ' the interest on the days beyond 30 of the first
                                            ' processed installment, discounted at Interes/100.
                                            Dim li30 As Double = Math.Round(PV((1 + ao.Tasa) ^ (1 / 12) - 1, lnI, 0, loDPTitulo.ValorTitulo) * -1, oloParametros.Decimales)
                                            Dim li30a As Double = Math.Round(PV((Interes / 100), lnI, 0, loDPTitulo.ValorTitulo * ((1 + ao.Tasa) ^ (1 / 12) - 1) * (diasDescuento - 30) / 30) * -1, oloParametros.Decimales)
                                            lcVDesembolso = li30 + li30a
                                            '07-09-2011
                                        Case Else
                                            lcVDesembolso = Math.Round(PV(ao.Tasa, (loDPTitulo.DiasVenta / ioProyecto.ValorAnualidad), 0, loDPTitulo.ValorTitulo) * -1, oloParametros.Decimales)
                                    End Select

                                Catch ex As Exception
                                End Try
                                ' With negotiated four-per-thousand, the disbursement is reduced.
                                ' For one specific fondeador document it becomes VD/1.004 (1000
                                ' gives 996.02); for the others it becomes VD*0.996 (1000 gives
                                ' 996.00).
                                If ioProyecto.F4xmilNeg Then
                                    If ioProyecto.NDocFondeador.Equals("9002818503") Then
                                        loDPTitulo.VDesembolso = Math.Round(lcVDesembolso - ((lcVDesembolso - lcVDesembolso / 1.004)), oloParametros.Decimales)
                                    Else
                                        loDPTitulo.VDesembolso = Math.Round(lcVDesembolso - (lcVDesembolso * 0.004), oloParametros.Decimales)
                                    End If
                                Else
                                    loDPTitulo.VDesembolso = Math.Round(lcVDesembolso, oloParametros.Decimales)
                                End If

                                Try
                                    ' Interes uses the disbursement before the four-per-thousand
                                    ' reduction. AbonoK is the present value of the remaining
                                    ' (Plazo - Cuota + 1) level payments of a loan of
                                    ' CapitalInicial at Interes/100. For Plazo 12 and Cuota 1 it
                                    ' equals CapitalInicial. The double *-1 keeps Pmt's negative
                                    ' sign so PV comes out positive.
                                    loDPTitulo.Interes = Math.Round((loDPTitulo.ValorTitulo - lcVDesembolso), oloParametros.Decimales)
                                    loDPTitulo.AbonoK = PV((Interes / 100), (Plazo - loDPTitulo.Cuota + 1), 0, Pmt((Interes / 100), Plazo, Math.Round(CapitalInicial, oloParametros.Decimales), 0, DueDate.EndOfPeriod) * -1 * -1, DueDate.EndOfPeriod)
                                    loDPTitulo.InteresKI = (loDPTitulo.ValorTitulo - loDPTitulo.AbonoK)
                                    loDPTitulo.FReserva = Math.Round(loDPTitulo.VDesembolso * (ioProyecto.PFR1 / 100), oloParametros.Decimales)
                                    '                    2.3 Cálculo XMil Contable (XMC):     (XMC) = VD * 0.004
                                    'Si el Negocio tiene 4xMil en SI entoces el XMil Diferido Negocio (XMD= VD-VD/1.004), los cálculos quedaría así: 2.4 Cálculo XMil Diferido Negocio (XMD):     (XMD) = VD - (VD/1.004)
                                    If ioProyecto.NDocFondeador.Equals("9002818503") Then
                                        loDPTitulo.XMil = Math.Round(lcVDesembolso - (lcVDesembolso / 1.004), oloParametros.Decimales)
                                    ElseIf ioProyecto.NDocFondeador.Equals("8001201843") Then
                                        loDPTitulo.XMil = Math.Round(lcVDesembolso - loDPTitulo.FReserva, oloParametros.Decimales) * 0.004
                                    Else
                                        loDPTitulo.XMil = Math.Round(lcVDesembolso * 0.004, oloParametros.Decimales)
                                    End If

                                    ' XMil becomes a title cost only when the four-per-thousand is
                                    ' negotiated.
                                    If ioProyecto.F4xmilNeg Then
                                        loDPTitulo.Costos = loDPTitulo.XMil
                                    Else
                                        loDPTitulo.Costos = 0
                                    End If
                                    loDPTitulo.FReserva = Math.Round(loDPTitulo.VDesembolso * (ioProyecto.PFR1 / 100), oloParametros.Decimales)
                                    ' FReserva2 discounts the title at PFR2 percent over the same
                                    ' fractional year as the default pricing. A title with PFR2
                                    ' equal to 0 clears the running total.
                                    If ioProyecto.PFR2 <> 0 Then
                                        loDPTitulo.FReserva2 = Math.Round(PV(ioProyecto.PFR2 / 100, (loDPTitulo.DiasVenta / ioProyecto.ValorAnualidad), 0, loDPTitulo.ValorTitulo) * -1, oloParametros.Decimales)
                                        ldFReserva2 += loDPTitulo.FReserva2
                                    Else
                                        loDPTitulo.FReserva2 = 0
                                        ldFReserva2 = 0
                                    End If

                                Catch ex As Exception
                                End Try

                                ' Capital comes from the schedule row; Seguro is copied only when
                                ' the attribute exists and is numeric, otherwise it stays at its
                                ' default.
                                loDPTitulo.Capital = Math.Round(CDbl(loAmort.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iCuota & "']").Attributes.GetNamedItem("Capital").Value), oloParametros.Decimales)
                                If Not loAmort.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iCuota & "']").Attributes.GetNamedItem("Seguro") Is Nothing AndAlso _
                                IsNumeric(loAmort.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iCuota & "']").Attributes.GetNamedItem("Seguro").Value) Then
                                    loDPTitulo.Seguro = Math.Round(CDbl(loAmort.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iCuota & "']").Attributes.GetNamedItem("Seguro").Value), oloParametros.Decimales)
                                End If

                                Dim loDocNotas As New XmlDocument
                                Dim lsURL As String = String.Empty
                                ' Optional SpreadsheetML notes file stored at
                                ' Notas\IdLorrinix\Descripcion.xml. The Fianza value is the second
                                ' cell of the Presentacion row whose first cell reads 'Fianza'.
                                If aoStorage.existe("Notas\" & IdLorrinix.Trim & "\" & Descripcion.Trim & ".xml", lsURL) Then
                                    loDocNotas = aoStorage.getXML("Notas\" & IdLorrinix.Trim & "\" & Descripcion.Trim & ".xml", lsURL)
                                    Dim manager As New XmlNamespaceManager(loDocNotas.NameTable)
                                    manager.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                                    Dim iOffset As Integer = 0
                                    Dim ldReserva2 As XmlNode = loDocNotas.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='Fianza']", manager)
                                    If Not ldReserva2 Is Nothing Then
                                        If Not ldReserva2.ChildNodes(1) Is Nothing Then
                                            If ldReserva2.ChildNodes(1).HasChildNodes Then
                                                loDPTitulo.Fianza = ldReserva2.ChildNodes(1).ChildNodes(0).InnerText
                                            End If
                                        End If
                                    End If
                                    ' The Titulos row is matched by lnI, the position among
                                    ' remaining installments, not by installment number. By cell
                                    ' index: 1 issue date, 2 due date, 3 bank, 4 bank code, 5
                                    ' account, 7 cheque number and 9 document type. A row with
                                    ' only 9 cells shifts the last two down by one. ChildNodes
                                    ' returns Nothing for an index past the end.
                                    Dim oRowTitulo As XmlNode = loDocNotas.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='" & lnI.ToString & "']", manager)
                                    If Not oRowTitulo Is Nothing Then
                                        If oRowTitulo.ChildNodes.Count = 9 Then iOffset = 1
                                        If Not oRowTitulo.ChildNodes(9 - iOffset) Is Nothing Then
                                            If oRowTitulo.ChildNodes(9 - iOffset).HasChildNodes Then loDPTitulo.TDocumento = oRowTitulo.ChildNodes(9 - iOffset).ChildNodes(0).InnerText
                                        End If

                                        If oRowTitulo.ChildNodes(7 - iOffset).HasChildNodes Then loDPTitulo.NoCheque = oRowTitulo.ChildNodes(7 - iOffset).ChildNodes(0).InnerText
                                        If Not oRowTitulo.ChildNodes(5) Is Nothing Then
                                            If oRowTitulo.ChildNodes(5).HasChildNodes Then loDPTitulo.CuentaB = oRowTitulo.ChildNodes(5).ChildNodes(0).InnerText
                                        End If
                                        If Not oRowTitulo.ChildNodes(3) Is Nothing Then
                                            If oRowTitulo.ChildNodes(3).HasChildNodes Then loDPTitulo.Banco = oRowTitulo.ChildNodes(3).ChildNodes(0).InnerText
                                        End If
                                        If Not oRowTitulo.ChildNodes(4) Is Nothing Then
                                            If oRowTitulo.ChildNodes(4).HasChildNodes Then loDPTitulo.CodBanco = oRowTitulo.ChildNodes(4).ChildNodes(0).InnerText
                                        End If
                                        If oRowTitulo.ChildNodes(1).HasChildNodes Then loDPTitulo.FEmisionC = CDate(oRowTitulo.ChildNodes(1).ChildNodes(0).InnerText)
                                        If oRowTitulo.ChildNodes(2).HasChildNodes Then loDPTitulo.FVencimientoC = CDate(oRowTitulo.ChildNodes(2).ChildNodes(0).InnerText)
                                    End If

                                End If
                                ' Days expressed in 365-day years to 4 decimals, e.g. 90 gives
                                ' 0.2466.
                                loDPTitulo.Anualizado = System.Math.Round(loDPTitulo.DiasVenta / 365, 4)

                                ' Unsold titles are marked "P" and added to the NoVendido totals.
                                ' Each one also adds its own CPROPIAS block, with due date and
                                ' value, to the flow XML. The title's VNegociado is the running
                                ' unsold total at that point.
                                If loDPTitulo.Vendido = False Then
                                    loDPTitulo.TipoF = "P"
                                    ao.VNegociadoNV = Math.Round(ao.VNegociadoNV + loDPTitulo.VDesembolso, oloParametros.Decimales)
                                    ao.NoVendidoXMil = Math.Round(ao.NoVendidoXMil + loDPTitulo.XMil, oloParametros.Decimales)
                                    ao.NoVendidoInteres = Math.Round(ao.NoVendidoInteres + loDPTitulo.Interes, oloParametros.Decimales)
                                    ao.NoVendidoKPropio = Math.Round(ao.NoVendidoKPropio + loDPTitulo.Capital, oloParametros.Decimales)
                                    ao.NoVendidoSPropio = Math.Round(ao.NoVendidoSPropio + loDPTitulo.Seguro, oloParametros.Decimales)
                                    ao.TotalXCuotaNoVendido = Math.Round(ao.TotalXCuotaNoVendido + loDPTitulo.ValorTitulo, oloParametros.Decimales)
                                    ao.NoAbonoK += loDPTitulo.AbonoK
                                    ao.NoInteresKI += loDPTitulo.InteresKI
                                    loDPTitulo.VNegociado = ao.VNegociadoNV
                                    sXMLFlujo &= "<CPROPIAS>"
                                    sXMLFlujo &= "<CPROPIA FVENCIMIENTO='" & loDPTitulo.FVencimiento & "' VALOR='" & loDPTitulo.ValorTitulo & "'/>"
                                    sXMLFlujo &= "</CPROPIAS>"
                                Else
                                    ' Sold titles are marked "F" and added to the sold totals and
                                    ' to the count; the title's VNegociado is the running sold
                                    ' total.
                                    loDPTitulo.TipoF = "F"
                                    ao.VendidoKPropio = Math.Round(ao.VendidoKPropio + loDPTitulo.Capital, oloParametros.Decimales)
                                    ao.VendidoSPropio = Math.Round(ao.VendidoSPropio + loDPTitulo.Seguro, oloParametros.Decimales)
                                    ao.VendidoXMil = Math.Round(ao.VendidoXMil + loDPTitulo.XMil, oloParametros.Decimales)
                                    ao.VendidoInteres = Math.Round(ao.VendidoInteres + loDPTitulo.Interes, oloParametros.Decimales)
                                    ao.CantidadVendidos = Math.Round(ao.CantidadVendidos + 1, oloParametros.Decimales)
                                    ao.TotalXCuotaVendido = Math.Round(ao.TotalXCuotaVendido + loDPTitulo.ValorTitulo, oloParametros.Decimales)
                                    ao.VNegociadoV = Math.Round(ao.VNegociadoV + loDPTitulo.VDesembolso, oloParametros.Decimales)
                                    ao.AbonoK += loDPTitulo.AbonoK
                                    ao.InteresKI += loDPTitulo.InteresKI
                                    loDPTitulo.VNegociado = ao.VNegociadoV
                                End If
                                lTit.Add(loDPTitulo)
                                ' The next date is always computed from ioProyecto.FPPago plus
                                ' lcMes months, so a weekend or holiday shift on one installment
                                ' does not carry into the next one.
                                ldFpago = ioProyecto.FPPago.AddMonths(lcMes)
                                lcMes += 1
                            Else
                                ' In CUOTA mode, rejected installments before the first accepted
                                ' one push both ldFpago and ioProyecto.FPPago forward one month.
                                ' The project's first payment date thus lands on the first sold
                                ' installment.
                                If Not (sTipoPago Is Nothing OrElse sTipoPago.Trim.Equals(String.Empty)) Then
                                    Select Case sTipoPago.ToUpper
                                        Case "HEREDADA" 'Se toma la informacion de la 573
                                        Case "CUOTA"
                                            If Not lbExiste Then
                                                ldFpago = ldFpago.AddMonths(1)
                                                ioProyecto.FPPago = ldFpago
                                            End If
                                        Case Else
                                    End Select
                                End If

                            End If
                        End If
                    Else
                        If Not (sTipoPago Is Nothing OrElse sTipoPago.Trim.Equals(String.Empty)) Then
                            Select Case sTipoPago.ToUpper
                                Case "HEREDADA" 'Se toma la informacion de la 573
                                Case "CUOTA"
                                    If Not lbExiste Then
                                        ldFpago = ldFpago.AddMonths(1)
                                        ioProyecto.FPPago = ldFpago
                                    End If
                                Case Else
                            End Select
                        End If

                    End If
siguiente:

                Next
                ' Proceso chooses how the global reserve is computed. Case 1 takes PFR1 percent of
                ' the sold value. Case 2 works out to PFR1/1.16 whenever titles were sold. Cases 3
                ' and 4 multiply by PFR1 directly. Case 5 is zero. Any other value leaves
                ' ao.FReserva unchanged.
                ao.FReserva2 = ldFReserva2
                Select Case ioProyecto.Proceso
                    Case 1
                        ao.FReserva = Math.Round(ao.VNegociadoV * (ioProyecto.PFR1 / 100), oloParametros.Decimales)
                    Case 2
                        If ao.CantidadVendidos <> 0 Then ao.FReserva = Math.Round((ioProyecto.PFR1 / ao.CantidadVendidos) * ao.CantidadVendidos / 1.16, oloParametros.Decimales)
                    Case 3
                        ao.FReserva = Math.Round((ao.VNegociadoV + ao.VendidoXMil) * ioProyecto.PFR1, oloParametros.Decimales)
                    Case 4
                        ao.FReserva = Math.Round(ao.ValorCuota * ao.CantidadVendidos * ioProyecto.PFR1, oloParametros.Decimales)
                    Case 5
                        ao.FReserva = 0
                End Select

                If ioProyecto.NDocFondeador <> "9002818503" Then
                    lcCostoXMilAvalado = Math.Round(ao.VNegociadoV * 0.05, oloParametros.Decimales)
                End If


                ' The sold value is reduced by daily interest for the days between one month
                ' before FPPago and FCompra. With +INTERES, tasa 0.24, 10 days and 100000 give
                ' 100000*10*0.02/30 = 666.67. The other two use the captured capital, and
                ' +INTERESPRE uses the Interes percentage. The tasa argument is used, so tasa 0
                ' gives no reduction.
                Select Case ioProyecto.Metodologia.Trim.ToUpper
                    Case "+INTERES"
                        Dim lcDate As Date = ioProyecto.FPPago
                        Dim lcFCompra As Date = ioProyecto.FCompra
                        Dim ldDia As Integer = CInt(DateDiff("D", lcDate.AddMonths(-1), lcFCompra))
                        lcValorAUM1 = ao.VNegociadoV * ldDia * CType((tasa / 12) / 30, Double)
                        ao.VNegociadoV = ao.VNegociadoV - lcValorAUM1
                    Case "+INTERESXCAPITAL"
                        Dim lcDate As Date = ioProyecto.FPPago
                        Dim lcFCompra As Date = ioProyecto.FCompra
                        Dim ldDia As Integer = CInt(DateDiff("D", lcDate.AddMonths(-1), lcFCompra))
                        '08-01-2011
                        lcValorAUM1 = CDbl(lcCapitalInmediato * ldDia * ((tasa / 12) / 30))
                        ao.VNegociadoV = ao.VNegociadoV - lcValorAUM1
                    Case "+INTERESPRE"
                        Dim lcDate As Date = ioProyecto.FPPago
                        Dim lcFCompra As Date = ioProyecto.FCompra
                        Dim ldDia As Integer = CInt(DateDiff("D", lcDate.AddMonths(-1), lcFCompra))
                        lcValorAUM1 = lcCapitalInmediato * ldDia * (Interes / 100 / 30)
                        ao.VNegociadoV = ao.VNegociadoV - lcValorAUM1
                End Select


                ' Totals are sold plus unsold, with the sold value taken after the day-interest
                ' reduction.
                ao.VTotalNegociado = ao.VNegociadoV + ao.VNegociadoNV
                ao.TotalKPropio = ao.VendidoKPropio + ao.NoVendidoKPropio
                ao.TotalSPropio = ao.VendidoSPropio + ao.NoVendidoSPropio
                ao.TotalINV = ao.VendidoInteres + ao.NoVendidoInteres
                ao.TotalXMilV = ao.VendidoXMil + ao.NoVendidoXMil

                Dim lcAnterior As Double = ao.VNegociadoV
                Dim ldASUM1 As Double = ldCapitalConsignar
                Dim lcCont As Integer = 1
                Dim lcAnterior2 As Integer = 0
                ' Each title's CapitalVencimiento is the previous remaining amount minus
                ' calcularCapitalVencimiento at its due date, taken in list order. Both values are
                ' held as Integer, so they are rounded to whole units.
                Dim lcActual As Integer = CInt(ao.VNegociadoV)

                For Each oTitulo As PrisaDex.DPTitulos In lTit
                    lcAnterior2 = Math.Round(calcularCapitalVencimiento(ioProyecto.Metodologia.Trim.ToUpper, ao.Tasa, oTitulo.FVencimiento, ao.FPPago, lTit.Count, lTit), oloParametros.Decimales)
                    oTitulo.CapitalVencimiento = lcActual - lcAnterior2
                    lcActual = lcAnterior2
                    lcCont += 1
                Next

                ao.TDocF = ioProyecto.TDocFondeador
                ao.NDocF = ioProyecto.NDocFondeador
                ao.Ctivo = CType(ioProyecto, PrisaDex.Proyecto).Ctivo
                ao.CodCtivo = CStr(CType(ioProyecto, PrisaDex.Proyecto).CodCtivo)
                ao.IdPrestamo = CDbl(IdPrestamo)
                ao.FPPago = ioProyecto.FPPago
                ao.PRetenida = ioProyecto.PRetenida
                ' Spread is the sold value minus the capital outstanding at the first accepted
                ' installment.
                ao.CapitalVendido = lcCapitalInmediato
                ao.Spread = ao.VNegociadoV - lcCapitalInmediato

                ' An empty account leaves IdCuentaDestino unset; any other text must convert with
                ' CLng.
                If Not (isCuentaDestino = "") Then
                    ao.IdCuentaDestino = CLng(isCuentaDestino)
                End If
                ao.SpreadRet = getSpreadRet(aoFondeador.MetodologiaSpread, ao, ioProyecto.FCompra, loAmort, Nothing, lTit)

                Dim ldCalculo As Double = 0
                Dim ldSpread As Double = 0
                Dim ldCondicionadoVencido As Double = 0
                ' The summed FReserva2 is recomputed only when it is nonzero. For one fondeador it
                ' becomes (VNegociadoV - FReserva - AbonoK) * PFR2 percent; otherwise it becomes
                ' VNegociadoV minus the summed discounted values.
                If ao.FReserva2 <> 0 Then
                    If ioProyecto.NDocFondeador = "90006046912" Then
                        ao.FReserva2 = Math.Round(((ao.VNegociadoV - ao.FReserva - ao.AbonoK) * (ioProyecto.PFR2 / 100)), oloParametros.Decimales)
                    Else
                        ao.FReserva2 = Math.Round(ao.VNegociadoV - ao.FReserva2, oloParametros.Decimales)
                    End If
                End If

                ' VCONSIGNAR = VNegociadoV - AbonoK + rounded AVAL discount - FReserva, minus
                ' FReserva2 when nonzero, minus VendidoXMil when F4xmilCont is set. For example,
                ' 100000 - 60000 + 500 - 5000 - 400 = 35100.
                If ioProyecto.F4xmilCont Then
                    If ao.FReserva2 <> 0 Then
                        ldCalculo = Math.Round((ao.VNegociadoV - ao.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva - ao.FReserva2 - ao.VendidoXMil), oloParametros.Decimales)
                    Else
                        ldCalculo = Math.Round((ao.VNegociadoV - ao.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva - ao.VendidoXMil), oloParametros.Decimales)
                    End If
                Else
                    If ao.FReserva2 <> 0 Then
                        ldCalculo = Math.Round((ao.VNegociadoV - ao.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva - ao.FReserva2), oloParametros.Decimales)
                    Else
                        ldCalculo = Math.Round((ao.VNegociadoV - ao.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva), oloParametros.Decimales)
                    End If
                End If


                ' The VendidoXMil saldo is reported only when the four-per-thousand is accounted;
                ' otherwise it is 0.
                If ioProyecto.F4xmilCont Then
                    ldSpread = Math.Round(ao.VendidoXMil, oloParametros.Decimales)
                Else
                    ldSpread = 0
                End If

                ' For a CREADO loan, the dealer value subtracts CapitalInicial, adds the AVAL
                ' discount, and removes the reserves and, when accounted, the XMil. The nonzero
                ' FReserva2 case subtracts (VNegociadoV - FReserva2). Any other state uses
                ' VNegociadoV - FReserva. IdEstado is only end-trimmed and compared
                ' case-sensitively here.
                Select Case IdEstado.TrimEnd()
                    Case "CREADO"
                        If ioProyecto.F4xmilCont Then
                            If ao.FReserva2 <> 0 Then
                                ldCondicionadoVencido = Math.Round(ao.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva - (ao.VNegociadoV - ao.FReserva2) - ao.VendidoXMil, oloParametros.Decimales)
                            Else
                                ldCondicionadoVencido = Math.Round(ao.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva - ao.VendidoXMil, oloParametros.Decimales)
                            End If
                        Else
                            If ao.FReserva2 <> 0 Then
                                ldCondicionadoVencido = Math.Round(ao.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva - (ao.VNegociadoV - ao.FReserva2), oloParametros.Decimales)
                            Else
                                ldCondicionadoVencido = Math.Round(ao.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - ao.FReserva, oloParametros.Decimales)
                            End If
                        End If
                    Case Else
                        ldCondicionadoVencido = Math.Round(ao.VNegociadoV - ao.FReserva, oloParametros.Decimales)
                End Select

                ''llenado Saldos
                Dim loTrx As New XmlDocument

                ' TRX document read by getXMLFlujos: accounts, memos, third parties, saldos, then
                ' the unsold CPROPIAS blocks. Numbers are concatenated with the current culture's
                ' default formatting.
                sTrx = "<TRX>"

                sTrx &= "<CUENTAS>"
                sTrx &= "<CUENTA TIPO='IdDestino' VALOR='" & isCuentaDestino & "' />"
                sTrx &= "<CUENTA TIPO='IdCuentaFR' VALOR='" & ioProyecto.CuentaFR & "' />"
                sTrx &= "<CUENTA TIPO='IdCuentaFR2' VALOR='" & ioProyecto.CuentaFR2 & "' />"
                sTrx &= "</CUENTAS>"
                sTrx &= "<MEMOS>"
                sTrx &= "<MEMO TIPO='CuentaCNC' VALOR='' />"
                sTrx &= "</MEMOS>"
                sTrx &= "<TERCEROS>"
                sTrx &= "<TERCERO TIPO='IUEmpresa' VALOR=''/>"
                sTrx &= "</TERCEROS>"

                sTrx &= "<SALDOS>"
                sTrx &= "<SALDO TIPO='VTotalNegociado' VALOR='" & ao.VTotalNegociado & "'/>"
                sTrx &= "<SALDO TIPO='NoVendidoXMil' VALOR='" & ao.NoVendidoXMil & "'/>"
                sTrx &= "<SALDO TIPO='VNegociadoV' VALOR='" & ao.VNegociadoV & "'/>"
                sTrx &= "<SALDO TIPO='AbonoK' VALOR='" & ao.AbonoK & "'/>"
                sTrx &= "<SALDO TIPO='InteresK' VALOR='" & ao.InteresKI & "'/>"
                sTrx &= "<SALDO TIPO='VendidoKPropio' VALOR='" & ao.VendidoKPropio & "'/>"
                sTrx &= "<SALDO TIPO='VendidoXMil' VALOR='" & ldSpread & "'/>"
                sTrx &= "<SALDO TIPO='TotalXMilV' VALOR='" & ao.TotalXMilV & "'/>"
                sTrx &= "<SALDO TIPO='VendidoInteres' VALOR='" & ao.VendidoInteres & "'/>"
                sTrx &= "<SALDO TIPO='TotalINV' VALOR='" & ao.TotalINV & "'/>"
                sTrx &= "<SALDO TIPO='NoVendidoInteres' VALOR='" & ao.NoVendidoInteres & "'/>"
                sTrx &= "<SALDO TIPO='NoInteresKI' VALOR='" & ao.NoInteresKI & "'/>"
                sTrx &= "<SALDO TIPO='FReserva' VALOR='" & ao.FReserva & "'/>"
                sTrx &= "<SALDO TIPO='VCONSIGNAR' VALOR='" & ldCalculo & "'/>"
                sTrx &= "<SALDO TIPO='VConcesionario' VALOR='" & ldCondicionadoVencido & "'/>"
                ' FReserva2 is rounded to 2 places here, while FReservaKI uses
                ' oloParametros.Decimales.
                sTrx &= "<SALDO TIPO='FReserva2' VALOR='" & Math.Round(ao.FReserva2, 2) & "'/>"
                sTrx &= "<SALDO TIPO='FReserva' VALOR='" & Math.Round(ao.FReserva2, 2) & "'/>"
                sTrx &= "<SALDO TIPO='FReservaKI' VALOR='" & Math.Round(ao.FReserva + Math.Round(ao.FReserva2, oloParametros.Decimales), oloParametros.Decimales) & "'/>"
                ' FReservaGlobal is a flat 5% of the sold negotiated value.
                sTrx &= "<SALDO TIPO='FReservaGlobal' VALOR='" & Math.Round(ao.VNegociadoV * 0.05, oloParametros.Decimales) & "'/>"
                sTrx &= "<SALDO TIPO='CVendidas' VALOR='" & ao.CantidadVendidos & "'/>"
                sTrx &= "</SALDOS>"
                sTrx += sXMLFlujo
                sTrx &= "</TRX>"
                loTrx.LoadXml(sTrx)
                ' The class-level fondeador identifiers are overwritten with the project's values.
                TDocFondeador = ioProyecto.TDocFondeador
                NDocFondeador = ioProyecto.NDocFondeador

                Dim loTitulos As New XmlDocument

                Dim oDoc As XmlDocument
                Dim ser As XmlSerializer
                ' The title list is serialized through a memory stream and loaded into an
                ' XmlDocument, then its children are moved under a TITULOS root.
                ser = New XmlSerializer(GetType(List(Of PrisaDex.DPTitulos)))
                Dim mStream As New MemoryStream()
                Try
                    ser.Serialize(mStream, lTit)
                    mStream.Flush()
                    mStream.Seek(0, SeekOrigin.Begin)
                    loTitulos.Load(mStream)
                Finally
                    If Not mStream Is Nothing Then CType(mStream, IDisposable).Dispose()
                End Try

                loTitulos.LoadXml("<TITULOS>" & loTitulos.DocumentElement.InnerXml & "</TITULOS>")
                ' If no installment was accepted, an error response is returned and the project is
                ' left without a new detail.
                If Not loTitulos.DocumentElement.HasChildNodes Then
                    oDoc = New XmlDocument
                    oDoc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>No existen flujos a vender para el credito ingresado</DESCRIPCION></RESPUESTA>")
                    Return oDoc
                End If
                ''ANTES DE HACER LA TRX. YO DEBO DE HABER CREADO EL FLUJO
                ao.XMLFlujos = getXMLFlujos(ioNodoTrxProducto, loTrx, ioListaCuentas).OuterXml
                ' The generated flows and the titles XML are kept as strings on the detail.
                ao.XMLTrx = loTitulos.OuterXml


                ao.CodCtivo = CStr(CType(ioProyecto, PrisaDex.Proyecto).CodCtivo)
                ao.Proyecto = ioProyecto.Proyecto
                ' A project with rate adjustment is stored as not fixed-rate, and vice versa.
                If ioProyecto.AplicaAjuste Then
                    ao.tasaFija = False
                Else
                    ao.tasaFija = True
                End If
                ao.PuntosDTF = ioProyecto.PuntosDTF
                ' The DTF for the purchase date is stored with the detail; any lookup or
                ' conversion failure stores 0.
                Try
                    'Guardar la dtf registrada para la fecha de compra
                    ao.DTF = CDec(aoFRN.getDTFxFecha(ioProyecto.FCompra))
                Catch ex As Exception
                    ao.DTF = 0
                End Try

                ' The new detail is added to the project and registered through registrarCambioV3
                ' before the project is serialized.
                If Not ao Is Nothing Then
                    ioProyecto.Detalle.Add(ao)
                    registrarCambioV3(ao, ioProyecto)
                End If

                ' The returned document is the whole ProyVentas, including the new detail and any
                ' FPPago change made in CUOTA mode.
                Dim loProyecto2 As New XmlDocument ' Creating an XmlDocument
                Dim ser2 As XmlSerializer
                ser2 = New XmlSerializer(GetType(PrisaDex.ProyVentas)) ' Creating the serializer
                Dim streamProyecto As New MemoryStream ' Creating a stream for the serializer
                Try
                    ser2.Serialize(streamProyecto, ioProyecto) ' Serializing the object
                    streamProyecto.Flush() ' Rebuilds the object's contents to the stream
                    streamProyecto.Seek(0, SeekOrigin.Begin) ' Goes to start of the object in the stream
                    loProyecto2.Load(streamProyecto) ' Loads the object in the stream to the XmlDocument
                Finally ' This statement ensures that the stream is closed even if an exception occurs
                    If Not streamProyecto Is Nothing Then CType(streamProyecto, IDisposable).Dispose()
                End Try

                Return loProyecto2

            End If
        Catch ex As Exception
            ' Any failure, including a rollback-free exit after the commit, is rethrown to the
            ' caller.
            Throw ex
        End Try
    End Function
End Class
