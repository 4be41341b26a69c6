' Rebuilds the single sales detail of a sales project from its stored installment titles and
' returns the project serialized as XML. The titles are read from the first detail's XMLTrx and
' matched by position to the Titulo nodes of xDefinicionTitulos. Each title gets a due date, moved
' to a business day when requested, and is discounted back to the purchase date. Sold and unsold
' titles are summed into separate totals, and then fund-specific, reserve and payout figures are
' derived. The method reads shared class state (ValorCuotaTotal, CapitalInicial, Interes, Plazo,
' oloParametros) and sets gsFFestivo before every holiday lookup.
Imports System.Web.Services
Imports System.Xml.Serialization
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

#Region "Ventas"
    ''' <summary>
    ''' Mutates ioProyectoVenta by reference. xDefinicionTitulos must hold /Titulos/Titulo nodes
    ''' with NoCheque, Banco, CuentaB, CodBanco and Aplica attributes. It must also hold
    ''' /Titulos/Adicional with ProcesoFR and ctaDestino, plus ValorFR for process codes 3 and 4. A
    ''' missing attribute raises a NullReferenceException.
    ''' </summary>
    Public Function registrarCuotasVendidasaNT(ByRef ioProyectoVenta As ProyVentas, _
                                               ByVal xDefinicionTitulos As Xml.XmlDocument, gsConexion As String, _
                                               xNodeProducto As Xml.XmlNode) As Xml.XmlDocument
        Dim lDPTitulos As New List(Of DPTitulos)
        ' XmlSerializer names the root of a List(Of DPTitulos) ArrayOfDPTitulos, which is why the
        ' stored TITULOS root is renamed before deserializing.
        Dim lSerializer As New System.Xml.Serialization.XmlSerializer(lDPTitulos.GetType)
        Dim lDPDetalle As New ProyVentasDetalle
        Dim lsPlan As String = ""
        Dim liCIni As Integer = 0
        Dim lFCorte As Date
        Dim lNODePlan As Xml.XmlNode
        Dim lVNODePlan As Decimal
        Dim lDPTitulos1 As DPTitulos
        Dim lXMLADOC0 As Xml.XmlDocument
        Dim lex As Exception
        Dim lNODeCtasFecha As Xml.XmlNode
        Dim lnsmCF As Xml.XmlNamespaceManager
        Dim lError As Exception
        Dim liDiasVenc As Integer
        Dim lVDiasVenc As Double
        Dim lDays As Days360
        Dim liDiasmora As Integer
        Dim lVDiasmora As Double
        Dim lDays1 As Days360
        Dim lInteresEA As Decimal
        Dim lMora As Decimal
        Dim lxmlCuotas As IO.MemoryStream
        Dim lsProceso As String


        ' CantidadVendidos and the other totals accumulated in the loop are reset below, so
        ' they do not start from whatever the existing detail already holds.
        If Not ioProyectoVenta.Detalle(0) Is Nothing Then
            ' The existing detail object is reused, so any property not assigned below keeps the
            ' value it already had.
            lDPDetalle = ioProyectoVenta.Detalle(0)
        End If

        lDPDetalle.CantidadVendidos = 0
        lDPDetalle.VNegociadoNV = 0
        lDPDetalle.NoVendidoXMil = 0
        lDPDetalle.NoVendidoInteres = 0
        lDPDetalle.NoVendidoKPropio = 0
        lDPDetalle.NoVendidoSPropio = 0
        lDPDetalle.TotalXCuotaNoVendido = 0
        lDPDetalle.NoAbonoK = 0
        lDPDetalle.NoInteresKI = 0
        lDPDetalle.VendidoKPropio = 0
        lDPDetalle.VendidoSPropio = 0
        lDPDetalle.VendidoXMil = 0
        lDPDetalle.VendidoInteres = 0
        lDPDetalle.TotalXCuotaVendido = 0
        lDPDetalle.VNegociadoV = 0
        lDPDetalle.AbonoK = 0
        lDPDetalle.InteresKI = 0
        ' These values come from the PRSTSM instance itself, not from the sales project.
        lDPDetalle.NoPrestamo = Ctivo
        lDPDetalle.Nombre = Descripcion
        lDPDetalle.IdPrestamo = IdPrestamo
        lDPDetalle.ValorCuota = ValorCuotaTotal
        lDPDetalle.Desembolso = CapitalInicial
        lDPDetalle.FPPago = ioProyectoVenta.FPPago
        lDPDetalle.TDocF = ioProyectoVenta.TDocFondeador
        lDPDetalle.NDocF = ioProyectoVenta.NDocFondeador
        lDPDetalle.Ctivo = ioProyectoVenta.Ctivo
        lDPDetalle.CodCtivo = ioProyectoVenta.CodCtivo

        ' Titles are saved with a TITULOS root (see the rewrite near the end), so the root is
        ' renamed to ArrayOfDPTitulos with the standard schema namespaces before deserializing.
        Dim lsr As New IO.StringReader(ioProyectoVenta.Detalle(0).XMLTrx.Replace("<TITULOS>", "<?xml version='1.0' ?> " & _
        "<ArrayOfDPTitulos xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' " & _
        "xmlns:xsd='http://www.w3.org/2001/XMLSchema'>'").Replace("</TITULOS>", "</ArrayOfDPTitulos>"))
        Dim lxmlr As New System.Xml.XmlTextReader(lsr)

        'Carga las cuotas 
        lDPTitulos = lSerializer.Deserialize(lxmlr)
        Dim lFReserva2 As Double = 0
        Dim lTasaCuota0 As Decimal = 0
        ' This first-title rate feeds the fixed-installment calculation of ProcesoFR 2. It stays 0
        ' when there are no titles.
        If lDPTitulos.Count > 0 Then
            lTasaCuota0 = lDPTitulos(0).Interes 'Tasa-interes del primer título
        End If

        lXMLADOC0 = New Xml.XmlDocument

        ' This amortization table supplies the per-installment Capital and Seguro, looked up by
        ' NoCuota further down.
        lXMLADOC0 = getAmortizacionInicial()

        ' The nth Titulo node applies to the nth deserialized title. If there are more nodes than
        ' titles, lDPTitulos(liCIni) throws ArgumentOutOfRangeException.
        For Each lNODePlan In xDefinicionTitulos.SelectNodes("/Titulos/Titulo")
            lDPTitulos1 = New DPTitulos
            ' This points at the list element itself, so every change below lands in lDPTitulos,
            ' which is serialized again at the end.
            lDPTitulos1 = lDPTitulos(liCIni)
            'Cargar parametros para cada título
            lDPTitulos1.NoCheque = lNODePlan.Attributes("NoCheque").InnerText
            lDPTitulos1.Banco = lNODePlan.Attributes("Banco").InnerText
            lDPTitulos1.CuentaB = lNODePlan.Attributes("CuentaB").InnerText
            lDPTitulos1.CodBanco = lNODePlan.Attributes("CodBanco").InnerText
            ' From here on liCIni is the 1-based position of the current title, and the notes
            ' spreadsheet lookup matches on it.
            liCIni = liCIni + 1
            ' The due date is FPPago plus (Cuota - 1) months: with FPPago on 15 Jan and Cuota 3 it
            ' is 15 Mar. AddMonths clamps to the month end, so 31 Jan plus one month gives the
            ' last day of February.
            lFCorte = ioProyectoVenta.FPPago.AddMonths(lDPTitulos1.Cuota - 1)
            ' The rate is captured before Interes is overwritten with an amount below. After the
            ' loop it holds the last title's rate, which the fund-specific cases use.
            lVNODePlan = lDPTitulos1.Interes 'Tasa-interes por cuota
            lDPTitulos1.TDocumento = "CHEQUE"

            ' gsFFestivo is kept equal to the candidate date before every
            ' oFestivos.Exists(AddressOf buscaFestivo) call, so the predicate always sees the date
            ' being tested.
            gsFFestivo = lFCorte

            If ioProyectoVenta.Fhabiles = True Then 'Seleccion de Dias habiles
                ' The loop repeats until the date is a weekday and not a holiday. Sunday moves 1
                ' day, Saturday moves 2 days, and a holiday moves 1 day and is checked again, so a
                ' Friday holiday passes through Saturday and lands on Monday.
                While lFCorte.DayOfWeek = DayOfWeek.Sunday OrElse lFCorte.DayOfWeek = DayOfWeek.Saturday OrElse _
                      oFestivos.Exists(AddressOf buscaFestivo)

                    If lFCorte.DayOfWeek = DayOfWeek.Sunday Then
                        lFCorte = lFCorte.AddDays(1)
                        gsFFestivo = lFCorte
                    ElseIf lFCorte.DayOfWeek = DayOfWeek.Saturday Then
                        lFCorte = lFCorte.AddDays(2)
                        gsFFestivo = lFCorte
                    ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then

                        lFCorte = lFCorte.AddDays(1)
                        gsFFestivo = lFCorte
                    End If

                End While
            End If 'If Seleccion de días Hábiles

            ' DiasVenta counts days from the purchase date to the due date: on the Days360 basis
            ' when the annuity base is 360, otherwise in calendar days. For example, 1 Jan to 1
            ' Mar of a non-leap year is 59 calendar days.
            If ioProyectoVenta.ValorAnualidad = 360 Then
                Dim lDays1360 As New Days360
                Dim lDays2360 As New Days360
                lDPTitulos1.DiasVenta = lDays2360.Days360(ioProyectoVenta.FCompra, lFCorte, True)
            Else
                lDPTitulos1.DiasVenta = DateDiff(DateInterval.Day, ioProyectoVenta.FCompra, lFCorte)
            End If

            lDPTitulos1.FVencimiento = lFCorte

            ' Titles due before the purchase date skip all pricing and totals. They keep their
            ' deserialized amounts, with only the bank fields, DiasVenta (negative) and
            ' FVencimiento updated.
            If lFCorte >= ioProyectoVenta.FCompra Then ' Cuotas no vencidas
                ' Aplica decides sold status only when there is no limit date, or the date is the
                ' 1900/01/01 placeholder, or the due date falls on or before the limit. Past the
                ' limit the title is forced unsold. The attribute text is converted to Boolean
                ' implicitly.
                If ioProyectoVenta.FechaLimiteVTA = Nothing OrElse ioProyectoVenta.FechaLimiteVTA = "1900/01/01" OrElse lFCorte <= ioProyectoVenta.FechaLimiteVTA Then
                    lDPTitulos1.Vendido = lNODePlan.Attributes("Aplica").InnerText
                Else
                    lDPTitulos1.Vendido = False
                End If

                ' Every priced title takes the same face value, the class-level ValorCuotaTotal.
                lDPTitulos1.ValorTitulo = Math.Round(ValorCuotaTotal, oloParametros.Decimales)
                Dim lValorTituloDesc As Decimal
                Try
                    ' PV with zero payment discounts the face value over DiasVenta/ValorAnualidad
                    ' years at the annual rate PTasa, and the -1 flips PV's negative sign. For
                    ' example, 0.12 over 180/360 years on 1,000,000 gives about 944,911. Because a
                    ' VB local declared in a loop keeps its value between iterations, a PV failure
                    ' leaves the previous title's figure here, or 0 on the first title.
                    lValorTituloDesc = Math.Round(-1 * PV(ioProyectoVenta.PTasa, lDPTitulos1.DiasVenta / ioProyectoVenta.ValorAnualidad, 0, lDPTitulos1.ValorTitulo), oloParametros.Decimales)
                Catch lex
                End Try

                ' For this one fondeador the 0.004 charge is taken out of the discounted value
                ' rather than added on top. With 1,004,000 this gives 4,000 instead of 4,016.
                If ioProyectoVenta.NDocFondeador.Equals("9002818503") Then
                    lDPTitulos1.XMil = Math.Round(lValorTituloDesc - (lValorTituloDesc / 1.004), oloParametros.Decimales)
                Else
                    lDPTitulos1.XMil = Math.Round(lValorTituloDesc * 0.004, oloParametros.Decimales)
                End If

                ' With F4xmilNeg the charge is deducted from the disbursed amount and booked as
                ' Costos. Otherwise the full discounted value is disbursed. For the special
                ' fondeador, v - (v - v/1.004) simplifies to v/1.004.
                If ioProyectoVenta.F4xmilNeg Then

                    If ioProyectoVenta.NDocFondeador.Equals("9002818503") Then
                        lDPTitulos1.VDesembolso = Math.Round(lValorTituloDesc - (lValorTituloDesc - (lValorTituloDesc / 1.004)), oloParametros.Decimales)
                    Else
                        lDPTitulos1.VDesembolso = Math.Round(lValorTituloDesc - (lValorTituloDesc * 0.004), oloParametros.Decimales)
                    End If
                    lDPTitulos1.Costos = lDPTitulos1.XMil
                Else
                    lDPTitulos1.Costos = 0
                    lDPTitulos1.VDesembolso = Math.Round(lValorTituloDesc, oloParametros.Decimales)
                End If

                Try

                    ' From here Interes is an amount, face value minus discounted value, no longer
                    ' a rate.
                    lDPTitulos1.Interes = Math.Round(lDPTitulos1.ValorTitulo - lValorTituloDesc, oloParametros.Decimales)                              'Calculo intereses
                    ' This is the capital part of this cuota: the level payment discounted over the
                    ' Plazo - Cuota + 1 periods left, this one included. Interes is a percentage per
                    ' period. The two -1 factors cancel out.
                    lDPTitulos1.AbonoK = PV(Interes / 100, Plazo - lDPTitulos1.Cuota + 1, 0, Pmt(Interes / 100, Plazo, Math.Round(CapitalInicial, oloParametros.Decimales), , DueDate.EndOfPeriod) * -1 * -1, DueDate.EndOfPeriod)
                    ' The title's interest part under the level-payment schedule is whatever the
                    ' face value leaves after the capital part.
                    lDPTitulos1.InteresKI = lDPTitulos1.ValorTitulo - lDPTitulos1.AbonoK

                    ' The per-title reserve is the disbursed value times PFR1 read as a
                    ' percentage.
                    lDPTitulos1.FReserva = Math.Round(lDPTitulos1.VDesembolso * (ioProyectoVenta.PFR1 / 100), oloParametros.Decimales)

                    ' XMil and Costos are recomputed now that FReserva is known and replace the
                    ' figures set above, but VDesembolso keeps the figure computed with the
                    ' earlier XMil. The default branch rounds to 2 decimals rather than
                    ' oloParametros.Decimales.
                    If ioProyectoVenta.NDocFondeador.Equals("9002818503") Then
                        lDPTitulos1.XMil = Math.Round(lValorTituloDesc - (lValorTituloDesc / 1.004), oloParametros.Decimales)
                    ElseIf ioProyectoVenta.NDocFondeador.Equals("8001201843") Then
                        lDPTitulos1.XMil = Math.Round(lValorTituloDesc - lDPTitulos1.FReserva, oloParametros.Decimales) * 0.004
                    Else
                        lDPTitulos1.XMil = Math.Round(lValorTituloDesc * 0.004, 2)
                    End If

                    If ioProyectoVenta.F4xmilNeg Then
                        lDPTitulos1.Costos = lDPTitulos1.XMil
                    Else
                        lDPTitulos1.Costos = 0
                    End If

                    ' PFR2 is the same for the whole project, so either every priced title adds
                    ' its value discounted at PFR2 to the accumulator, or the accumulator stays 0.
                    If ioProyectoVenta.PFR2 <> 0 Then
                        lDPTitulos1.FReserva2 = PV((ioProyectoVenta.PFR2 / 100), lDPTitulos1.DiasVenta / ioProyectoVenta.ValorAnualidad, 0, lDPTitulos1.ValorTitulo) * -1
                        lFReserva2 += lDPTitulos1.FReserva2
                    Else
                        lDPTitulos1.FReserva2 = 0
                        lFReserva2 = 0
                    End If

                Catch lError

                End Try
                ' Capital and Seguro come from the amortization row whose NoCuota equals the
                ' title's Cuota. A missing row throws here, and nothing catches it.
                lDPTitulos1.Capital = Math.Round(CDbl(lXMLADOC0.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & lDPTitulos1.Cuota & "']").Attributes.GetNamedItem("Capital").Value), oloParametros.Decimales)
                lDPTitulos1.Seguro = Math.Round(CDbl(lXMLADOC0.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & lDPTitulos1.Cuota & "']").Attributes.GetNamedItem("Seguro").Value), oloParametros.Decimales)
                Dim lxmlNOTA As New Xml.XmlDocument
                Dim lsURLNOTA As String = String.Empty
                ' An optional SpreadsheetML notes workbook, keyed by IdLorrinix and Descripcion,
                ' can override per-title dates and the document type.
                If aoStorage.existe("Notas\" & IdLorrinix.Trim & "\" & Descripcion.Trim & ".xml", lsURLNOTA) Then
                    lxmlNOTA = aoStorage.getXML("Notas\" & IdLorrinix.Trim & "\" & Descripcion.Trim & ".xml", lsURLNOTA)
                    lnsmCF = New Xml.XmlNamespaceManager(lxmlNOTA.NameTable)
                    lnsmCF.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                    ' The row is chosen by its first cell equalling the title's 1-based position.
                    lNODeCtasFecha = lxmlNOTA.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='" & liCIni.ToString & "']", lnsmCF)

                    If Not lNODeCtasFecha Is Nothing Then
                        ' Cells are read by position: 1 gives FEmisionC, 9 gives TDocumento
                        ' (replacing "CHEQUE"), and 2 gives FVencimientoC. An empty cell leaves
                        ' the field as it was.
                        If lNODeCtasFecha.ChildNodes(1).HasChildNodes Then
                            lDPTitulos1.FEmisionC = CDate(lNODeCtasFecha.ChildNodes(1).ChildNodes(0).InnerText)
                        End If

                        If lNODeCtasFecha.ChildNodes(9).HasChildNodes Then
                            lDPTitulos1.TDocumento = lNODeCtasFecha.ChildNodes(9).ChildNodes(0).InnerText
                        End If

                        If lNODeCtasFecha.ChildNodes(2).HasChildNodes Then
                            lDPTitulos1.FVencimientoC = CDate(lNODeCtasFecha.ChildNodes(2).ChildNodes(0).InnerText)
                        End If

                    End If
                End If

                ' This always uses a 365-day year, whatever ValorAnualidad is. For example, 180
                ' days gives 0.4932.
                lDPTitulos1.Anualizado = Math.Round(lDPTitulos1.DiasVenta / 365, 4)

                ' Each unsold title adds to the NoVendido totals with TipoF "P".
                If Not lDPTitulos1.Vendido Then   '' NO VENDIDO
                    lDPTitulos1.TipoF = "P"
                    lDPDetalle.VNegociadoNV = Math.Round(lDPDetalle.VNegociadoNV + lDPTitulos1.VDesembolso, oloParametros.Decimales)  ' Capital desembolsado
                    lDPDetalle.NoVendidoXMil = Math.Round(lDPDetalle.NoVendidoXMil + lDPTitulos1.XMil, oloParametros.Decimales)
                    lDPDetalle.NoVendidoInteres = Math.Round(lDPDetalle.NoVendidoInteres + lDPTitulos1.Interes, oloParametros.Decimales)
                    lDPDetalle.NoVendidoKPropio = Math.Round(lDPDetalle.NoVendidoKPropio + lDPTitulos1.Capital, oloParametros.Decimales)
                    lDPDetalle.NoVendidoSPropio = Math.Round(lDPDetalle.NoVendidoSPropio + lDPTitulos1.Seguro, oloParametros.Decimales)
                    lDPDetalle.TotalXCuotaNoVendido = Math.Round(lDPDetalle.TotalXCuotaNoVendido + lDPTitulos1.ValorTitulo, oloParametros.Decimales)
                    lDPDetalle.NoAbonoK = lDPDetalle.NoAbonoK + lDPTitulos1.AbonoK
                    lDPDetalle.NoInteresKI = lDPDetalle.NoInteresKI + lDPTitulos1.InteresKI

                    ' VNegociado receives the running total so far, not this title's own amount.
                    ' Unsold disbursements of 900 then 800 leave the second title with 1,700.
                    lDPTitulos1.VNegociado = lDPDetalle.VNegociadoNV

                    ' Each unsold title appends its own CPROPIAS wrapper holding one CPROPIA. The
                    ' date and value are formatted with the current culture when concatenated.
                    lsPlan += "<CPROPIAS>"
                    lsPlan += "<CPROPIA FVENCIMIENTO='" & lDPTitulos1.FVencimiento & "' VALOR='" & lDPTitulos1.ValorTitulo & "'/>"
                    lsPlan += "</CPROPIAS>"
                Else    ''VENDIDO

                    ' Each sold title adds to the Vendido totals with TipoF "F", and
                    ' CantidadVendidos counts them. As above, VNegociado receives the running sold
                    ' total.
                    lDPTitulos1.TipoF = "F"
                    lDPDetalle.VendidoKPropio = Math.Round(lDPDetalle.VendidoKPropio + lDPTitulos1.Capital, oloParametros.Decimales)
                    lDPDetalle.VendidoSPropio = Math.Round(lDPDetalle.VendidoSPropio + lDPTitulos1.Seguro, oloParametros.Decimales)
                    lDPDetalle.VendidoXMil = Math.Round(lDPDetalle.VendidoXMil + lDPTitulos1.XMil, oloParametros.Decimales)
                    lDPDetalle.VendidoInteres = Math.Round(lDPDetalle.VendidoInteres + lDPTitulos1.Interes, oloParametros.Decimales)
                    lDPDetalle.CantidadVendidos = Math.Round(lDPDetalle.CantidadVendidos + 1, oloParametros.Decimales)
                    lDPDetalle.TotalXCuotaVendido = Math.Round(lDPDetalle.TotalXCuotaVendido + lDPTitulos1.ValorTitulo, oloParametros.Decimales)
                    lDPDetalle.VNegociadoV = Math.Round(lDPDetalle.VNegociadoV + lDPTitulos1.VDesembolso, oloParametros.Decimales)

                    lDPDetalle.AbonoK = lDPDetalle.AbonoK + lDPTitulos1.AbonoK
                    lDPDetalle.InteresKI = lDPDetalle.InteresKI + lDPTitulos1.InteresKI
                    lDPTitulos1.VNegociado = lDPDetalle.VNegociadoV
                End If 'If no vendido
            End If ' Fecha de Vencimiento >= FCompra

        Next lNODePlan

        lDPDetalle.FReserva2 = lFReserva2

        ' After the loop, lFCorte and lVNODePlan belong to the last Titulo node processed. For
        ' these two fondeadores the loop's VNegociadoV is replaced by the present value of
        ' CantidadVendidos payments of ValorCuotaCorriente. Every other NDocF keeps the summed
        ' disbursement.
        Select Case lDPDetalle.NDocF
            Case "8600067979"
                lDays1 = New Days360
                liDiasmora = lDays1.Days360(lFCorte, lDPDetalle.FPPago.AddMonths(-1), True)

                ' Here the rate is made monthly by dividing by 12. The value is then reduced by
                ' simple daily interest: a rate of 0.24, VNegociadoV of 1,000,000 and 10 days
                ' subtract 6,666.67.
                lDPDetalle.VNegociadoV = Math.Round(PV(CDbl(lVNODePlan / 12), lDPDetalle.CantidadVendidos, ValorCuotaCorriente) * -1, oloParametros.Decimales)  'Valor presente
                lVDiasVenc = Math.Round(((lVNODePlan / 360) * lDPDetalle.VNegociadoV) * liDiasmora, 2)
                lDPDetalle.VNegociadoV = lDPDetalle.VNegociadoV - lVDiasVenc

            Case "860043186"
                lDays = New Days360
                ' Here the rate is treated as effective annual and converted to monthly: 0.12
                ' gives 1.12^(1/12) - 1 = 0.0095 after rounding. The present value is then scaled
                ' by 1 - (monthly/30) * days, so 15 days gives 0.99525.
                lInteresEA = Math.Round(Math.Pow(CDbl(1 + lVNODePlan), CDbl(1 / 12)) - 1, 4)
                liDiasVenc = lDays.Days360(lFCorte, lDPDetalle.FPPago.AddMonths(-1), True)
                lDPDetalle.VNegociadoV = Math.Round(PV(CDbl(lInteresEA), lDPDetalle.CantidadVendidos, ValorCuotaCorriente) * -1, oloParametros.Decimales)  'Valor presente
                lDPDetalle.VNegociadoV = lDPDetalle.VNegociadoV * (1 + ((lInteresEA / 30) * (-liDiasVenc)))
        End Select

        ' ProcesoFR picks the reserve formula. The Select on ioProyectoVenta.Proceso that follows
        ' overwrites FReserva for codes 1 to 5, so this result survives only for other Proceso
        ' values.
        lsProceso = xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ProcesoFR").InnerText

        Select Case lsProceso
            Case "2"
                ' The first title's capital, less the rounded AVAL discount, feeds a fixed
                ' installment over the sold count. The reserve is 5% of installments times count,
                ' divided by 1.16: 100,000 x 10 gives 43,103.45. This needs at least one title.
                Dim lVVenta As Double = lDPTitulos(0).Capital - Math.Round(getDtos("AVAL"), oloParametros.Decimales)
                Dim lCuotaFija As Double
                lCuotaFija = lDPTitulos(0).CalculoCuotaFija(lVVenta, lTasaCuota0, lDPDetalle.CantidadVendidos, oloParametros.Decimales)
                lMora = lCuotaFija
                lDPDetalle.FReserva = Math.Round(((lMora * lDPDetalle.CantidadVendidos) * 0.05) / 1.16, oloParametros.Decimales)
            Case "3"
                ' The ValorFR attribute text is converted to a number implicitly, so its decimal
                ' format must suit the current culture.
                lDPDetalle.FReserva = Math.Round(((lDPDetalle.VNegociadoV) + lDPDetalle.VendidoXMil) * xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ValorFR").InnerText, oloParametros.Decimales)
            Case "4" 'CIR RSG GLOBAL PXC

                lDPDetalle.FReserva = Math.Round(lDPDetalle.ValorCuota * lDPDetalle.CantidadVendidos * xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ValorFR").InnerText, oloParametros.Decimales)
        End Select

        Select Case ioProyectoVenta.Proceso
            Case "1" 'RSG PXC
                ' Only this case reads PFR1 as a percentage. Codes 3 and 4 multiply by PFR1
                ' directly.
                lDPDetalle.FReserva = Math.Round((lDPDetalle.VNegociadoV) * (ioProyectoVenta.PFR1 / 100), oloParametros.Decimales)
            Case "2" 'IFC EXR/19% ok
                ' Algebraically this is PFR1 / 1.16. The guard only avoids dividing by zero when
                ' nothing was sold.
                If lDPDetalle.CantidadVendidos > 0 Then lDPDetalle.FReserva = Math.Round((ioProyectoVenta.PFR1 / lDPDetalle.CantidadVendidos * lDPDetalle.CantidadVendidos) / 1.16, oloParametros.Decimales) Else lDPDetalle.FReserva = 0
            Case "3" 'CIR RSG GLOBAL
                lDPDetalle.FReserva = Math.Round((lDPDetalle.VNegociadoV + lDPDetalle.VendidoXMil) * ioProyectoVenta.PFR1, oloParametros.Decimales)
            Case "4" 'CIR RSG GLOBAL PXC

                lDPDetalle.FReserva = Math.Round(lDPDetalle.ValorCuota * lDPDetalle.CantidadVendidos * ioProyectoVenta.PFR1, oloParametros.Decimales)
            Case "5" 'PDV

                lDPDetalle.FReserva = 0
        End Select


        Dim lFreservaG As Decimal = Nothing

        lFreservaG = Math.Round(lDPDetalle.VNegociadoV * 0.05, oloParametros.Decimales)

        ' The project-wide totals add the sold and unsold parts.
        lDPDetalle.VTotalNegociado = lDPDetalle.VNegociadoV + lDPDetalle.VNegociadoNV
        lDPDetalle.TotalKPropio = lDPDetalle.VendidoKPropio + lDPDetalle.NoVendidoKPropio
        lDPDetalle.TotalSPropio = lDPDetalle.VendidoSPropio + lDPDetalle.NoVendidoSPropio
        lDPDetalle.TotalINV = lDPDetalle.VendidoInteres + lDPDetalle.NoVendidoInteres
        lDPDetalle.TotalXMilV = lDPDetalle.VendidoXMil + lDPDetalle.NoVendidoXMil

        Dim lsConsignar As Double = 0
        Dim lXMilCONT As Double = 0
        Dim lVConcesionario As Double = 0
        ' FReserva2 changes from the summed discounted values to VNegociadoV minus that sum. A
        ' zero stays zero, and every later FReserva2 <> 0 branch relies on that.
        If lDPDetalle.FReserva2 <> 0 Then
            lDPDetalle.FReserva2 = Math.Round(lDPDetalle.VNegociadoV - lDPDetalle.FReserva2, oloParametros.Decimales)
        End If

        ' The amount to deposit is VNegociadoV - AbonoK + AVAL - FReserva, less FReserva2 when
        ' there is one and less VendidoXMil under F4xmilCont. For example, 1,000,000 - 600,000 +
        ' 20,000 - 50,000 - 4,000 gives 366,000.
        If ioProyectoVenta.F4xmilCont Then
            If lDPDetalle.FReserva2 <> 0 Then
                lsConsignar = Math.Round(lDPDetalle.VNegociadoV - lDPDetalle.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva - lDPDetalle.FReserva2 - lDPDetalle.VendidoXMil, oloParametros.Decimales)
            Else
                lsConsignar = Math.Round(lDPDetalle.VNegociadoV - lDPDetalle.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva - lDPDetalle.VendidoXMil, oloParametros.Decimales)
            End If

        Else
            If lDPDetalle.FReserva2 <> 0 Then
                lsConsignar = Math.Round(lDPDetalle.VNegociadoV - lDPDetalle.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva - lDPDetalle.FReserva2, oloParametros.Decimales)
            Else
                lsConsignar = Math.Round(lDPDetalle.VNegociadoV - lDPDetalle.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva, oloParametros.Decimales)
            End If
        End If

        ' VendidoXMil is reported in the balances only when F4xmilCont is set. Otherwise 0 is
        ' reported.
        If ioProyectoVenta.F4xmilCont Then
            lXMilCONT = Math.Round(lDPDetalle.VendidoXMil, oloParametros.Decimales)
        Else
            lXMilCONT = 0
        End If

        ' Trailing spaces in IdEstado are ignored. For a CREADO project the dealer amount deducts
        ' CapitalInicial and the reserves. There, VNegociadoV - FReserva2 equals the original
        ' summed discounted value, because FReserva2 was turned into the gap above. Any other
        ' state gets VNegociadoV - FReserva.
        Select Case IdEstado.TrimEnd
            Case "CREADO"
                If ioProyectoVenta.F4xmilCont Then
                    If lDPDetalle.FReserva2 <> 0 Then
                        lVConcesionario = Math.Round(lDPDetalle.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva - (lDPDetalle.VNegociadoV - lDPDetalle.FReserva2) - lDPDetalle.VendidoXMil, oloParametros.Decimales)
                    Else
                        lVConcesionario = Math.Round(lDPDetalle.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva - lDPDetalle.VendidoXMil, oloParametros.Decimales)
                    End If
                Else
                    If lDPDetalle.FReserva2 <> 0 Then
                        lVConcesionario = Math.Round(lDPDetalle.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva - (lDPDetalle.VNegociadoV - lDPDetalle.FReserva2), oloParametros.Decimales)
                    Else
                        lVConcesionario = Math.Round(lDPDetalle.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - lDPDetalle.FReserva, oloParametros.Decimales)
                    End If
                End If
            Case Else
                lVConcesionario = Math.Round(lDPDetalle.VNegociadoV - lDPDetalle.FReserva, oloParametros.Decimales)
        End Select

        'Crear XML de Transacción
        Dim lXMoTrx As New Xml.XmlDocument
        ' Values are concatenated unescaped, using current-culture formatting. An account or value
        ' containing a quote or < makes LoadXml fail.
        Dim lsXML As String = "<TRX>"
        lsXML = lsXML & "<CUENTAS>"
        lsXML = lsXML & "<CUENTA TIPO='IdDestino' VALOR='" & xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ctaDestino").InnerText & "' />"
        lsXML = lsXML & "<CUENTA TIPO='IdCuentaFR' VALOR='" & ioProyectoVenta.CuentaFR & "' />"
        lsXML = lsXML & "<CUENTA TIPO='IdCuentaFR2' VALOR='" & ioProyectoVenta.CuentaFR2 & "' />"
        lsXML = lsXML & "</CUENTAS>"
        lsXML = lsXML & "<MEMOS>"
        lsXML = lsXML & "<MEMO TIPO='CuentaCNC' VALOR='' />"
        lsXML = lsXML & "</MEMOS>"

        lsXML = lsXML & "<TERCEROS>"
        lsXML = lsXML & "<TERCERO TIPO='IUEmpresa' VALOR=''/>"
        lsXML = lsXML & "</TERCEROS>"

        lsXML = lsXML & "<SALDOS>"
        lsXML = lsXML & "<SALDO TIPO='VTotalNegociado' VALOR='" & lDPDetalle.VTotalNegociado & "'/>"
        lsXML = lsXML & "<SALDO TIPO='NoVendidoXMil' VALOR='" & lDPDetalle.NoVendidoXMil & "'/>"
        lsXML = lsXML & "<SALDO TIPO='VNegociadoV' VALOR='" & lDPDetalle.VNegociadoV & "'/>"
        lsXML = lsXML & "<SALDO TIPO='AbonoK' VALOR='" & lDPDetalle.AbonoK & "'/>"
        lsXML = lsXML & "<SALDO TIPO='InteresK' VALOR='" & lDPDetalle.InteresKI & "'/>"
        lsXML = lsXML & "<SALDO TIPO='VendidoKPropio' VALOR='" & lDPDetalle.VendidoKPropio & "'/>"
        lsXML = lsXML & "<SALDO TIPO='VendidoXMil' VALOR='" & lXMilCONT & "'/>"
        lsXML = lsXML & "<SALDO TIPO='TotalXMilV' VALOR='" & lDPDetalle.TotalXMilV & "'/>"
        lsXML = lsXML & "<SALDO TIPO='VendidoInteres' VALOR='" & lDPDetalle.VendidoInteres & "'/>"
        lsXML = lsXML & "<SALDO TIPO='TotalINV' VALOR='" & lDPDetalle.TotalINV & "'/>"
        lsXML = lsXML & "<SALDO TIPO='NoVendidoInteres' VALOR='" & lDPDetalle.NoVendidoInteres & "'/>"
        lsXML = lsXML & "<SALDO TIPO='NoInteresKI' VALOR='" & lDPDetalle.NoInteresKI & "'/>"
        lsXML = lsXML & "<SALDO TIPO='FReserva' VALOR='" & lDPDetalle.FReserva & "'/>"
        lsXML = lsXML & "<SALDO TIPO='VCONSIGNAR' VALOR='" & lsConsignar & "'/>"
        lsXML = lsXML & "<SALDO TIPO='VConcesionario' VALOR='" & lVConcesionario & "'/>"
        ' FReserva2 is rounded to 2 decimals here, independent of oloParametros.Decimales.
        lsXML = lsXML & "<SALDO TIPO='FReserva2' VALOR='" & Math.Round(lDPDetalle.FReserva2, 2) & "'/>"
        lsXML = lsXML & "<SALDO TIPO='FReserva' VALOR='" & Math.Round(lDPDetalle.FReserva2, 2) & "'/>"
        lsXML = lsXML & "<SALDO TIPO='FReservaKI' VALOR='" & Math.Round(lDPDetalle.FReserva + Math.Round(lDPDetalle.FReserva2, oloParametros.Decimales), oloParametros.Decimales) & "'/>"
        lsXML = lsXML & "<SALDO TIPO='FReservaGlobal' VALOR='" & Math.Round(lDPDetalle.VNegociadoV * 0.05, oloParametros.Decimales) & "'/>"
        lsXML = lsXML & "<SALDO TIPO='CVendidas' VALOR='" & lDPDetalle.CantidadVendidos & "'/>"
        lsXML = lsXML & "</SALDOS>"
        ' The CPROPIAS elements of the unsold titles follow SALDOS inside TRX.
        lsXML = lsXML & lsPlan
        lsXML = lsXML & "</TRX>"
        lXMoTrx.LoadXml(lsXML)

        'Crear XML de Títulos
        Dim logxMLProyecto As New Xml.XmlDocument

        Dim lxsmDUA As Xml.Serialization.XmlSerializer
        ' The updated titles, including skipped past-due ones, are serialized to memory and loaded
        ' into a document. Finally disposes the stream even when serialization fails.
        lxsmDUA = New XmlSerializer(GetType(List(Of DPTitulos)))

        lxmlCuotas = New IO.MemoryStream
        Try
            lxsmDUA.Serialize(lxmlCuotas, lDPTitulos)
            lxmlCuotas.Flush()
            lxmlCuotas.Seek(0, IO.SeekOrigin.Begin)
            logxMLProyecto.Load(lxmlCuotas)
        Finally
            If Not lxmlCuotas Is Nothing Then
                CType(lxmlCuotas, IDisposable).Dispose()
            End If
        End Try

        Dim loCarteras = New ListaCuentas(gsConexion, gsIdLorrinix)
        ' The root is renamed back to TITULOS, keeping the inner XML. This is the shape the start
        ' of the method expects, so a later call can round-trip it.
        logxMLProyecto.LoadXml("<TITULOS>" & logxMLProyecto.DocumentElement.InnerXml & "</TITULOS>")
        ' The cash-flow XML is built from the product node, the TRX balances and the account list
        ' opened on gsConexion.
        lDPDetalle.XMLFlujos = getXMLFlujos(xNodeProducto, lXMoTrx, loCarteras).OuterXml
        lDPDetalle.XMLTrx = logxMLProyecto.OuterXml

        ' The detail list is replaced by one holding only the rebuilt detail. The caller sees this
        ' through ByRef.
        ioProyectoVenta.Detalle = New List(Of ProyVentasDetalle)
        ioProyectoVenta.Detalle.Add(lDPDetalle)

        If Not lDPDetalle Is Nothing Then
            ' This runs after the detail is replaced and before serialization, so anything it sets
            ' on the project appears in the returned XML.
            registrarCambioV3(lDPDetalle, ioProyectoVenta)
        End If

        Dim lXMLProyecto As New Xml.XmlDocument
        Dim lxs As XmlSerializer
        ' The whole project, with its new detail, is serialized to memory and returned as an
        ' XmlDocument. The stream is disposed in Finally.
        lxs = New XmlSerializer(GetType(ProyVentas))
        Dim lxmlProyectoVenta As IO.MemoryStream
        lxmlProyectoVenta = New IO.MemoryStream
        Try
            lxs.Serialize(lxmlProyectoVenta, ioProyectoVenta)
            lxmlProyectoVenta.Flush()
            lxmlProyectoVenta.Seek(0, IO.SeekOrigin.Begin)
            lXMLProyecto.Load(lxmlProyectoVenta)
        Finally
            If Not lxmlProyectoVenta Is Nothing Then
                CType(lxmlProyectoVenta, IDisposable).Dispose()
            End If
        End Try

        Return lXMLProyecto

    End Function
#End Region 'Venta de Títulos

End Class
