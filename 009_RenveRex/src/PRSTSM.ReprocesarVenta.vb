' Builds the reprocessed sale ("VENTA") result for the loan that this partial class holds.
' reprocesar_getTrx first runs validaciones on the loan's plan XML. Only when that returns False
' does it create one title per remaining instalment, discount each title to a present value at the
' sold rate, and add the amounts into a new ProyVentasDetalle. Payment dates move past weekends
' and holidays when the funder works on business days. Before each buscaFestivo check, the shared
' gsFFestivo field is set to the date being tested. The totals become an in-memory TRX document,
' and getXMLFlujos combines it with the product's VENTA template for the loan's current state.
' updEstadoTRX returns a fixed response document.
Imports PrisaDex
Imports ElraZo
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class PRSTSM

#Region "Declaraciones"
#End Region

#Region "Reprocesos"
    ''' <summary>
    ''' Takes the sold rate (as a percent), the first payment date and the funder's document from
    ''' oProyventasD, and the purchase date from fCompra. The method always returns a new
    ''' ProyVentasDetalle. When validaciones returns True, only the header fields set before that
    ''' check are filled in.
    ''' </summary>
    Public Function reprocesar_getTrx(oProyventasD As ProyVentasDetalle, fCompra As Date, iCuotaV As Decimal, oCmdEjecutar As SqlClient.SqlCommand, loListaCuentas As ListaCuentas) As ProyVentasDetalle
        Dim oFRNKatios As New FRNKatios(gsIdKatios)
        Dim loFestivos As New List(Of Festivos)
        Dim lsValidacion As String = ""

        ' Loads the holiday list once per call and reuses it for the date rolling of every title.
        loFestivos = oFRNKatios.get_Festivos
        Dim XmlValida As New XmlDocument
        XmlValida.LoadXml("<VALIDACIONES/>")

        Dim liFReserva2 As Double = 0

        Dim oProyventas As ProyVentasDetalle = New ProyVentasDetalle
        oProyventas.NoPrestamo = Convert.ToInt64(Ctivo)
        oProyventas.Nombre = Descripcion
        oProyventas.IdPrestamo = IdPrestamo
        oProyventas.ValorCuota = Convert.ToDouble(ValorCuotaTotal)
        oProyventas.Desembolso = CapitalInicial
        ' Turns the percent into a fraction, so 18 becomes 0.18. That fraction is the annual rate
        ' used to discount each title.
        oProyventas.VendidoInteres = oProyventasD.VendidoInteres / 100
        oProyventas.PFReserva = oProyventasD.FReserva
        ' The title generation, the totals, the TRX XML and the flows below all run only when
        ' validaciones reports False.
        If Not validaciones(TraerPlanXML(False), XmlValida) Then

            Dim oRta As New XmlDocument
            Dim lsProcesos As String = ""

            oRta = oFRNKatios.empresa_ProcesosV2("VENTA")
            For Each oNodito As XmlNode In oRta.SelectNodes("/RESPUESTA/PRO/ESTADO/SUBESTADO[@SubEstadoOri != '']")
                If oNodito.HasChildNodes Then
                    lsProcesos = lsProcesos + "," + oNodito.Attributes("SubEstadoOri").InnerText
                End If
            Next
            lsProcesos = lsProcesos.TrimStart(","c)
            lsProcesos = lsProcesos + ",Procesar"
            Dim XMLProy As New XmlDocument
            ' Gives the Capital and Seguro amounts for each instalment, looked up later by the
            ' NoCuota attribute.
            XMLProy = getAmortizacionInicial()

            Dim laTitulos As New List(Of DPTitulos)
            Dim dFPago As Date = oProyventasD.FPPago
            Dim oFondeador As New Fondeador()
            ' Finds the funder by the key "TDocF-NDocF". Its Habiles, DAnualidad and NoDoc values
            ' decide the date rolling, the day count and the XMil rule.
            oFondeador = oFRNKatios.get_FondeadoreXDocumento(oProyventasD.TDocF & "-" & oProyventasD.NDocF)
            Dim liFReserva As Double = 0
            Dim liVendidoInteres As Double = 0

            ' Title numbering continues after the paid instalments only for ACTIVO loans. With
            ' Plazo 12 and Cpagadas 4, the loop makes 8 titles numbered 5 to 12. In any other
            ' state the numbering starts at 1 while the count stays Plazo minus Cpagadas.
            Dim iCuotaT As Integer = 1
            If Me.IdEstado = "ACTIVO" Then
                iCuotaT = Me.PRSTMSSALDOS.Cpagadas + 1
            End If
            For i As Integer = 1 To Me.Plazo - Me.PRSTMSSALDOS.Cpagadas
                Dim nTitulo As New DPTitulos()
                nTitulo.Cuota = iCuotaT
                iCuotaT += 1
                nTitulo.TDocumento = "CHEQUE"
                ' gsFFestivo has to match the candidate date before each buscaFestivo check, so it
                ' is refreshed every time dFPago changes.
                gsFFestivo = dFPago

                If oFondeador.Habiles Then
                    ' Repeats until the date is a business day. Saturday moves 2 days to Monday,
                    ' and Sunday or a holiday moves 1 day. For example, a Saturday followed by a
                    ' Monday holiday ends on Tuesday.
                    While dFPago.DayOfWeek = DayOfWeek.Sunday OrElse dFPago.DayOfWeek = DayOfWeek.Saturday OrElse loFestivos.Exists(AddressOf buscaFestivo)
                        If dFPago.DayOfWeek = DayOfWeek.Sunday Then
                            dFPago = dFPago.AddDays(1)
                            gsFFestivo = dFPago
                        ElseIf dFPago.DayOfWeek = DayOfWeek.Saturday Then
                            dFPago = dFPago.AddDays(2)
                            gsFFestivo = dFPago
                        ElseIf loFestivos.Exists(AddressOf buscaFestivo) Then
                            dFPago = dFPago.AddDays(1)
                            gsFFestivo = dFPago
                        End If
                    End While
                End If

                ' Funders with a 360-day year count days through Days360. All other funders use
                ' calendar days from the purchase date to the adjusted payment date.
                If oFondeador.DAnualidad = 360 Then
                    Dim oDiasP As New Days360
                    Dim oDias360 As New Days360
                    nTitulo.DiasVenta = oDias360.Days360(fCompra, dFPago, True)
                Else
                    nTitulo.DiasVenta = DateDiff(DateInterval.Day, fCompra, dFPago)
                End If

                nTitulo.FVencimiento = dFPago
                ' A date before the purchase date produces no title, but dFPago still moves
                ' forward one month at the end of the loop.
                If dFPago >= fCompra Then
                    nTitulo.ValorTitulo = Math.Round(ValorCuotaTotal, oloParametros.Decimales)
                    Dim lValor As Decimal
                    Try
                        ' Finds the present value of a single future amount, with the periods
                        ' counted in years as DiasVenta / DAnualidad. For example, 1,000,000 at
                        ' 0.18 over 180/360 days gives 1,000,000 / 1.18^0.5 ≈ 920,575, so Interes
                        ' is about 79,425.
                        lValor = Math.Round(Financial.PV(oProyventas.VendidoInteres, nTitulo.DiasVenta / oFondeador.DAnualidad, 0, nTitulo.ValorTitulo) * -1, oloParametros.Decimales)
                    Catch ex As Exception

                    End Try
                    nTitulo.VDesembolso = Math.Round(lValor, oloParametros.Decimales)
                    Try
                        nTitulo.Interes = Math.Round(nTitulo.ValorTitulo - lValor, oloParametros.Decimales)
                        ' Pmt is negative for a positive CapitalInicial, and the two -1 factors
                        ' cancel out. PV of those negative payments over the Plazo - Cuota + 1
                        ' remaining months is therefore the positive balance before this
                        ' instalment, and for cuota 1 it equals CapitalInicial.
                        nTitulo.AbonoK = Financial.PV(Interes / 100, Plazo - nTitulo.Cuota + 1, 0, Financial.Pmt(Interes / 100, Plazo, Math.Round(CapitalInicial, oloParametros.Decimales), 0, DueDate.EndOfPeriod) * -1 * -1, DueDate.EndOfPeriod)
                        ' The part of the title's value that is not the outstanding balance
                        ' computed above.
                        nTitulo.InteresKI = nTitulo.ValorTitulo - nTitulo.AbonoK
                        ' The 0.4% charge depends on the funder document. The first rule takes out
                        ' the 0.4% already inside lValor, so 1,004,000 gives 4,000. The second
                        ' applies 0.004 to lValor minus the title's FReserva. The default applies
                        ' 0.004 to lValor, so 920,575 gives about 3,682.30.
                        If oFondeador.NoDoc.Equals("9002818503") Then
                            nTitulo.XMil = Math.Round(Convert.ToDouble(lValor) - Convert.ToDouble(lValor) / 1.004, loParametros.Decimales)
                        ElseIf oFondeador.NoDoc.Equals("8001201843") Then
                            nTitulo.XMil = Convert.ToDouble(Math.Round(lValor - nTitulo.FReserva, loParametros.Decimales)) * 0.004
                        Else
                            nTitulo.XMil = Math.Round((Convert.ToDouble(lValor) * 0.004), loParametros.Decimales)
                        End If
                        nTitulo.Costos = 0
                        nTitulo.FReserva2 = 0

                        liFReserva2 = 0
                    Catch ex As Exception

                    End Try
                    ' Capital and seguro come from the initial amortization row with NoCuota equal
                    ' to the title's cuota number. If that row is missing, SelectSingleNode returns
                    ' Nothing and this line throws.
                    nTitulo.Capital = Math.Round(CDbl(XMLProy.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & nTitulo.Cuota.ToString & "']").Attributes.GetNamedItem("Capital").Value), oloParametros.Decimales)
                    nTitulo.Seguro = Math.Round(CDbl(XMLProy.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & nTitulo.Cuota.ToString & "']").Attributes.GetNamedItem("Seguro").Value), oloParametros.Decimales)
                    Dim XmlTitulos As New XmlDocument
                    Dim sFile As String = String.Empty
                    'Se debe validar si existe el XML de cheques para asignarlo, sino se deben dejar vacios
                    If aoStorage.existe("Notas\" & IdKatios.Trim() & "\" & Me.Descripcion.Trim() & ".xml", sFile) Then
                        XmlTitulos = aoStorage.getXML("Notas\" & IdKatios.Trim() & "\" & Me.Descripcion.Trim() & ".xml", sFile)
                        Dim ons As New XmlNamespaceManager(XmlTitulos.NameTable)
                        ons.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                        Dim oNodoCheques As XmlNode
                        ' Matches the row whose first cell equals the loop counter i, which is the
                        ' title's position among the generated titles. This is not its cuota
                        ' number, so for ACTIVO loans row 1 maps to the first unpaid instalment.
                        oNodoCheques = XmlTitulos.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='" & i.ToString() & "']", ons)
                        If Not oNodoCheques Is Nothing Then
                            ' Cells are read by fixed child position: 1 is the issue date, 2 the
                            ' due date, 3 the bank, 4 the bank code, 5 the account, 7 the cheque
                            ' number and 9 the document type. Each field is set only when its cell
                            ' has content.
                            If oNodoCheques.ChildNodes(7).HasChildNodes Then nTitulo.NoCheque = oNodoCheques.ChildNodes(7).ChildNodes(0).InnerText
                            If oNodoCheques.ChildNodes(5).HasChildNodes Then nTitulo.CuentaB = oNodoCheques.ChildNodes(5).ChildNodes(0).InnerText
                            If oNodoCheques.ChildNodes(3).HasChildNodes Then nTitulo.Banco = oNodoCheques.ChildNodes(3).ChildNodes(0).InnerText
                            If oNodoCheques.ChildNodes(4).HasChildNodes Then nTitulo.CodBanco = oNodoCheques.ChildNodes(4).ChildNodes(0).InnerText
                            If oNodoCheques.ChildNodes(1).HasChildNodes Then nTitulo.FEmisionC = oNodoCheques.ChildNodes(1).ChildNodes(0).InnerText
                            If oNodoCheques.ChildNodes(2).HasChildNodes Then nTitulo.FVencimientoC = oNodoCheques.ChildNodes(2).ChildNodes(0).InnerText
                            If oNodoCheques.ChildNodes(9).HasChildNodes Then nTitulo.TDocumento = oNodoCheques.ChildNodes(9).ChildNodes(0).InnerText
                        End If
                    End If
                    ' Always divides by 365, whatever DAnualidad is, and rounds to 4 decimals, so
                    ' 180 days gives 0.4932.
                    nTitulo.Anualizado = Math.Round(nTitulo.DiasVenta / 365, 4)
                    nTitulo.Vendido = True
                    If nTitulo.Vendido = False Then
                        nTitulo.TipoF = "P"
                        oProyventas.VNegociadoNV = Math.Round(oProyventas.VNegociadoNV + Convert.ToDouble(nTitulo.VDesembolso), oloParametros.Decimales)
                        oProyventas.NoVendidoXMil = Math.Round(oProyventas.NoVendidoXMil + Convert.ToDouble(nTitulo.XMil), oloParametros.Decimales)
                        oProyventas.NoVendidoInteres = Math.Round(oProyventas.NoVendidoInteres + Convert.ToDouble(nTitulo.Interes), oloParametros.Decimales)
                        oProyventas.NoVendidoKPropio = Math.Round(oProyventas.NoVendidoKPropio + nTitulo.Capital, oloParametros.Decimales)
                        oProyventas.NoVendidoSPropio = Math.Round(oProyventas.NoVendidoSPropio + nTitulo.Seguro, oloParametros.Decimales)
                        oProyventas.TotalXCuotaNoVendido = Math.Round(oProyventas.TotalXCuotaNoVendido + Convert.ToDouble(nTitulo.ValorTitulo), oloParametros.Decimales)
                        oProyventas.NoAbonoK = oProyventas.NoAbonoK + nTitulo.AbonoK
                        oProyventas.NoInteresKI = oProyventas.NoInteresKI + nTitulo.InteresKI
                        nTitulo.VNegociado = oProyventas.VNegociadoNV
                        lsValidacion += "<CPROPIAS>"
                        lsValidacion += "<CPROPIA FVENCIMIENTO='" & nTitulo.FVencimiento & "' VALOR='" & nTitulo.ValorTitulo & "'/>"
                        lsValidacion += "</CPROPIAS>"
                    Else
                        ' Each title's VNegociado receives the running total of discounted values
                        ' up to and including that title, not its own value. With titles of
                        ' 920,575 and 850,000, the second shows 1,770,575.
                        nTitulo.TipoF = "F"
                        oProyventas.VendidoKPropio = Math.Round(oProyventas.VendidoKPropio + nTitulo.Capital, oloParametros.Decimales)
                        oProyventas.VendidoSPropio = Math.Round(oProyventas.VendidoSPropio + nTitulo.Seguro, oloParametros.Decimales)
                        oProyventas.VendidoXMil = Math.Round(oProyventas.VendidoXMil + Convert.ToDouble(nTitulo.XMil), oloParametros.Decimales)
                        liVendidoInteres = Math.Round(liVendidoInteres + Convert.ToDouble(nTitulo.Interes), oloParametros.Decimales)
                        oProyventas.CantidadVendidos = Math.Round(oProyventas.CantidadVendidos + 1, oloParametros.Decimales)
                        oProyventas.TotalXCuotaVendido = Math.Round(oProyventas.TotalXCuotaVendido + Convert.ToDouble(nTitulo.ValorTitulo), oloParametros.Decimales)
                        oProyventas.VNegociadoV = Math.Round(oProyventas.VNegociadoV + Convert.ToDouble(nTitulo.VDesembolso), oloParametros.Decimales)
                        oProyventas.AbonoK = oProyventas.AbonoK + nTitulo.AbonoK
                        oProyventas.InteresKI = oProyventas.InteresKI + nTitulo.InteresKI
                        nTitulo.VNegociado = oProyventas.VNegociadoV
                    End If
                    laTitulos.Add(nTitulo)
                End If
                ' Adds one month to the rolled date, so a holiday shift carries into later
                ' instalments. AddMonths caps the day at the month's end, so January 31 becomes
                ' February 28 or 29.
                dFPago = dFPago.AddMonths(1)
            Next
            'Interés diario
            Select Case oFondeador.NoDoc
                ' When this line runs, dFPago is one month past the last generated title. For this
                ' funder VNegociadoV is rebuilt as the present value of CantidadVendidos monthly
                ' payments of ValorCuotaCorriente at the annual rate / 12. Simple 360-day interest
                ' is then taken off for the Days360 gap between dFPago and the month before the
                ' first payment.
                Case "8600067979"
                    Dim oDias360 As New Days360
                    Dim iDias As Integer = oDias360.Days360(dFPago, oProyventasD.FPPago.AddMonths(-1), True)
                    oProyventas.VNegociadoV = Math.Round(Financial.PV(oProyventas.VendidoInteres / 12, oProyventas.CantidadVendidos, Convert.ToDouble(Me.ValorCuotaCorriente), 0, DueDate.EndOfPeriod) * -1, 2)
                    Dim liXVencidasVe As Double = Math.Round(oProyventas.VendidoInteres / 360 * oProyventas.VNegociadoV * iDias, 2)
                    oProyventas.VNegociadoV = oProyventas.VNegociadoV - liXVencidasVe
                    'Pagaré Libre Inversión Pago Fijo, interés a balón
                Case "860043186"
                    Dim oDias360 As New Days360
                    ' Turns the effective annual rate into a monthly one rounded to 4 decimals, so
                    ' 0.18 gives (1.18)^(1/12) - 1 ≈ 0.0139.
                    Dim lIntConvertido As Decimal = Math.Round(Math.Pow(1 + oProyventas.VendidoInteres, 1 / 12) - 1, 4)
                    Dim iDias As Integer = oDias360.Days360(dFPago, oProyventasD.FPPago.AddMonths(-1), True)
                    oProyventas.VNegociadoV = Math.Round(Financial.PV(lIntConvertido, oProyventas.CantidadVendidos, Convert.ToDouble(Me.ValorCuotaCorriente), 0, DueDate.EndOfPeriod) * -1, 2)
                    ' Scales the annuity value by 1 - (monthly rate / 30) × iDias, a
                    ' daily-interest adjustment over the same Days360 gap.
                    oProyventas.VNegociadoV = oProyventas.VNegociadoV * (1 + (lIntConvertido / 30) * (iDias * -1))
            End Select
            oProyventas.FReserva2 = liFReserva2
            oProyventas.FReserva = 0
            ' The amount negotiated for sold titles plus the amount for unsold ones.
            oProyventas.VTotalNegociado = oProyventas.VNegociadoV + oProyventas.VNegociadoNV
            'Continua Sumarización
            oProyventas.TotalKPropio = oProyventas.VendidoKPropio + oProyventas.NoVendidoKPropio
            oProyventas.TotalSPropio = oProyventas.VendidoSPropio + oProyventas.NoVendidoSPropio
            oProyventas.TotalINV = liVendidoInteres + oProyventas.NoVendidoInteres
            oProyventas.TotalXMilV = oProyventas.VendidoXMil + oProyventas.NoVendidoXMil
            oProyventas.VTotalNegociado = oProyventas.VTotalNegociado

#Region "Date: 20131012"
            '        --Si es a balon toca sacar de esos intereses, el valor del interes corriente
            Dim ldVenta As Date = fCompra
            Dim lInteresCorrienteK As Decimal = 0
            Dim lInteresCorrienteKI As Decimal = 0

            oProyventas.TDocF = oFondeador.TipoDoc
            oProyventas.NDocF = oFondeador.NoDoc
            oProyventas.Ctivo = ""
            oProyventas.CodCtivo = oFondeador.CodCtivo
            oProyventas.IdPrestamo = Me.IdPrestamo
            oProyventas.FPPago = oProyventasD.FPPago
            oProyventas.IdCuentaDestino = 12
            Dim liVConsignar As Double = 0
            Dim liVXMilVendido As Double = 0
            Dim liVConcesionario As Double = 0
            ' The amount to deposit is VNegociadoV minus AbonoK, plus the AVAL discount rounded
            ' separately, minus the reserves. FReserva2 is subtracted only when it is not zero.
            If Not oProyventas.FReserva2 = 0 Then
                liVConsignar = Math.Round(oProyventas.VNegociadoV - oProyventas.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oProyventas.FReserva - oProyventas.FReserva2, oloParametros.Decimales)
            Else
                liVConsignar = Math.Round(oProyventas.VNegociadoV - oProyventas.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oProyventas.FReserva, oloParametros.Decimales)
            End If
            liVXMilVendido = 0
            ' CREADO loans also take off CapitalInicial and add the AVAL discount. In every other
            ' state, only the reserve is taken off the sold negotiated amount.
            Select Case Me.IdEstado.TrimEnd()
                Case "CREADO"
                    If Not oProyventas.FReserva2 = 0 Then
                        liVConcesionario = Math.Round(oProyventas.VNegociadoV - Me.CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oProyventas.FReserva - (oProyventas.VNegociadoV - oProyventas.FReserva2), oloParametros.Decimales)
                    Else
                        liVConcesionario = Math.Round(oProyventas.VNegociadoV - Me.CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oProyventas.FReserva, oloParametros.Decimales)
                    End If
                Case Else
                    liVConcesionario = Math.Round(oProyventas.VNegociadoV - oProyventas.FReserva, oloParametros.Decimales)

            End Select

            Dim oTrxV As New XmlDocument
            ' Builds the transaction values that getXMLFlujos maps onto accounts. Each SALDO VALOR
            ' is the value's default string conversion, and the CPROPIAS block is appended at the
            ' end.
            Dim lsTrx As String = "<TRX>"
            lsTrx += "<CUENTAS>"
            lsTrx += "<CUENTA TIPO='IdDestino' VALOR='12' />"
            lsTrx += "<CUENTA TIPO='IdCuentaFR' VALOR='0' />"
            lsTrx += "<CUENTA TIPO='IdCuentaFR2' VALOR='0' />"
            lsTrx += "</CUENTAS>"
            lsTrx += "<MEMOS>"
            lsTrx += "<MEMO TIPO='CuentaCNC' VALOR='' />"
            lsTrx += "</MEMOS>"
            lsTrx += "<TERCEROS>"
            lsTrx += "<TERCERO TIPO='IUEmpresa' VALOR=''/>"
            lsTrx += "</TERCEROS>"
            lsTrx += "<SALDOS>"
            lsTrx += "<SALDO TIPO='VTotalNegociado' VALOR='" & oProyventas.VTotalNegociado & "'/>"
            lsTrx += "<SALDO TIPO='NoVendidoXMil' VALOR='" & oProyventas.NoVendidoXMil & "'/>"
            lsTrx += "<SALDO TIPO='VNegociadoV' VALOR='" & oProyventas.VNegociadoV & "'/>"
            lsTrx += "<SALDO TIPO='AbonoK' VALOR='" & oProyventas.AbonoK & "'/>"
            lsTrx += "<SALDO TIPO='InteresK' VALOR='" & oProyventas.InteresKI & "'/>"
            lsTrx += "<SALDO TIPO='VendidoKPropio' VALOR='" & oProyventas.VendidoKPropio & "'/>"
            lsTrx += "<SALDO TIPO='VendidoXMil' VALOR='" & liVXMilVendido & "'/>"
            lsTrx += "<SALDO TIPO='TotalXMilV' VALOR='" & oProyventas.TotalXMilV & "'/>"
            lsTrx += "<SALDO TIPO='VendidoInteres' VALOR='" & oProyventas.VendidoInteres & "'/>"
            lsTrx += "<SALDO TIPO='TotalINV' VALOR='" & oProyventas.TotalINV & "'/>"
            lsTrx += "<SALDO TIPO='NoVendidoInteres' VALOR='" & oProyventas.NoVendidoInteres & "'/>"
            lsTrx += "<SALDO TIPO='NoInteresKI' VALOR='" & oProyventas.NoInteresKI & "'/>"
            lsTrx += "<SALDO TIPO='FReserva' VALOR='" & oProyventas.FReserva & "'/>"
            lsTrx += "<SALDO TIPO='VCONSIGNAR' VALOR='" & liVConsignar & "'/>"
            lsTrx += "<SALDO TIPO='VConcesionario' VALOR='" & liVConcesionario & "'/>"
            lsTrx += "<SALDO TIPO='FReserva2' VALOR='" & Math.Round(oProyventas.FReserva2, 2) & "'/>"
            lsTrx += "<SALDO TIPO='CVendidas' VALOR='" & oProyventas.CantidadVendidos & "'/>"
            lsTrx += "</SALDOS>"
            lsTrx += lsValidacion
            lsTrx += "</TRX>"

            oTrxV.LoadXml(lsTrx)

            Dim oListaTitulos As New XmlDocument
            Dim oSerializer As New XmlSerializer(GetType(List(Of DPTitulos)))
            ' The stream is rewound to its start before Load, so the document reads the serialized
            ' list from the beginning.
            Using ms As MemoryStream = New MemoryStream()
                oSerializer.Serialize(ms, laTitulos)
                ms.Flush()
                ms.Seek(0, SeekOrigin.Begin)
                oListaTitulos.Load(ms)
            End Using

            Dim oProductosFF As New XmlDocument
            Dim oVTrxProdV As New XmlDocument
            oProductosFF = oFRNKatios.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
            ' The product row's Trxs attribute holds a whole XML document as text, so it is parsed
            ' into a second document.
            oVTrxProdV.LoadXml(oProductosFF.SelectSingleNode("/RESPUESTA/row/@Trxs").InnerText)
            Dim oNodoTrxXml As XmlNode
            ' Chooses the VENTA template whose TIPO matches the loan state after trimming and
            ' upper-casing. If no template matches, getXMLFlujos receives Nothing.
            oNodoTrxXml = oVTrxProdV.DocumentElement.SelectSingleNode("TRX[@TRX='VENTA' and @TIPO='" & Me.IdEstado.TrimEnd().ToUpper() & "']")
            ' Swaps XmlSerializer's default root for the list, ArrayOfDPTitulos, for a TITULOS
            ' element around the same title nodes.
            oListaTitulos.LoadXml("<TITULOS>" & oListaTitulos.DocumentElement.InnerXml & "</TITULOS>")
            oProyventas.XMLFlujos = getXMLFlujos(oNodoTrxXml, oTrxV, loListaCuentas).OuterXml
            oProyventas.XMLTrx = oListaTitulos.OuterXml
            oProyventas.CodCtivo = oFondeador.CodCtivo

            oProyventas.PuntosDTF = oProyventas.PuntosDTF
            Try
                ' Takes the DTF rate for the purchase date. Any failure during the lookup or
                ' conversion stores 0.
                oProyventas.DTF = CDec(oFRNKatios.getDTFxFecha(fCompra))
            Catch ex As Exception
                oProyventas.DTF = 0
            End Try
#End Region
        End If
        Return oProyventas
    End Function
#End Region

    ''' <summary>
    ''' Builds a RESPUESTA document with ERROR set to 0. The ByRef error outputs are left as the
    ''' caller passed them.
    ''' </summary>
    Public Function updEstadoTRX(ByVal oCmdEjecutar As SqlCommand, ByVal IdKatios As String, ByVal isIdPrestamo As String, ByVal gsConexion As String, Optional ByRef lError As Long = 0, _
                                Optional ByRef sError As String = "") As XmlDocument
        Dim loRta As New XmlDocument
        loRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Return loRta
    End Function


End Class
