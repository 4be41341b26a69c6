' Builds the sale detail for selling one loan's remaining installments to a funder, and returns
' it. It first runs a real amortization with the capital balance temporarily reset. It then walks
' each remaining installment to get its due date, day count, discounted negotiated value,
' 4-per-thousand charge, interest and reserves, and totals them into a Prestamos object split into
' sold and unsold parts. After the loop it adjusts the sold value by methodology, sets the reserve
' by process type, and derives the spread and each installment's capital at maturity. Along the
' way it reads and changes instance state such as PRSTMSSALDOS, ValorCuotaCorriente, Interes,
' oFestivos and gsFFestivo, and it adds its totals onto the ByRef ProyVentas.
Imports PrisaDex
Imports System.Data.SqlClient
Imports ElraZo

Partial Public Class PRSTSM

    ''' <summary>
    ''' dtasa is used unchanged as the discount rate Tasa but stored divided by 100 in oPre.Tasa.
    ''' The loop runs Plazo - iCuotaV times. redondea lowers the instance's ValorCuotaCorriente by 1
    ''' for good. When bAplicaActualizacion is True, the PRSTMSSALDOS values are neither overwritten
    ''' nor restored.
    ''' </summary>
    Public Function registrarDetalleVenta(ByVal dtasa As Decimal, ByRef oProyVenta1 As ProyVentas, sFPPago As String, sFPInicial As String, sModeloVenta As String,
                                          sCDestino As String, oCmdEjecutar As SqlCommand, Optional ByVal iCuotaV As Integer = 0, Optional ByVal redondea As Boolean = False, Optional dtf As Decimal = 0, Optional ByVal puntos As Decimal = 0, Optional ByVal dValorVPN As Decimal = 0, Optional bAplicaActualizacion As Boolean = False) As ProyVentasDetalle
        Dim oProyVentasDetalle As ProyVentasDetalle = New ProyVentasDetalle
        Dim o_FRNK As New FRNKatios(gsIdKatios)
        Dim oPre As Prestamos = New Prestamos
        oProyVenta1.FPPago = sFPPago
        ' The implicit String-to-Date conversion follows the current culture and throws
        ' InvalidCastException if sFPPago cannot be parsed.
        Dim dFinicial As Date = sFPPago
        Dim lstTitulos As List(Of DPTitulos) = New List(Of DPTitulos)
        Dim dbSeguro As Double
        ' Insurance charge that is added to each installment's face value when oProyVenta1.Fseguro
        ' is set.
        dbSeguro = getCargo("SEGURO")
        Dim oError As Integer, oErrorEstado As String
        Dim Tasa As Decimal
        Dim oXMLFinal As System.Xml.XmlDocument = New System.Xml.XmlDocument
        oErrorEstado = ""
        oXMLFinal = o_FRNK.empresa_ProcesosV2("VENTA")
        ' Joins every non-empty SubEstadoOri attribute with commas. For values A and B the loop
        ' yields ",A,B", and TrimStart leaves "A,B".
        For Each Node As System.Xml.XmlNode In oXMLFinal.SelectNodes("/RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri != '']")
            oErrorEstado += "," + Node.Attributes.ItemOf("SubEstadoOri").InnerText()
        Next
        oErrorEstado = oErrorEstado.TrimStart(",")
        oError = 0
        If oError = 0 Then
            oPre.Consecionario = Asociado1
            oPre.Vendedor = Asociado2
            Dim oAMR As New Xml.XmlDocument
            Dim oAMO As New Xml.XmlDocument
            Dim dbSaldoInicial As Decimal
            ' For a loan in state CREADO, the balance is swapped for the original capital so the
            ' amortization is computed from the full loan. The saved value is put back just after
            ' the call, so these two blocks must stay around it.
            If IdEstado.ToUpper.Trim = "CREADO" Then
                dbSaldoInicial = PRSTMSSALDOS.SaldoCapital
                If bAplicaActualizacion = False Then
                    PRSTMSSALDOS.SaldoCapital = CapitalInicial
                End If
            End If
            Dim oParams As New Xml.XmlDocument
            Dim oParamsL As String
            ' FPG is FechaInicial plus Plazo months in yyyy/MM/dd form. For example, a 12-month
            ' loan gets the date one year after FechaInicial. The other attributes are fixed flags
            ' set to 1.
            oParamsL = "<PARAMETROS><ATRIBUTO ID='FPG'>" + FechaInicial.AddMonths(Plazo).ToString("yyyy/MM/dd") + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='EXTRACTO'>1</ATRIBUTO>"
            oParamsL += "<ATRIBUTO ID='FLAGS'>" + getFlagsDefecto(0, False, Nothing, 0, Nothing) + "</ATRIBUTO>"
            oParamsL += "</PARAMETROS>"
            oParams.LoadXml(oParamsL)
            ' The caller's SqlCommand is passed through, so the amortization runs on the same
            ' command as the rest of the sale.
            oAMO = getAmortizacionRealTrx(False, False, FechaInicial.AddMonths(Plazo), oCmdEjecutar, oParams, False, Nothing, True, False, False, Nothing, True, Nothing, False)
            If IdEstado.ToUpper.Trim = "CREADO" Then
                If bAplicaActualizacion = False Then
                    PRSTMSSALDOS.SaldoCapital = dbSaldoInicial
                End If
            End If

            ' Copies the AmortizacionAlDia content into its own document so later XPath starts at
            ' AmortizacionAlDia/Cuota. If the node is missing, oAMR stays empty and every Cuota
            ' lookup below finds nothing.
            If oAMO.SelectSingleNode("PRESTAMO/AmortizacionAlDia") IsNot Nothing Then
                oAMR = New Xml.XmlDocument
                oAMR.LoadXml("<AmortizacionAlDia>" + oAMO.SelectSingleNode("PRESTAMO/AmortizacionAlDia").InnerXml() + "</AmortizacionAlDia>")
            End If

            oPre.CapitalInicial = Math.Round(CapitalInicial, oloParametros.Decimales)
            oPre.Interes = Interes
            oPre.ValorAdmin = Math.Round(getValorAdmin(), oloParametros.Decimales)
            oPre.Producto = Producto
            oPre.IdUsuario = TDoc + "-" + NDoc
            oPre.IdPrestamo = IdPrestamo
            oPre.NoPrestamo = Ctivo
            oPre.Nombre = Descripcion
            oPre.Cantidad = Plazo
            oPre.ValorCuota = Math.Round(ValorCuotaTotal, oloParametros.Decimales)
            oPre.Desembolso = Math.Round(CapitalInicial, oloParametros.Decimales)
            oPre.FCompra = oProyVenta1.FCompra
            oPre.FPPago = sFPPago
            ' Stored as a fraction here. The PV calls below use Tasa, which is dtasa as received.
            oPre.Tasa = dtasa / 100
            oPre.AXMil = oProyVenta1.F4xmilNeg
            oPre.PFReserva = oProyVenta1.PFR1
            oPre.ModeloVenta = sModeloVenta
            oPre.DTF = dtf
            oPre.PuntosDTF = puntos
            Dim oFondeador As Fondeador = New Fondeador
            ' The funder is looked up by the combined "type-number" document key.
            oFondeador = o_FRNK.get_FondeadoreXDocumento(oProyVenta1.TDocFondeador + "-" + oProyVenta1.NDocFondeador)
            oPre.TDocFondeador = oFondeador.TipoDoc
            oPre.NDocFondeador = oFondeador.NoDoc
            oPre.PFReserva2 = oFondeador.FReserva2
            oPre.CuentaFR = oFondeador.CuentaFR
            oPre.CuentaFR2 = oFondeador.CuentaFR2
            ' Resets the accumulators that the installment loop adds to.
            oPre.TotalXMilV = 0
            oPre.FReserva = 0
            oPre.FReserva2 = 0
            oPre.VNegociadoV = 0
            oPre.VNegociadoNV = 0
            oPre.VTotalNegociado = 0
            oPre.Costos = 0
            oPre.Ingresos = 0
            Dim oDPrestamo As DPrestamo
            Dim lstDPrestamo As New List(Of DPrestamo)
            Dim dc As Double
            Dim dFVencimiento2, dVencGlobal As Date
            Dim dFAdquisicion As Date
            ' This date is fixed for the whole loop, so each later installment's day count grows.
            ' With DiasExactos it is one month before the first payment date; otherwise it is
            ' sFPInicial.
            If oFondeador.DiasExactos = True Then
                dFAdquisicion = sFPPago
                dFAdquisicion = dFAdquisicion.AddMonths(-1)
            Else
                dFAdquisicion = sFPInicial
            End If
            ' Candidate due date for the current installment. It is recomputed from sFPPago at the
            ' end of each pass.
            dVencGlobal = sFPPago
            Dim dc2 As Double = 0.0
            Dim iCuotaGlobal As Integer = 1
            ' An exact, case-sensitive match here, unlike the trimmed, upper-cased CREADO check.
            ' Numbering continues after the paid installments: 3 paid and iCuotaV 2 start at
            ' installment 6.
            If IdEstado = "ACTIVO" Then
                iCuotaGlobal = PRSTMSSALDOS.Cpagadas + 1
            End If
            Dim iPlazo2 As Integer = 0
            '---SPREAD
            Dim dbSaldoCapital As Double
            If iCuotaV <> 0 Then
                iCuotaGlobal = iCuotaGlobal + iCuotaV
            End If
            If (redondea) Then
                ValorCuotaCorriente = ValorCuotaCorriente - 1
            End If

            ' Face capital being sold. With no offset it is the full CapitalInicial; otherwise it
            ' is the amortization's Saldo at installment Cpagadas.
            If iCuotaV = 0 Then
                dbSaldoCapital = CapitalInicial
            Else
                ' When nothing has been paid, Cpagadas is set to iCuotaV just for this lookup. For
                ' example, iCuotaV 4 reads the Saldo of Cuota NoCuota='4'.
                If PRSTMSSALDOS.Cpagadas = 0 Then
                    If bAplicaActualizacion = False Then
                        PRSTMSSALDOS.Cpagadas = iCuotaV
                    End If
                End If

                ' Missing installments or a missing Saldo attribute stop the whole sale with an
                ' exception that names the installment and the loan.
                If oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & PRSTMSSALDOS.Cpagadas & "']") Is Nothing OrElse oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & PRSTMSSALDOS.Cpagadas & "']").Attributes("Saldo") Is Nothing Then
                    Throw New Exception("La cuota " & PRSTMSSALDOS.Cpagadas & " no se encuentra dentro de la amortizacion del crédito " & oPre.NoPrestamo)
                Else
                    dbSaldoCapital = oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & PRSTMSSALDOS.Cpagadas & "']").Attributes("Saldo").Value
                End If
                ' When bAplicaActualizacion is False, Cpagadas is set to 0 after the lookup
                ' whatever its earlier value was.
                If bAplicaActualizacion = False Then
                    PRSTMSSALDOS.Cpagadas = 0
                End If
            End If


            ' Holidays are loaded once per call and checked against every due date.
            oFestivos = o_FRNK.get_Festivos
            Tasa = dtasa
            Dim oTitulo As New DPTitulos
            Dim bPrimVenc As Boolean = False
            Dim dFirstDays As Integer
            ' x runs from 1 and has several uses: the period count for the +INTERES discounts, the
            ' month offset for the next due date, and the row key in the Titulos worksheet.
            For x As Integer = 1 To Plazo - iCuotaV
                oDPrestamo = New DPrestamo

                ' The installment takes the current global number, which is then advanced. Below,
                ' iCuotaGlobal - 1 is this installment and iCuotaGlobal is the next one.
                oDPrestamo.Cuota = iCuotaGlobal
                iCuotaGlobal = iCuotaGlobal + 1
                oDPrestamo.TDocumento = "PAGARE"
                oDPrestamo.TDocOrigen = TDoc
                oDPrestamo.NDocOrigen = NDoc
                oDPrestamo.Tasa = oProyVenta1.PTasa
                ' gsFFestivo moves with dVencGlobal so that buscaFestivo, which only receives a
                ' Festivos item, can compare against the current candidate date.
                gsFFestivo = dVencGlobal
                If oProyVenta1.Fhabiles = True Then
                    ' Rolls a due date forward to a business day. Saturday moves 2 days, Sunday 1,
                    ' and a holiday 1, then the date is checked again. A Saturday followed by a
                    ' Monday holiday therefore lands on Tuesday.
                    Do While (dVencGlobal.DayOfWeek = DayOfWeek.Sunday OrElse dVencGlobal.DayOfWeek = DayOfWeek.Saturday OrElse
                               oFestivos.Exists(New Predicate(Of Festivos)(AddressOf buscaFestivo)))
                        If dVencGlobal.DayOfWeek = DayOfWeek.Sunday Then
                            dVencGlobal = dVencGlobal.AddDays(1)
                            gsFFestivo = dVencGlobal
                        ElseIf dVencGlobal.DayOfWeek = DayOfWeek.Saturday Then
                            dVencGlobal = dVencGlobal.AddDays(2)
                            gsFFestivo = dVencGlobal
                        ElseIf oFestivos.Exists(New Predicate(Of Festivos)(AddressOf buscaFestivo)) = True Then
                            dVencGlobal = dVencGlobal.AddDays(1)
                            gsFFestivo = dVencGlobal
                        End If
                    Loop
                    oDPrestamo.FVencimiento = dVencGlobal
                Else
                    oDPrestamo.FVencimiento = dVencGlobal
                End If
                ' With Anualidad "1" the day count uses the 30/360 convention; otherwise it is the
                ' actual number of calendar days.
                If oFondeador.Anualidad = "1" Then
                    Dim dias360 As New Days360
                    oDPrestamo.Dias = dias360.Days360(dFAdquisicion, oDPrestamo.FVencimiento, True)
                Else
                    oDPrestamo.Dias = DateDiff(DateInterval.Day, dFAdquisicion, oDPrestamo.FVencimiento)
                End If
                ' Rounds the day count to the nearest multiple of 30. Math.Round rounds halves to
                ' even, so 47 becomes 60, 45 becomes 60 and 75 becomes 60.
                If oFondeador.DiasExactos = True Then
                    If oDPrestamo.Dias Mod 30 <> 0 Then
                        iPlazo2 = Math.Round(oDPrestamo.Dias / 30)
                        oDPrestamo.Dias = iPlazo2 * 30
                    End If
                End If
                ' Keeps the first installment's day count, which the +INTERESXCAPITAL formula uses
                ' for the extra first-period days.
                If bPrimVenc = False Then
                    dFirstDays = oDPrestamo.Dias
                    bPrimVenc = True
                End If

                ' An installment stays unsold only when the funder has a limit date that is not
                ' the 1900/01/01 marker and the acquisition date is after it. Because
                ' dFAdquisicion does not change, every installment gets the same result.
                If (oFondeador.FechaLimiteVTA <> Nothing AndAlso
                    oFondeador.FechaLimiteVTA <> "1900/01/01" AndAlso dFAdquisicion > oFondeador.FechaLimiteVTA) Then
                    oDPrestamo.Vendido = False
                Else
                    oDPrestamo.Vendido = True
                End If

                If oProyVenta1.Fseguro = True Then
                    oDPrestamo.Valor = Math.Round(ValorCuotaCorriente + dbSeguro, oloParametros.Decimales)
                Else
                    oDPrestamo.Valor = Math.Round(ValorCuotaCorriente, oloParametros.Decimales)
                End If
                Dim VNegociado As Decimal
                Try
                    ' +INTERES discounts the face value x months at Tasa/12. For example, Tasa
                    ' 0.24, x 2 and Valor 1000 give 1000 / 1.02^2 = 961.17.
                    Select Case oProyVenta1.Metodologia.Trim.ToUpper()
                        Case "+INTERES", "+INTERESPRE"
                            VNegociado = Math.Round(-PV(Tasa / 12, x, 0, oDPrestamo.Valor, DueDate.EndOfPeriod), 2)
                        Case "+INTERESXCAPITAL"
                            Dim Metodologia2, Metodologia3 As Double
                            ' Discounts at the effective monthly rate derived from the annual
                            ' Tasa. It then adds a second discounted amount for the interest on
                            ' the first-period days beyond 30, which is zero when dFirstDays is
                            ' 30.
                            Metodologia2 = Math.Round(-PV((1 + Tasa) ^ (0.08333333333333333) - 1, x, 0, oDPrestamo.Valor, DueDate.EndOfPeriod), oloParametros.Decimales)
                            Metodologia3 = Math.Round(-PV(Interes / 100, x, 0, oDPrestamo.Valor * ((1 + Tasa) ^ (0.08333333333333333) - 1) * (dFirstDays - 30) / 30, DueDate.EndOfPeriod), oloParametros.Decimales)
                            VNegociado = Metodologia2 + Metodologia3
                        Case "VAD"
                            ' VAD takes the capital amortized by this installment: the Saldo at
                            ' this installment minus the Saldo at the next one. When only the next
                            ' exists, it uses the original capital instead. When neither exists,
                            ' nothing is assigned, and this loop-body local keeps its value from
                            ' the previous pass.
                            If oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaGlobal & "']") IsNot Nothing AndAlso oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaGlobal - 1 & "']") IsNot Nothing Then
                                VNegociado = oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaGlobal - 1 & "']").Attributes("Saldo").Value - oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaGlobal & "']").Attributes("Saldo").Value
                            ElseIf oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaGlobal & "']") IsNot Nothing Then
                                VNegociado = oPre.CapitalInicial - oAMR.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaGlobal & "']").Attributes("Saldo").Value
                            End If
                        Case Else
                            ' Annual compounding over Dias/360 or Dias/365. For example, Tasa
                            ' 0.12, 180 days and base 360 give 1000 / 1.12^0.5 = 944.91.
                            If oProyVenta1.Anualidad = 1 Then
                                VNegociado = Math.Round(-PV(Tasa, oDPrestamo.Dias / 360, 0, oDPrestamo.Valor, DueDate.EndOfPeriod), oloParametros.Decimales)
                            Else
                                VNegociado = Math.Round(-PV(Tasa, oDPrestamo.Dias / 365, 0, oDPrestamo.Valor, DueDate.EndOfPeriod), oloParametros.Decimales)
                            End If
                    End Select
                Catch ex As Exception
                    Throw
                End Try
                ' For that specific funder document, the 4-per-thousand charge is treated as
                ' already included in the value; for others it is 0.4% on top. For 1004 that gives
                ' 4, versus 4.016.
                If oFondeador.NoDoc.Equals("9002818503") Then
                    oDPrestamo.XMil = Math.Round(VNegociado - (VNegociado / 1.004), loParametros.Decimales)
                Else
                    oDPrestamo.XMil = Math.Round(VNegociado * 0.004, loParametros.Decimales)
                End If
                ' The "EP" figures always use the annual-rate discount, whatever the methodology,
                ' so they can be compared across methodologies.
                Dim VnegociadoSinXMil As Decimal
                If oProyVenta1.Anualidad = 1 Then
                    VnegociadoSinXMil = Math.Round(-PV(Tasa, oDPrestamo.Dias / 360, 0, oDPrestamo.Valor, DueDate.EndOfPeriod), oloParametros.Decimales)
                Else
                    VnegociadoSinXMil = Math.Round(-PV(Tasa, oDPrestamo.Dias / 365, 0, oDPrestamo.Valor, DueDate.EndOfPeriod), oloParametros.Decimales)
                End If
                ''AJUSTE XMIL
                If oProyVenta1.F4xmilNeg = True Then
                    If oFondeador.NoDoc.Equals("9002818503") Then
                        oDPrestamo.VDesembolso = Math.Round(VNegociado - (VNegociado - (VNegociado / 1.004)), loParametros.Decimales)
                        oDPrestamo.VDesembolsoEP = Math.Round(VnegociadoSinXMil - (VnegociadoSinXMil - (VnegociadoSinXMil / 1.004)), loParametros.Decimales)
                    Else
                        oDPrestamo.VDesembolso = Math.Round(VNegociado - (VNegociado * 0.004), loParametros.Decimales)
                        oDPrestamo.VDesembolsoEP = Math.Round(VnegociadoSinXMil - (VnegociadoSinXMil * 0.004), loParametros.Decimales)
                    End If
                    oDPrestamo.Costos = oDPrestamo.XMil
                Else
                    oDPrestamo.VDesembolso = Math.Round(VNegociado, loParametros.Decimales)
                    oDPrestamo.VDesembolsoEP = Math.Round(VnegociadoSinXMil, loParametros.Decimales)
                    oDPrestamo.Costos = 0
                End If
                'AJUSTE INTERES
                Try
                    ' Interest is the face value less the negotiated value, and the first reserve
                    ' is a PFR1 share of the disbursement. Both are also added into the loan
                    ' totals.
                    oDPrestamo.Interes = Math.Round(oDPrestamo.Valor - VNegociado, loParametros.Decimales)
                    oDPrestamo.Ingresos = oDPrestamo.Interes
                    oDPrestamo.FReserva = Math.Round(oDPrestamo.VDesembolso * oProyVenta1.PFR1, loParametros.Decimales)
                    oPre.FReserva = oPre.FReserva + oDPrestamo.FReserva
                    oPre.Ingresos = oPre.Ingresos + oDPrestamo.Ingresos
                    oPre.Costos = oPre.Costos + oDPrestamo.Costos

                    ' The second reserve is the face value discounted at the funder's FReserva2
                    ' percent over the same day basis.
                    If oPre.PFReserva2 <> 0 Then
                        oDPrestamo.FReserva2 = -PV(oFondeador.FReserva2 / 100, oDPrestamo.Dias / If(oProyVenta1.Anualidad = 1, 360, 365), 0, oDPrestamo.Valor, DueDate.EndOfPeriod)
                        oPre.FReserva2 = oPre.FReserva2 + oDPrestamo.FReserva2
                    Else
                        oDPrestamo.FReserva2 = 0
                        oPre.FReserva2 = 0
                    End If

                    If oFondeador.NoDoc.Equals("9002818503") Then
                        oDPrestamo.XMilEP = Math.Round(VnegociadoSinXMil - (VnegociadoSinXMil / 1.004), loParametros.Decimales)
                    Else
                        oDPrestamo.XMilEP = Math.Round(VnegociadoSinXMil * 0.004, loParametros.Decimales)
                    End If
                    oDPrestamo.InteresEP = Math.Round(oDPrestamo.Valor - VnegociadoSinXMil, loParametros.Decimales)
                    oDPrestamo.IngresosEP = oDPrestamo.InteresEP
                    oDPrestamo.FReservaEP = Math.Round(oDPrestamo.VDesembolsoEP * oProyVenta1.PFR1, loParametros.Decimales)
                    oDPrestamo.CostosEP = oDPrestamo.XMilEP

                Catch ex As Exception

                End Try
                ' The next due date is always sFPPago plus x months, so a business-day shift never
                ' carries into later installments. AddMonths moves a day that does not exist in
                ' the target month to that month's last day.
                dFVencimiento2 = sFPPago
                dVencGlobal = dFVencimiento2.AddMonths(x)



                lstDPrestamo.Add(oDPrestamo)
                Dim oParamsD As New Xml.XmlDocument
                Dim rutaTitulos As String = String.Empty
                ' Optional per-product SpreadsheetML workbook. The row whose first cell equals x
                ' supplies check and bank data by cell position: 1 issue date, 2 due date, 3 bank,
                ' 4 bank code, 5 account, 7 check number, 9 document type. The file is read again
                ' on every pass.
                If aoStorage.existe("Notas\" + gsIdKatios.Trim() + "\" + Descripcion.Trim() + ".xml", rutaTitulos) = True Then
                    oParamsD = aoStorage.getXML("Notas\" + gsIdKatios.Trim() + "\" + Descripcion.Trim() + ".xml", rutaTitulos)
                    Dim xmlns2 As System.Xml.XmlNamespaceManager = New System.Xml.XmlNamespaceManager(oParamsD.NameTable)
                    xmlns2.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                    Dim oTd As System.Xml.XmlNode = oParamsD.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='" & x.ToString & "']", xmlns2)
                    If oTd IsNot Nothing Then
                        ' XmlNodeList returns Nothing for an index past the end, so short rows
                        ' simply leave these fields unset.
                        If oTd.ChildNodes(7) IsNot Nothing AndAlso oTd.ChildNodes(7).HasChildNodes Then
                            oDPrestamo.NoCheque = oTd.ChildNodes(7).ChildNodes(0).InnerText
                        End If
                        If oTd.ChildNodes(5) IsNot Nothing AndAlso oTd.ChildNodes(5).HasChildNodes Then
                            oDPrestamo.CuentaB = oTd.ChildNodes(5).ChildNodes(0).InnerText
                        End If
                        If oTd.ChildNodes(3) IsNot Nothing AndAlso oTd.ChildNodes(3).HasChildNodes Then
                            oDPrestamo.Banco = oTd.ChildNodes(3).ChildNodes(0).InnerText
                        End If
                        If oTd.ChildNodes(4) IsNot Nothing AndAlso oTd.ChildNodes(4).HasChildNodes Then
                            oDPrestamo.CodBanco = oTd.ChildNodes(4).ChildNodes(0).InnerText
                        End If
                        If oTd.ChildNodes(1) IsNot Nothing AndAlso oTd.ChildNodes(1).HasChildNodes Then
                            oDPrestamo.FEmisionC = oTd.ChildNodes(1).ChildNodes(0).InnerText
                        End If
                        If oTd.ChildNodes(2) IsNot Nothing AndAlso oTd.ChildNodes(2).HasChildNodes Then
                            oDPrestamo.FVencimientoC = oTd.ChildNodes(2).ChildNodes(0).InnerText
                        End If
                        If oTd.ChildNodes(9) IsNot Nothing AndAlso oTd.ChildNodes(9).HasChildNodes Then
                            oDPrestamo.TDocumento = oTd.ChildNodes(9).ChildNodes(0).InnerText
                        End If
                    End If
                End If

                ' Fraction of a year, to four decimals; 90 days on a 360 basis gives 0.25. The 360
                ' basis applies only when IdKatios starts with ORG.
                If oFondeador.Anualidad = "1" And IdKatios.StartsWith("ORG") Then
                    oDPrestamo.Anualizado = Math.Round(oDPrestamo.Dias / 360, 4)
                Else
                    oDPrestamo.Anualizado = Math.Round(oDPrestamo.Dias / 365, 4)
                End If

                ' Running total of the EP disbursements. It later gives the spread and the
                ' starting value for capital at maturity.
                dc2 = Math.Round(dc2 + oDPrestamo.VDesembolsoEP, loParametros.Decimales)
                ' Unsold installments are tagged P and sold ones F, and each group is totalled
                ' separately.
                If oDPrestamo.Vendido = False Then
                    oDPrestamo.TipoF = "P"
                    oPre.VNegociadoNV = Math.Round(oPre.VNegociadoNV + oDPrestamo.VDesembolso, loParametros.Decimales)
                    oPre.NoVendidoXMil = Math.Round(oPre.NoVendidoXMil + oDPrestamo.XMil, loParametros.Decimales)
                    oPre.NoVendidoInteres = Math.Round(oPre.NoVendidoInteres + oDPrestamo.Interes, loParametros.Decimales)
                    oPre.NoVendidoKPropio = Math.Round(oPre.NoVendidoKPropio + oDPrestamo.Capital, loParametros.Decimales)
                    oPre.NoVendidoSPropio = Math.Round(oPre.NoVendidoSPropio + oDPrestamo.Seguro, loParametros.Decimales)
                    oPre.TotalXCuotaNoVendido = Math.Round(oPre.TotalXCuotaNoVendido + oDPrestamo.Valor, loParametros.Decimales)
                Else
                    oDPrestamo.TipoF = "F"
                    oPre.VendidoKPropio = Math.Round(oPre.VendidoKPropio + oDPrestamo.Capital, loParametros.Decimales)
                    oPre.VendidoSPropio = Math.Round(oPre.VendidoSPropio + oDPrestamo.Seguro, loParametros.Decimales)
                    oPre.VendidoXMil = Math.Round(oPre.VendidoXMil + oDPrestamo.XMil, loParametros.Decimales)
                    oPre.VendidoInteres = Math.Round(oPre.VendidoInteres + oDPrestamo.Interes, loParametros.Decimales)
                    oPre.CantidadVendidos = Math.Round(oPre.CantidadVendidos + 1, loParametros.Decimales)
                    oPre.TotalXCuotaVendido = Math.Round(oPre.TotalXCuotaVendido + oDPrestamo.Valor, loParametros.Decimales)
                    Select Case oProyVenta1.Metodologia.Trim.ToUpper()
                        Case "VAD"
                            ' Under VAD, the sold negotiated value is the supplied dValorVPN
                            ' rather than the sum of the installment disbursements.
                            oPre.VNegociadoV = dValorVPN
                        Case Else
                            oPre.VNegociadoV = Math.Round(oPre.VNegociadoV + oDPrestamo.VDesembolso, loParametros.Decimales)
                    End Select
                End If
                ' Copies the installment into a title record. calcularCapitalVencimiento receives
                ' the list of these records.
                oTitulo.Anualizado = oDPrestamo.Anualizado
                oTitulo.Banco = oDPrestamo.Banco
                oTitulo.Capital = oDPrestamo.Capital
                oTitulo.CapitalVencimiento = oDPrestamo.CapitalVencimiento
                oTitulo.CodBanco = oDPrestamo.CodBanco
                oTitulo.Cuota = oDPrestamo.Cuota
                oTitulo.TDocumento = oDPrestamo.TDocumento
                oTitulo.DiasVenta = oDPrestamo.Dias
                oTitulo.FVencimiento = oDPrestamo.FVencimiento
                oTitulo.FVencimientoC = oDPrestamo.FVencimientoC
                oTitulo.Vendido = oDPrestamo.Vendido
                oTitulo.ValorTitulo = oDPrestamo.Valor
                oTitulo.VDesembolso = oDPrestamo.VDesembolso
                oTitulo.Interes = oDPrestamo.Interes
                oTitulo.AbonoK = oDPrestamo.AbonoK
                oTitulo.CapitalVencimiento = oDPrestamo.CapitalVencimiento
                oTitulo.Capital = oDPrestamo.Capital
                oTitulo.TipoF = oDPrestamo.TipoF
                oTitulo.VNegociado = oDPrestamo.VNegociado
                lstTitulos.Add(oTitulo)
                oTitulo = New DPTitulos
            Next
            Select Case oProyVenta1.Metodologia.Trim.ToUpper()
                Case "INTERES"
                    ' INTERES deducts simple interest at Tasa/12/30 per day from purchase to one
                    ' month before the first payment. It also overwrites the instance's Interes.
                    ' For example, 100000 over 15 days at 0.24 deducts 1000.
                    Dim iDias As Integer = DateDiff("D", oProyVenta1.FCompra, oProyVenta1.FPPago.AddMonths(-1))
                    Interes = oPre.VNegociadoV * iDias * (Tasa / 12 / 30)
                    oPre.VNegociadoV = oPre.VNegociadoV - Interes
                Case "+INTERESXCAPITAL"
                    ' The day count is taken in the opposite direction from the INTERES case: from
                    ' one month before the first payment to the purchase date.
                    Dim iDias As Integer = DateDiff("D", oProyVenta1.FPPago.AddMonths(-1), oProyVenta1.FCompra)
                    Dim dInteresDias As Double = oPre.VNegociadoV * iDias * (Tasa / 12 / 30)
                    oPre.VNegociadoV = oPre.VNegociadoV - dInteresDias
            End Select

            'DSCTO
            Select Case oProyVenta1.FProceso
                Case "1"
                    oPre.FReserva = Math.Round(oPre.VNegociadoV * oProyVenta1.PFR1, loParametros.Decimales)
                Case "2"
                    oPre.FReserva = Math.Round(oPre.ValorAdmin / oPre.Cantidad * oPre.Cantidad / 1.16, loParametros.Decimales)
                Case "3"
                    oPre.FReserva = Math.Round((oPre.VNegociadoV + oPre.VendidoXMil) * oProyVenta1.PFR1, loParametros.Decimales)
                Case "4"
                    oPre.FReserva = Math.Round(oPre.ValorCuota * oPre.Cantidad * oProyVenta1.PFR1, loParametros.Decimales)
                Case "5"
                    oPre.FReserva = 0
            End Select

            ' Loan-level totals combine the sold and unsold parts.
            oPre.VTotalNegociado = oPre.VNegociadoV + oPre.VNegociadoNV
            oPre.TotalKPropio = oPre.VendidoKPropio + oPre.NoVendidoKPropio
            oPre.TotalSPropio = oPre.VendidoSPropio + oPre.NoVendidoSPropio
            oPre.TotalINV = oPre.VendidoInteres + oPre.NoVendidoInteres
            oPre.TotalXMilV = oPre.VendidoXMil + oPre.NoVendidoXMil
            oPre.DPrestamo = lstDPrestamo
            dc = oPre.VNegociadoV
            oProyVentasDetalle.VNegociadoV = oPre.VNegociadoV
            oProyVentasDetalle.Desembolso = (oPre.VNegociadoV)
            oProyVentasDetalle.CantidadVendidos = oPre.CantidadVendidos
            Dim dV As Double = dc2
            Dim dV2V As Decimal = dV
            Dim dV2 As Decimal = 0
            ' Spread is the sold EP value less the face capital sold. For example, 102000 against
            ' 100000 gives 2000.
            oProyVentasDetalle.Spread = dc2 - dbSaldoCapital
            ' Capital at maturity is a running difference that starts from dc2. If dc2 is 900 and
            ' the calculation returns 600 then 300, the installments get 300 and 300.
            For Each oDetalle As DPrestamo In oPre.DPrestamo
                dV2 = Math.Round(calcularCapitalVencimiento(oProyVenta1.Metodologia, oProyVenta1.PTasa, oDetalle.FVencimiento, oProyVenta1.FPPago, oPre.DPrestamo.Count, lstTitulos), oloParametros.Decimales)
                oDetalle.CapitalVencimiento = dV2V - dV2
                dV2V = dV2
            Next
            oProyVentasDetalle.TDocF = oFondeador.TipoDoc
            oProyVentasDetalle.NDocF = oFondeador.NoDoc
            oProyVentasDetalle.CodCtivo = oFondeador.CodCtivo
            oProyVentasDetalle.Ctivo = oProyVenta1.Ctivo
            oProyVentasDetalle.IdPrestamo = oPre.IdPrestamo
            oProyVentasDetalle.FPPago = oProyVenta1.FPPago
            oProyVentasDetalle.Proyecto = oProyVenta1.Proyecto
            oProyVentasDetalle.Tasa = dtasa
            oProyVentasDetalle.PRetenida = oProyVenta1.PRetenida
            oProyVentasDetalle.CapitalVendido = dbSaldoCapital
            oProyVentasDetalle.PuntosDTF = puntos
            ' An empty destination account leaves IdCuentaDestino as it was.
            If sCDestino <> "" Then
                oProyVentasDetalle.IdCuentaDestino = sCDestino
            End If
            oProyVentasDetalle.SpreadRet = getSpreadRet(oFondeador.MetodologiaSpread, oProyVentasDetalle, oProyVenta1.FCompra, oAMR, oPre, Nothing)
            oPre.IdCuentaOrden = IdCuentaOrden
            ' Receives the computed loan and detail, and runs with the caller's SqlCommand.
            CargaValoresPrestamoV2(oPre, oProyVentasDetalle, oProyVenta1, sCDestino, oCmdEjecutar, False)
            ' Adds this loan onto the ByRef sale, so repeated calls build up its negotiated value,
            ' face value and operation count. The sale name becomes "VENTA Fondeador", then the
            ' funder name, then Ctivo.
            If oProyVentasDetalle IsNot Nothing Then
                oProyVenta1.ValorNegociado = oProyVenta1.ValorNegociado + oProyVentasDetalle.VNegociadoV
                oProyVenta1.ValorFacial = oProyVenta1.ValorFacial + dbSaldoCapital
                oProyVenta1.NoOperaciones = oProyVenta1.NoOperaciones + 1
                oProyVenta1.TDocF = oFondeador.TipoDoc
                oProyVenta1.NDocF = oFondeador.NoDoc
                oProyVenta1.TDocFondeador = oFondeador.TipoDoc
                oProyVenta1.NDocFondeador = oFondeador.NoDoc
                oProyVenta1.PuntosDTF = puntos
                oProyVenta1.Nombre = "VENTA Fondeador " + oFondeador.Nombre
                oProyVenta1.Nombre = oProyVenta1.Nombre + " " + oProyVenta1.Ctivo
                ' The sale change is passed on first, then the detail.
                o_FRNK.registrar_CambioProYVentasV3(oProyVenta1)
                o_FRNK.proyVentasDetalle_add(oProyVentasDetalle)
            End If
        End If
        Return oProyVentasDetalle


    End Function

End Class
