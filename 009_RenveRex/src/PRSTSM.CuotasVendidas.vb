' Turns the installment titles defined in xDefinicionTitulos into a sale to a funder. First the
' loan's up-to-date amortization schedule is built inside a short database transaction. Each title
' is then dated, checked for eligibility, discounted to a present value and added to either the
' sold (F) or own (P) totals on one ProyVentasDetalle. Those totals feed the reserve,
' amount-to-deposit and dealer figures, which are written as a TRX XML of accounts and balances
' for getXMLFlujos. The titles are serialized into the detail, the detail replaces the project's
' detail list and goes to registrarCambioV3, and the updated ProyVentas is returned as XML.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Math
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

#Region "registrar cuotas vendidas"
    ''' <summary>
    ''' ioProyectoVenta is both read and changed: its Detalle list, NoOperaciones and ValorNegociado
    ''' are replaced or updated, and the returned document is that same object serialized.
    ''' xDefinicionTitulos must hold /Titulos/Titulo nodes with NoCheque, Banco, CuentaB, CodBanco,
    ''' Cuota and Aplica attributes, plus a /Titulos/Adicional node with ProcesoFR and ctaDestino.
    ''' xNodeProducto is only passed on to getXMLFlujos.
    ''' </summary>
    Public Function registrarCuotasVendidas(ByRef ioProyectoVenta As ProyVentas, xDefinicionTitulos As XmlDocument, gsConexion As String, xNodeProducto As XmlNode) As XmlDocument

        ' Set after the first title in the definition, so interes360 keeps that title's day count
        ' and later titles do not overwrite it.
        Dim bDiasCalculados As Boolean = False
        Dim i As Integer

        Dim dValorXMil As Double
        Dim dVNegociado As Double
        Dim dVConcesionario As Double
        Dim interesTitulo As Decimal
        ' Running sum of each kept title's discounted second reserve; it stays zero when PFR2 is
        ' zero.
        Dim dFReserva2 As Double = 0
        Dim dVConsignar As Double
        Dim fechaVencimiento As Date
        Dim fechaBase As Date
        Dim nMes As Integer = 0
        Dim dValorCuota As Double = 0
        ' Holds only the titles that pass the date and value test. The capital-at-maturity loop
        ' and the serialized XMLTrx both use this list, and the cuota-fija branch reads its first
        ' element.
        Dim lstTitulos As List(Of DPTitulos) = New List(Of DPTitulos)
        Dim oListaCuentas As ListaCuentas
        Dim xSerializerTitulos As XmlSerializer = New XmlSerializer(lstTitulos.GetType())  'Titulos
        Dim nTransaccion As Int64   ' numero de la transaccion
        Dim oLorrinix As FRNLorrinix = New FRNLorrinix(gsIdLorrinix)

        Dim dSaldo As Double
        Dim sParametros As String
        Dim sCPropias As String = ""
        Dim oDetalle As ProyVentasDetalle = New ProyVentasDetalle
        Dim dInteresDescuento As Double = 0
        ' Starts at the first payment date; the DiasExactos branch reads it before the loop, so
        ' fechaBase becomes one month before FPPago.
        Dim fechaTitulo As Date = ioProyectoVenta.FPPago
        Dim cXMLAmortizacion As XmlDocument = New XmlDocument
        Dim cXMLAmortizacionReal As XmlDocument = New XmlDocument
        Dim dSaldoCapitalAnterior As Double = 0
        Dim sTransaccion As String
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()

        Dim xParametros As XmlDocument = New XmlDocument     'Parametros para la llamada

        Dim oSQL As GSQL
        ' Day count of the first title in the definition, used by the +INTERESXCAPITAL formula as
        ' the days beyond a 30-day month.
        Dim interes360 As Integer
        Dim valorPresente As Decimal

        ' A Nothing first element leaves the new empty detail in place; either way the detail is
        ' reset and refilled below.
        If ioProyectoVenta.Detalle(0) IsNot Nothing Then
            oDetalle = ioProyectoVenta.Detalle(0)
        End If

        'Blanquea el Detalle
        oDetalle.CantidadVendidos = 0
        ' Every accumulator the title loop adds to starts at zero, so a detail reused from an
        ' earlier run carries no old totals into this sale.
        oDetalle.VendidoKPropio = 0
        oDetalle.VendidoSPropio = 0
        oDetalle.VendidoXMil = 0
        oDetalle.VendidoInteres = 0
        oDetalle.CantidadVendidos = 0
        oDetalle.TotalXCuotaVendido = 0
        oDetalle.VNegociadoV = 0
        oDetalle.AbonoK = 0
        oDetalle.InteresKI = 0
        oDetalle.VNegociadoNV = 0
        oDetalle.NoVendidoXMil = 0
        oDetalle.NoVendidoInteres = 0
        oDetalle.NoVendidoKPropio = 0
        oDetalle.NoVendidoSPropio = 0
        oDetalle.TotalXCuotaNoVendido = 0
        oDetalle.NoAbonoK = 0
        oDetalle.NoInteresKI = 0
        'Fin Blanquear defaults

        oDetalle.NoPrestamo = Ctivo
        ' Loan and funder reference values are copied onto the detail, which is what getXMLFlujos,
        ' registrarCambioV3 and the serialized project later see.
        oDetalle.Nombre = Me.Descripcion
        oDetalle.IdPrestamo = IdPrestamo
        oDetalle.ValorCuota = ValorCuotaTotal
        oDetalle.Desembolso = CapitalInicial
        oDetalle.FPPago = ioProyectoVenta.FPPago
        oDetalle.TDocF = ioProyectoVenta.TDocFondeador
        oDetalle.NDocF = ioProyectoVenta.NDocFondeador
        oDetalle.Ctivo = ioProyectoVenta.Ctivo
        oDetalle.CodCtivo = ioProyectoVenta.CodCtivo

        ' FPG is the last scheduled date, FechaInicial plus Plazo months. It is written as
        ' yyyy/MM/dd so the text has one fixed format regardless of culture.
        sParametros = "<PARAMETROS><ATRIBUTO ID='FPG'>" & FechaInicial.AddMonths(Plazo).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='EXTRACTO'>1</ATRIBUTO>"

        sParametros &= "<ATRIBUTO ID='FLAGS'>" & getFlagsDefecto(0, False, Nothing, 0, Nothing) & "</ATRIBUTO>"

        sParametros &= "</PARAMETROS>"
        xParametros.LoadXml(sParametros)

        oSQL = New GSQL(gsConexion)
        ' Opens a transaction on a new connection. crearTransaccion fills nTransaccion and
        ' sTransaccion, and cmd carries the transaction into getAmortizacionRealTrx.
        cmd = oSQL.crearTransaccion(nTransaccion, sTransaccion)

        ' For a loan still in CREADO state, the saldo is forced to the full CapitalInicial so the
        ' schedule is computed from the whole principal. The previous value is restored right
        ' after the call.
        If Me.IdEstado.ToUpper.Trim = "CREADO" Then
            dSaldoCapitalAnterior = Me.PRSTMSSALDOS.SaldoCapital
            Me.PRSTMSSALDOS.SaldoCapital = CapitalInicial
        End If
        cXMLAmortizacionReal = Me.getAmortizacionRealTrx(False, False, FechaInicial.AddMonths(Plazo), cmd, xParametros, False, Nothing, True, False, False, Nothing, True, Nothing, False)
        ' The transaction is committed and the connection closed before any title is processed, so
        ' nothing later in this method runs inside it.
        If cmd IsNot Nothing Then
            cmd.Transaction.Commit()
            oSQL.closeConnection()
        End If

        If Me.IdEstado.ToUpper.Trim = "CREADO" Then Me.PRSTMSSALDOS.SaldoCapital = dSaldoCapitalAnterior

        ' The AmortizacionAlDia children are copied under a new root of the same name, so the
        ' paths AmortizacionAlDia/Cuota[...] and DocumentElement.SelectSingleNode("Cuota[...]")
        ' resolve against this smaller document. If the node is absent, cXMLAmortizacion stays
        ' empty and the Cuota lookups below find nothing.
        If Not cXMLAmortizacionReal.SelectSingleNode("PRESTAMO/AmortizacionAlDia") Is Nothing Then
            cXMLAmortizacion = New XmlDocument
            cXMLAmortizacion.LoadXml("<AmortizacionAlDia>" & cXMLAmortizacionReal.SelectSingleNode("PRESTAMO/AmortizacionAlDia").InnerXml & "</AmortizacionAlDia>")
        End If

        ' With no paid installments, the balance is the full principal. Otherwise it is the Saldo
        ' of the schedule row whose NoCuota equals Cpagadas; for example, Cpagadas 3 reads row 3.
        If PRSTMSSALDOS.Cpagadas = 0 Then
            dSaldo = CapitalInicial
        Else
            dSaldo = cXMLAmortizacion.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & PRSTMSSALDOS.Cpagadas & "']").Attributes("Saldo").Value
        End If

        Dim oFondeador As Fondeador = New Fondeador
        ' The funder is found by document type and number joined with a hyphen. Its DiasExactos
        ' and CuotaTotal flags steer the day base and which installment amount is sold.
        oFondeador = oLorrinix.get_FondeadoreXDocumento(TDocFondeador & "-" & NDocFondeador)
        ' DiasExactos counts days from one month before the first payment date; otherwise days are
        ' counted from the purchase date FCompra.
        If oFondeador.DiasExactos Then
            fechaBase = fechaTitulo.AddMonths(-1)
        Else
            fechaBase = ioProyectoVenta.FCompra
        End If


        ' nMes counts loop iterations, so each title's date is FPPago plus its position in the
        ' definition, not its Cuota number. It is incremented before the PV calls, so the first
        ' title is discounted over 1 period, the second over 2, and so on.
        nMes = 0
        'Definicion del total Vendido y total no Vendido por Fondeador
        'Todos los titulos
        For Each xNode As XmlNode In xDefinicionTitulos.SelectNodes("/Titulos/Titulo")
            Dim Titulo As DPTitulos = New DPTitulos
            Titulo.NoCheque = xNode.Attributes("NoCheque").InnerText
            Titulo.Banco = xNode.Attributes("Banco").InnerText
            Titulo.CuentaB = xNode.Attributes("CuentaB").InnerText
            Titulo.CodBanco = xNode.Attributes("CodBanco").InnerText
            Titulo.Cuota = xNode.Attributes("Cuota").InnerText
            '-------------------------------------
            ' calculo de Fechas de los titulos
            '------------------------------------

            ' al final sumamos un mes a la fecha para que coincida con la amortizacion
            fechaTitulo = ioProyectoVenta.FPPago.AddMonths(nMes)
            nMes += 1

            interesTitulo = Titulo.Interes

            Titulo.TDocumento = "CHEQUE"

            gsFFestivo = fechaTitulo   'me va a servir para despues pintar los festivos en la tabla de amortizacion para que sean modificables
            ' When business days are required, the date is pushed forward until it is neither a
            ' weekend day nor a listed holiday. Sunday moves 1 day, Saturday 2 days and a holiday
            ' 1 day, and the loop rechecks after every move; a Saturday followed by a Monday
            ' holiday lands on Tuesday. gsFFestivo is kept equal to the candidate date at every
            ' step.
            If ioProyectoVenta.Fhabiles Then
                While (fechaTitulo.DayOfWeek = DayOfWeek.Sunday) OrElse (fechaTitulo.DayOfWeek = DayOfWeek.Saturday) OrElse (oFestivos.Exists(AddressOf buscaFestivo))

                    If fechaTitulo.DayOfWeek = DayOfWeek.Sunday Then 'domingo
                        fechaTitulo = fechaTitulo.AddDays(1)
                        gsFFestivo = fechaTitulo ' nueva fecha correcta ya con tener en cuenta el domingo pero no los feriados
                    ElseIf fechaTitulo.DayOfWeek = DayOfWeek.Saturday Then 'sabado
                        fechaTitulo = fechaTitulo.AddDays(2)
                        gsFFestivo = fechaTitulo
                    ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then ' dia festivo
                        fechaTitulo = fechaTitulo.AddDays(1)
                        gsFFestivo = fechaTitulo
                    End If

                End While
            End If
            'fecha calculadas

            If ioProyectoVenta.ValorAnualidad = 360 Then
                Dim clsDias360 As Days360 = New Days360()
                Dim clsDias360B As Days360 = New Days360()
                ' With a 360-day year the days come from the Days360 helper; otherwise the Else
                ' branch uses plain calendar days from DateDiff. Both count from fechaBase to the
                ' adjusted title date.
                Titulo.DiasVenta = clsDias360B.Days360(fechaBase, fechaTitulo, True)

                If bDiasCalculados = False Then
                    interes360 = Titulo.DiasVenta
                    bDiasCalculados = True

                End If
            Else
                ' Calendar days: with fechaBase 30 days before the title date, DiasVenta is 30,
                ' which the default PV branch turns into 30/365 of a year when ValorAnualidad is
                ' 365.
                Titulo.DiasVenta = DateDiff(DateInterval.Day, fechaBase, fechaTitulo)
                If bDiasCalculados = False Then

                    interes360 = Titulo.DiasVenta

                    bDiasCalculados = True

                End If
            End If

            Titulo.FVencimiento = fechaTitulo
            dValorCuota = 0

            ' The funder's CuotaTotal flag picks the full installment (CuotaTotal attribute) or
            ' the current installment (CuotaCorriente) from the schedule row matching this title's
            ' Cuota.
            If oFondeador.CuotaTotal Then
                dValorCuota = cXMLAmortizacion.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes("CuotaTotal").Value
            Else
                dValorCuota = cXMLAmortizacion.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes("CuotaCorriente").Value
            End If

            fechaVencimiento = cXMLAmortizacion.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes("FechaVencimiento").Value
            ' The project-level CuotaTotal text overrides the funder's choice. "TRUE" or "FALSE",
            ' in any case and trimmed, picks the attribute; Nothing, "NULL" or any other text
            ' keeps the funder's pick.
            If Not ioProyectoVenta.CuotaTotal Is Nothing Then
                If Not ioProyectoVenta.CuotaTotal.Trim.ToUpper.Equals("NULL") Then
                    If ioProyectoVenta.CuotaTotal.Trim.ToUpper.Equals("TRUE") Then
                        dValorCuota = cXMLAmortizacion.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes("CuotaTotal").Value
                    ElseIf ioProyectoVenta.CuotaTotal.Trim.ToUpper.Equals("FALSE") Then
                        dValorCuota = cXMLAmortizacion.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes("CuotaCorriente").Value
                    End If
                End If
            End If

            ' A title is kept only if its adjusted date and the schedule's due date are both on or
            ' after FCompra and its amount is at least ValorCuotaCorriente. A title failing this
            ' test is left out of every total and out of lstTitulos.
            If fechaTitulo >= ioProyectoVenta.FCompra AndAlso dValorCuota >= ValorCuotaCorriente AndAlso fechaVencimiento >= ioProyectoVenta.FCompra Then

                ' Either sentinel date checked here means there is no sale limit date; with a
                ' limit, only titles dated on or before it are marked sold. The Aplica attribute
                ' can still set Vendido to False further down.
                If ioProyectoVenta.FechaLimiteVTA = Date.MinValue OrElse ioProyectoVenta.FechaLimiteVTA = CDate("1900/01/01") OrElse fechaTitulo <= ioProyectoVenta.FechaLimiteVTA Then
                    ' el titulo se puede vender
                    Titulo.Vendido = True
                Else
                    Titulo.Vendido = False
                End If
                Titulo.ValorTitulo = Round(dValorCuota, oloParametros.Decimales)
                Try
                    ' Present value of the title by methodology. Financial.PV with a zero payment
                    ' returns -FV/(1+rate)^n, so the * -1 gives a positive discounted amount.
                    Select Case ioProyectoVenta.Metodologia.ToUpper
                        Case "+INTERES", "+INTERESPRE"
                            ' Monthly rate Tasa/12 over nMes periods. Example: Tasa 0.12, second
                            ' title (nMes 2), ValorTitulo 1000 gives 1000/1.01^2 = 980.30.
                            valorPresente = Round(Financial.PV(CType(oDetalle.Tasa / 12D, Double), nMes, 0, CType(Titulo.ValorTitulo, Double), DueDate.EndOfPeriod) * -1D, oloParametros.Decimales)

                        Case "+INTERESXCAPITAL"
                            ' The capital part is discounted at the monthly equivalent of Tasa,
                            ' (1+Tasa)^(1/12)-1. The interest part discounts, at Me.Interes/100
                            ' per month, the title's monthly interest prorated by
                            ' (interes360-30)/30 months. That part is zero when the first title
                            ' spans exactly 30 days.
                            Dim ValorPresente_Capital As Double = Round(Financial.PV(((1 + oDetalle.Tasa) ^ (1 / 12)) - 1, nMes, 0, Titulo.ValorTitulo, DueDate.EndOfPeriod) * -1D, oloParametros.Decimales)
                            Dim ValorPresente_Intereses As Double = Round(Financial.PV(Me.Interes / 100, nMes, 0, Titulo.ValorTitulo * (((1 + oDetalle.Tasa) ^ (1 / 12)) - 1) * (interes360 - 30) / 30, DueDate.EndOfPeriod) * -1D, oloParametros.Decimales)
                            valorPresente = ValorPresente_Capital + ValorPresente_Intereses
                        Case Else
                            ' Default: Tasa is an annual rate applied over
                            ' DiasVenta/ValorAnualidad years. Example: Tasa 0.20, 90 days and a
                            ' 360-day year give 1000/1.20^0.25 = 955.44.
                            valorPresente = Round(Financial.PV(oDetalle.Tasa, CType(Titulo.DiasVenta, Double) / ioProyectoVenta.ValorAnualidad, 0, CType(Titulo.ValorTitulo, Double), DueDate.EndOfPeriod) * -1D, oloParametros.Decimales)
                    End Select
                Catch ex As Exception

                End Try

                ' When F4xmilNeg is set, the 0.004 charge reduces the disbursed value. For the
                ' single funder document number tested here, the value is divided by 1.004 (1004
                ' gives 1000); for others it is multiplied by 0.996 (1004 gives 999.98).
                If ioProyectoVenta.F4xmilNeg Then
                    If ioProyectoVenta.NDocFondeador.Equals("9002818503") Then
                        Titulo.VDesembolso = Round(CType(valorPresente, Double) - (CType(valorPresente, Double) - (CType(valorPresente, Double) / 1.004)), oloParametros.Decimales)
                    Else
                        Titulo.VDesembolso = Round(CType(valorPresente, Double) - ((CType(valorPresente, Double) * 0.004)), oloParametros.Decimales)
                    End If
                Else
                    Titulo.VDesembolso = Round(valorPresente, oloParametros.Decimales)
                End If

                ' Titulo.Interes is the discount earned, ValorTitulo minus its present value.
                ' AbonoK is the principal part of installment number Cuota in a level-payment
                ' schedule over Plazo periods at Interes/100: Pmt gives the negative payment, the
                ' two * -1D keep its sign, and PV discounts it over the Plazo-Cuota+1 remaining
                ' periods. Example: 1000 over 12 periods at 1% pays 88.85, so for Cuota 12 AbonoK
                ' is 88.85/1.01 = 87.97.
                Try
                    'Calcular el interes del titulo

                    Titulo.Interes = Round(Titulo.ValorTitulo - valorPresente, oloParametros.Decimales)
                    ''abono a Capital KI

                    Titulo.AbonoK = Financial.PV(CType(Interes / 100D, Double), (Plazo - Titulo.Cuota + 1), 0, Financial.Pmt(CType(Interes / 100D, Double), Plazo, Round(CapitalInicial, oloParametros.Decimales), 0, DueDate.EndOfPeriod) * -1D * -1D, DueDate.EndOfPeriod)
                    ' InteresKI is the rest of the title value once that principal part is
                    ' removed.
                    Titulo.InteresKI = Titulo.ValorTitulo - Titulo.AbonoK

                    '*********
                    ' venta
                    Titulo.FReserva = Round((CType(Titulo.VDesembolso, Decimal) * (ioProyectoVenta.PFR1 / 100D)), oloParametros.Decimales)
                    ' XMil for this title. The first fixed funder number takes what the 1.004
                    ' division removed. A second fixed number applies 0.004 to the present value
                    ' net of the title's reserve, rounding before multiplying. All other funders
                    ' apply 0.004 to the present value.
                    If ioProyectoVenta.NDocFondeador.Equals("9002818503") Then
                        Titulo.XMil = Round(CType(valorPresente, Double) - (CType(valorPresente, Double) / 1.004), oloParametros.Decimales)
                    ElseIf ioProyectoVenta.NDocFondeador.Equals("8001201843") Then
                        Titulo.XMil = Round(valorPresente - Titulo.FReserva, oloParametros.Decimales) * 0.004
                    Else
                        Titulo.XMil = Round(CType(valorPresente, Double) * 0.004, oloParametros.Decimales)
                    End If
                    'cobro del 4xmil
                    If ioProyectoVenta.F4xmilNeg Then
                        ' The XMil amount counts as a cost on the title only when F4xmilNeg is on.
                        Titulo.Costos = Titulo.XMil
                    Else
                        Titulo.Costos = 0
                    End If
                    ' The reserve per title is PFR1 percent of the disbursed value; for example,
                    ' PFR1 10 on 950 gives 95.
                    Titulo.FReserva = Round((Titulo.VDesembolso * (ioProyectoVenta.PFR1 / 100D)), oloParametros.Decimales)
                    If Not ioProyectoVenta.PFR2 = 0 Then
                        ' The second reserve is the title value discounted at PFR2 percent a year
                        ' over DiasVenta/ValorAnualidad years. These amounts are summed into
                        ' dFReserva2, which later becomes VNegociadoV minus this sum.
                        Titulo.FReserva2 = Financial.PV(ioProyectoVenta.PFR2 / 100D, CType(Titulo.DiasVenta, Double) / ioProyectoVenta.ValorAnualidad, 0, CType(Titulo.ValorTitulo, Double), DueDate.EndOfPeriod) * -1
                        dFReserva2 += Titulo.FReserva2
                    Else
                        Titulo.FReserva2 = 0
                        dFReserva2 = 0
                    End If

                Catch ex As Exception

                End Try

                ' Capital of the schedule row for this Cuota. Seguro falls back to zero when the
                ' row has no Seguro attribute.
                Titulo.Capital = Round(CType(cXMLAmortizacion.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes.GetNamedItem("Capital").Value, Double), oloParametros.Decimales)

                If Not cXMLAmortizacion.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes.GetNamedItem("Seguro") Is Nothing Then
                    Titulo.Seguro = Round(CType(cXMLAmortizacion.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & Titulo.Cuota & "']").Attributes.GetNamedItem("Seguro").Value, Double), oloParametros.Decimales)
                Else
                    Titulo.Seguro = 0
                End If

                'Datos adicionales, llenar datos del banco si esta en la NOTA
                Dim dbDoc As XmlDocument = New XmlDocument
                Dim gdoc As String = String.Empty
                ' If a note workbook exists for this IdLorrinix and loan Descripcion, its data
                ' overrides the bank and cheque fields read from xDefinicionTitulos.
                If aoStorage.existe("Notas\" & IdLorrinix.Trim & "\" & Descripcion.Trim & ".xml", gdoc) Then
                    dbDoc = aoStorage.getXML("Notas\" & IdLorrinix.Trim & "\" & Descripcion.Trim & ".xml", gdoc)

                    Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(dbDoc.NameTable)
                    ' Prefix for the Office XML spreadsheet namespace, so the XPath can address
                    ' the Workbook, Worksheet, Row and Cell elements.
                    nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")


                    ' Picks the row of the Titulos sheet whose first cell's Data equals this
                    ' title's Cuota.
                    Dim dbNode As XmlNode = dbDoc.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='" & Titulo.Cuota & "']", nsmgr)
                    If Not dbNode Is Nothing Then

                        ' Cells are read by position within the row: 1 is the emission date, 2 the
                        ' due date, 3 the bank, 4 the bank code, 5 the account, 7 the cheque
                        ' number and 9 the document type. A position past the row's end yields
                        ' Nothing from ChildNodes, which the Is Nothing checks cover. An empty
                        ' cell has no child and keeps the earlier value.
                        If dbNode.ChildNodes(7).HasChildNodes Then Titulo.NoCheque = dbNode.ChildNodes(7).ChildNodes(0).InnerText
                        If Not dbNode.ChildNodes(5) Is Nothing Then
                            If dbNode.ChildNodes(5).HasChildNodes Then Titulo.CuentaB = dbNode.ChildNodes(5).ChildNodes(0).InnerText
                        End If

                        If Not dbNode.ChildNodes(3) Is Nothing Then
                            If dbNode.ChildNodes(3).HasChildNodes Then Titulo.Banco = dbNode.ChildNodes(3).ChildNodes(0).InnerText
                        End If

                        If Not dbNode.ChildNodes(4) Is Nothing Then
                            If dbNode.ChildNodes(4).HasChildNodes Then Titulo.CodBanco = dbNode.ChildNodes(4).ChildNodes(0).InnerText
                        End If

                        ' Emission and due dates go through CDate, so the cell text must parse
                        ' under the current culture.
                        If dbNode.ChildNodes(1).HasChildNodes Then Titulo.FEmisionC = CDate(dbNode.ChildNodes(1).ChildNodes(0).InnerText)
                        If dbNode.ChildNodes(2).HasChildNodes Then Titulo.FVencimientoC = CDate(dbNode.ChildNodes(2).ChildNodes(0).InnerText)

                        If Not dbNode.ChildNodes(9) Is Nothing Then
                            If dbNode.ChildNodes(9).HasChildNodes Then Titulo.TDocumento = dbNode.ChildNodes(9).ChildNodes(0).InnerText
                        End If
                    End If
                End If
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'Datos adicionales
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                Titulo.Anualizado = Round(CType(Titulo.DiasVenta / 365, Double), 4)

                ' Aplica false keeps the title as own portfolio (P): it is forced unsold, added to
                ' the not-sold totals and listed in a CPROPIAS block with its due date and value.
                ' Aplica true marks it funded (F) and adds it to the sold totals and the count.
                ' Titulo.VNegociado records its group's running total at that point; sold
                ' disbursements of 500 then 480 give 500 and 980.
                If Not CType(xNode.Attributes("Aplica").Value, Boolean) Then

                    Titulo.TipoF = "P"
                    Titulo.Vendido = False
                    oDetalle.VNegociadoNV = Round(oDetalle.VNegociadoNV + Titulo.VDesembolso, oloParametros.Decimales)
                    oDetalle.NoVendidoXMil = Round(oDetalle.NoVendidoXMil + Titulo.XMil, oloParametros.Decimales)
                    oDetalle.NoVendidoInteres = Round(oDetalle.NoVendidoInteres + Titulo.Interes, oloParametros.Decimales)
                    oDetalle.NoVendidoKPropio = Round(oDetalle.NoVendidoKPropio + Titulo.Capital, oloParametros.Decimales)
                    oDetalle.NoVendidoSPropio = Round(oDetalle.NoVendidoSPropio + Titulo.Seguro, oloParametros.Decimales)
                    oDetalle.TotalXCuotaNoVendido = Round(oDetalle.TotalXCuotaNoVendido + Titulo.ValorTitulo, oloParametros.Decimales)
                    oDetalle.NoAbonoK = oDetalle.NoAbonoK + Titulo.AbonoK
                    oDetalle.NoInteresKI = oDetalle.NoInteresKI + Titulo.InteresKI
                    Titulo.VNegociado = oDetalle.VNegociadoNV
                    ' Each own title appends its own CPROPIAS wrapper, so several own titles give
                    ' several sibling blocks inside TRX.
                    sCPropias &= "<CPROPIAS>"
                    sCPropias &= "<CPROPIA FVENCIMIENTO='" & Titulo.FVencimiento & "' VALOR='" & Titulo.ValorTitulo & "'/>"
                    sCPropias &= "</CPROPIAS>"
                Else
                    Titulo.TipoF = "F"
                    oDetalle.VendidoKPropio = Round(oDetalle.VendidoKPropio + Titulo.Capital, oloParametros.Decimales)
                    oDetalle.VendidoSPropio = Round(oDetalle.VendidoSPropio + Titulo.Seguro, oloParametros.Decimales)
                    oDetalle.VendidoXMil = Round(oDetalle.VendidoXMil + Titulo.XMil, oloParametros.Decimales)
                    oDetalle.VendidoInteres = Round(oDetalle.VendidoInteres + Titulo.Interes, oloParametros.Decimales)
                    oDetalle.CantidadVendidos = Round(oDetalle.CantidadVendidos + 1, oloParametros.Decimales)
                    oDetalle.TotalXCuotaVendido = Round(oDetalle.TotalXCuotaVendido + Titulo.ValorTitulo, oloParametros.Decimales)
                    oDetalle.VNegociadoV = Round(oDetalle.VNegociadoV + Titulo.VDesembolso, oloParametros.Decimales)
                    oDetalle.AbonoK = oDetalle.AbonoK + Titulo.AbonoK
                    oDetalle.InteresKI = oDetalle.InteresKI + Titulo.InteresKI
                    Titulo.VNegociado = oDetalle.VNegociadoV
                End If
                ' Only titles that passed the eligibility test reach the list, sold or not.
                lstTitulos.Add(Titulo)
            End If
        Next
        oDetalle.FReserva2 = dFReserva2
        ' Reserve by Proceso. 1 is PFR1 percent of sold disbursements. 2 reduces to PFR1/1.16 when
        ' any title is sold. 3 uses PFR1 as a direct factor on sold disbursements plus XMil, and 4
        ' on ValorCuota times the count. 5 is zero, and any other value leaves FReserva as it was.
        Select Case ioProyectoVenta.Proceso
            Case "1"
                oDetalle.FReserva = Round((oDetalle.VNegociadoV) * (ioProyectoVenta.PFR1 / 100D), oloParametros.Decimales)
            Case "2"
                If oDetalle.CantidadVendidos > 0 Then oDetalle.FReserva = Round((ioProyectoVenta.PFR1 / oDetalle.CantidadVendidos * oDetalle.CantidadVendidos) / 1.16, oloParametros.Decimales) Else oDetalle.FReserva = 0
            Case "3"
                oDetalle.FReserva = Round((oDetalle.VNegociadoV + oDetalle.VendidoXMil) * (ioProyectoVenta.PFR1), oloParametros.Decimales)
            Case "4"
                oDetalle.FReserva = Round((oDetalle.ValorCuota * oDetalle.CantidadVendidos) * (ioProyectoVenta.PFR1), oloParametros.Decimales)
            Case "5"
                oDetalle.FReserva = 0
        End Select

        Select Case ioProyectoVenta.Metodologia.Trim.ToUpper
            Case "+INTERES"
                ' Discounts the sold amount by simple interest for the days between one month
                ' before FPPago and FCompra, at PTasa/12/30 per day. Example: 10000 sold, 10 days
                ' and PTasa 0.24 give 10000*10*0.24/360 = 66.67.
                Dim resta360 As Integer = DateDiff("D", ioProyectoVenta.FPPago.AddMonths(-1), ioProyectoVenta.FCompra, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                dInteresDescuento = oDetalle.VNegociadoV * resta360 * (ioProyectoVenta.PTasa / 12D / 30D)
                oDetalle.VNegociadoV = oDetalle.VNegociadoV - dInteresDescuento
            Case "+INTERESPRE"
                Dim restaInteresPre As Integer = DateDiff("D", ioProyectoVenta.FPPago.AddMonths(-1), ioProyectoVenta.FCompra, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                ' Same day count, but applied to CapitalVendido at Me.Interes/100/30 per day.
                dInteresDescuento = oDetalle.CapitalVendido * restaInteresPre * (Me.Interes / 100D / 30D)
                oDetalle.VNegociadoV = oDetalle.VNegociadoV - dInteresDescuento
        End Select

        ' ProcesoFR must be present in the definition. Its branches set FReserva, but the Proceso
        ' select that follows replaces the value whenever Proceso is 1 to 5.
        Dim procesoFR As String = xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ProcesoFR").InnerText

        If procesoFR = "2" Then
            'CUOTA FIJA
            Dim valorCuotaFija As Decimal
            ' Needs at least one kept title. The fixed installment comes from the first title's
            ' capital minus the AVAL discount, its interest and the sold count. The reserve is
            ' that installment times the count times 0.05/1.16, rounded to 2 places.
            Dim dblValorCapitalCuotaFija As Double = lstTitulos(0).CalculoCuotaFija(lstTitulos(0).Capital - Round(getDtos("AVAL"), oloParametros.Decimales), lstTitulos(0).Interes, oDetalle.CantidadVendidos, oloParametros.Decimales)
            valorCuotaFija = dblValorCapitalCuotaFija
            oDetalle.FReserva = Round((valorCuotaFija) * (oDetalle.CantidadVendidos) * 0.05 / 1.16, 2)

        ElseIf procesoFR = "3" Then
            ' ValorFR from the definition is used as a direct factor, not a percentage.
            oDetalle.FReserva = Round((oDetalle.VNegociadoV + oDetalle.VendidoXMil) * (xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ValorFR").InnerText), oloParametros.Decimales)

        ElseIf procesoFR = "4" Then

            oDetalle.FReserva = Round((oDetalle.ValorCuota * oDetalle.CantidadVendidos) * (xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ValorFR").InnerText), oloParametros.Decimales)
        End If

        ' Same Proceso rules as before, applied last, so they decide the final FReserva when
        ' Proceso is 1 to 5.
        Select Case ioProyectoVenta.Proceso
            Case "1"
                oDetalle.FReserva = Round((oDetalle.VNegociadoV) * (ioProyectoVenta.PFR1 / 100D), oloParametros.Decimales)
            Case "2"
                If oDetalle.CantidadVendidos > 0 Then oDetalle.FReserva = Round((ioProyectoVenta.PFR1 / oDetalle.CantidadVendidos * oDetalle.CantidadVendidos) / 1.16, oloParametros.Decimales) Else oDetalle.FReserva = 0
            Case "3"
                oDetalle.FReserva = Round((oDetalle.VNegociadoV + oDetalle.VendidoXMil) * (ioProyectoVenta.PFR1), oloParametros.Decimales)
            Case "4"
                oDetalle.FReserva = Round((oDetalle.ValorCuota * oDetalle.CantidadVendidos) * (ioProyectoVenta.PFR1), oloParametros.Decimales)
            Case "5"
                oDetalle.FReserva = 0
        End Select

        Dim FRGlobal As Decimal = 0
        ' The global reserve is 5% of the sold negotiated value (10000 gives 500). It stays zero
        ' for the one funder number excluded here.
        If Not ioProyectoVenta.NDocFondeador = "9002818503" Then
            FRGlobal = Round(oDetalle.VNegociadoV * 0.05, oloParametros.Decimales)
        End If


        'Totales
        oDetalle.VTotalNegociado = oDetalle.VNegociadoV + oDetalle.VNegociadoNV
        ' Totals combine the sold and not-sold sides; VTotalNegociado uses VNegociadoV after any
        ' methodology discount.
        oDetalle.TotalKPropio = oDetalle.VendidoKPropio + oDetalle.NoVendidoKPropio
        oDetalle.TotalSPropio = oDetalle.VendidoSPropio + oDetalle.NoVendidoSPropio
        oDetalle.TotalINV = oDetalle.VendidoInteres + oDetalle.NoVendidoInteres
        oDetalle.TotalXMilV = oDetalle.VendidoXMil + oDetalle.NoVendidoXMil
        oDetalle.PRetenida = ioProyectoVenta.PRetenida

        dVNegociado = oDetalle.VNegociadoV
        i = 1
        Dim TotalCapitalVencimiento As Integer = 0
        ' Capital at maturity runs down from the sold negotiated value. Each title gets the
        ' previous remaining amount minus what calcularCapitalVencimiento returns for its date,
        ' and that return becomes the next remaining amount. Both are Integer, so the amounts are
        ' whole numbers; starting at 10000, returns of 9000 then 7900 give 1000 and 1100.
        Dim Capitalanterior As Integer = CInt(oDetalle.VNegociadoV)

        For Each Titulo As DPTitulos In lstTitulos
            TotalCapitalVencimiento = Round(calcularCapitalVencimiento(ioProyectoVenta.Metodologia, oDetalle.Tasa, Titulo.FVencimiento, oDetalle.FPPago, lstTitulos.Count, lstTitulos), oloParametros.Decimales)
            Titulo.CapitalVencimiento = Capitalanterior - TotalCapitalVencimiento
            Capitalanterior = TotalCapitalVencimiento
            i = i + 1
        Next

        dVConsignar = 0
        dValorXMil = 0
        dVConcesionario = 0
        ' From here FReserva2 holds VNegociadoV minus the summed discounted second reserves. A
        ' zero sum keeps it zero, which is what the branches below test.
        If Not (oDetalle.FReserva2 = 0) Then
            oDetalle.FReserva2 = Round(oDetalle.VNegociadoV - oDetalle.FReserva2, oloParametros.Decimales)
        End If
        ' Amount to deposit: sold negotiated value minus AbonoK, plus the rounded AVAL discount,
        ' minus FReserva. FReserva2 is also subtracted when non-zero, and VendidoXMil when
        ' F4xmilCont is set. Example: 10000 - 900 + 0 - 500 - 40 = 8560.
        If ioProyectoVenta.F4xmilCont Then  ' NO COBRA COMISION LORRINIX POR SEPARADO
            If Not oDetalle.FReserva2 = 0 Then
                dVConsignar = Round(oDetalle.VNegociadoV - oDetalle.AbonoK + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva - oDetalle.FReserva2 - oDetalle.VendidoXMil, oloParametros.Decimales)
            Else
                dVConsignar = Round(oDetalle.VNegociadoV - oDetalle.AbonoK + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva - oDetalle.VendidoXMil, oloParametros.Decimales)
            End If

        Else  ' COBRA COMISION LORRINIX POR SEPARADO
            If Not oDetalle.FReserva2 = 0 Then
                dVConsignar = Round(oDetalle.VNegociadoV - oDetalle.AbonoK + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva - oDetalle.FReserva2, oloParametros.Decimales)
            Else
                dVConsignar = Round(oDetalle.VNegociadoV - oDetalle.AbonoK + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva, oloParametros.Decimales)
            End If
        End If

        ' VendidoXMil enters the balances only when F4xmilCont is set; otherwise that entry is
        ' zero, while TotalXMilV still carries both sides.
        If ioProyectoVenta.F4xmilCont Then  ' NO COBRA COMISION LORRINIX POR SEPARADO
            dValorXMil = Round(oDetalle.VendidoXMil, oloParametros.Decimales)
        Else
            dValorXMil = 0
        End If

        ' For CREADO loans, the dealer amount subtracts CapitalInicial plus the same reserve and
        ' XMil deductions as the deposit amount, with (VNegociadoV - FReserva2) as the
        ' second-reserve term. Every other state gets VNegociadoV minus FReserva.
        Select Case IdEstado.TrimEnd
            Case "CREADO"
                If ioProyectoVenta.F4xmilCont Then  ' NO COBRA COMISION LORRINIX POR SEPARADO
                    If Not oDetalle.FReserva2 = 0 Then
                        dVConcesionario = Round(oDetalle.VNegociadoV - CapitalInicial + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva - (oDetalle.VNegociadoV - oDetalle.FReserva2) - oDetalle.VendidoXMil, oloParametros.Decimales)
                    Else
                        dVConcesionario = Round(oDetalle.VNegociadoV - CapitalInicial + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva - oDetalle.VendidoXMil, oloParametros.Decimales)
                    End If
                Else  ' COBRA COMISION LORRINIX POR SEPARADO
                    If Not oDetalle.FReserva2 = 0 Then
                        dVConcesionario = Round(oDetalle.VNegociadoV - CapitalInicial + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva - (oDetalle.VNegociadoV - oDetalle.FReserva2), oloParametros.Decimales)
                    Else
                        dVConcesionario = Round(oDetalle.VNegociadoV - CapitalInicial + Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalle.FReserva, oloParametros.Decimales)
                    End If

                End If

            Case Else
                dVConcesionario = Round(oDetalle.VNegociadoV - oDetalle.FReserva, oloParametros.Decimales)
        End Select

        Dim xTrx As XmlDocument = New XmlDocument
        'cuentas y memos
        Dim xTrxDoc As String = "<TRX>"
        ' Accounts, memos and third parties go to getXMLFlujos together with the balances.
        ' IdDestino comes from the definition's ctaDestino, and the reserve accounts come from the
        ' project.
        xTrxDoc &= "<CUENTAS>"
        xTrxDoc &= "<CUENTA TIPO='IdDestino' VALOR='" & xDefinicionTitulos.SelectSingleNode("/Titulos/Adicional/@ctaDestino").InnerText & "' />"
        xTrxDoc &= "<CUENTA TIPO='IdCuentaFR' VALOR='" & ioProyectoVenta.CuentaFR & "' />"
        xTrxDoc &= "<CUENTA TIPO='IdCuentaFR2' VALOR='" & ioProyectoVenta.CuentaFR2 & "' />"
        xTrxDoc &= "</CUENTAS>"
        xTrxDoc &= "<MEMOS>"
        xTrxDoc &= "<MEMO TIPO='CuentaCNC' VALOR='' />"
        xTrxDoc &= "</MEMOS>"

        xTrxDoc &= "<TERCEROS>"
        xTrxDoc &= "<TERCERO TIPO='IUEmpresa' VALOR=''/>"
        xTrxDoc &= "</TERCEROS>"

        'saldos

        xTrxDoc &= "<SALDOS>"
        ' Each balance is written with the default ToString of its value. FReserva2 is rounded to
        ' 2 places here, while FReservaKI adds FReserva and FReserva2 rounded to the configured
        ' decimals.
        xTrxDoc &= "<SALDO TIPO='VTotalNegociado' VALOR='" & oDetalle.VTotalNegociado & "'/>"
        xTrxDoc &= "<SALDO TIPO='NoVendidoXMil' VALOR='" & oDetalle.NoVendidoXMil & "'/>"
        xTrxDoc &= "<SALDO TIPO='VNegociadoV' VALOR='" & oDetalle.VNegociadoV & "'/>"
        xTrxDoc &= "<SALDO TIPO='AbonoK' VALOR='" & oDetalle.AbonoK & "'/>"
        xTrxDoc &= "<SALDO TIPO='InteresK' VALOR='" & oDetalle.InteresKI & "'/>"
        xTrxDoc &= "<SALDO TIPO='VendidoKPropio' VALOR='" & oDetalle.VendidoKPropio & "'/>"
        xTrxDoc &= "<SALDO TIPO='VendidoXMil' VALOR='" & dValorXMil & "'/>"
        xTrxDoc &= "<SALDO TIPO='TotalXMilV' VALOR='" & oDetalle.TotalXMilV & "'/>"
        xTrxDoc &= "<SALDO TIPO='VendidoInteres' VALOR='" & oDetalle.VendidoInteres & "'/>"
        xTrxDoc &= "<SALDO TIPO='TotalINV' VALOR='" & oDetalle.TotalINV & "'/>"
        xTrxDoc &= "<SALDO TIPO='NoVendidoInteres' VALOR='" & oDetalle.NoVendidoInteres & "'/>"
        xTrxDoc &= "<SALDO TIPO='NoInteresKI' VALOR='" & oDetalle.NoInteresKI & "'/>"
        xTrxDoc &= "<SALDO TIPO='FReserva' VALOR='" & oDetalle.FReserva & "'/>"
        xTrxDoc &= "<SALDO TIPO='VCONSIGNAR' VALOR='" & dVConsignar & "'/>"
        xTrxDoc &= "<SALDO TIPO='VConcesionario' VALOR='" & dVConcesionario & "'/>"
        xTrxDoc &= "<SALDO TIPO='FReserva2' VALOR='" & Math.Round(oDetalle.FReserva2, 2) & "'/>"
        xTrxDoc &= "<SALDO TIPO='FReservaKI' VALOR='" & Round(oDetalle.FReserva + Math.Round(oDetalle.FReserva2, oloParametros.Decimales), oloParametros.Decimales) & "'/>"
        xTrxDoc &= "<SALDO TIPO='FReservaGlobal' VALOR='" & FRGlobal & "'/>"
        xTrxDoc &= "<SALDO TIPO='CVendidas' VALOR='" & oDetalle.CantidadVendidos & "'/>"
        xTrxDoc &= "</SALDOS>"
        ' CPROPIAS blocks for own titles; this part is empty when every kept title was sold.
        xTrxDoc &= sCPropias
        xTrxDoc &= "</TRX>"
        xTrx.LoadXml(xTrxDoc)  ' Aqui genero el archivo XML de cuentas y saldos para ir a la contabilidad

        'Volver el listado de titulos a xml
        'Serializo el objeto para convertirlo a XML
        Dim dbDocT As XmlDocument = New XmlDocument
        Dim dbXMLSerializerT As XmlSerializer = New XmlSerializer(GetType(List(Of DPTitulos)))
        Using XmlMemoryStreamT As MemoryStream = New MemoryStream()
            ' Seeking back to the start is needed before Load, since writing leaves the stream
            ' position at its end.
            dbXMLSerializerT.Serialize(XmlMemoryStreamT, lstTitulos)
            XmlMemoryStreamT.Flush()
            XmlMemoryStreamT.Seek(0, SeekOrigin.Begin)
            dbDocT.Load(XmlMemoryStreamT)
        End Using
        oListaCuentas = New ListaCuentas(gsConexion, gsIdLorrinix)

        ' flujos
        dbDocT.LoadXml("<TITULOS>" & dbDocT.DocumentElement.InnerXml & "</TITULOS>")
        ' The serializer's ArrayOfDPTitulos root was renamed to TITULOS by rewrapping its children
        ' just above. The ledger flows come from the TRX document and the account list.
        oDetalle.XMLFlujos = getXMLFlujos(xNodeProducto, xTrx, oListaCuentas).OuterXml
        oDetalle.XMLTrx = dbDocT.OuterXml


        ' The project ends with exactly one detail. Since the list holds the oDetalle reference,
        ' the rate, DTF and other changes made below still reach it.
        ioProyectoVenta.Detalle = New List(Of ProyVentasDetalle)
        ioProyectoVenta.Detalle.Add(oDetalle)


        'La tasa sera variable
        If ioProyectoVenta.AplicaAjuste Then
            ' AplicaAjuste means a variable rate, so tasaFija is its opposite.
            oDetalle.tasaFija = False
        Else
            oDetalle.tasaFija = True
        End If


        oDetalle.PuntosDTF = ioProyectoVenta.PuntosDTF

        Try
            ' Any failure getting the DTF for the purchase date stores zero.
            oDetalle.DTF = oLorrinix.getDTFxFecha(ioProyectoVenta.FCompra)
        Catch ex As Exception
            oDetalle.DTF = 0
        End Try


        ' Counts this sale and records its sold negotiated value after the methodology discount.
        ioProyectoVenta.NoOperaciones += 1
        ioProyectoVenta.ValorNegociado = oDetalle.VNegociadoV

        If Not oDetalle Is Nothing Then
            ' The filled detail and updated project go to registrarCambioV3 before serialization,
            ' so any changes it makes to ioProyectoVenta appear in the returned XML.
            Me.registrarCambioV3(oDetalle, ioProyectoVenta)
        End If

        Dim xmlproyventas As XmlDocument = New XmlDocument
        Dim xSerializer As XmlSerializer = New XmlSerializer(GetType(ProyVentas))

        Using XmlMemoryStream As MemoryStream = New MemoryStream()
            ' The returned document is ioProyectoVenta serialized with XmlSerializer, so it
            ' carries the new detail with its XMLFlujos and XMLTrx strings.
            xSerializer.Serialize(XmlMemoryStream, ioProyectoVenta)
            XmlMemoryStream.Flush()
            XmlMemoryStream.Seek(0, SeekOrigin.Begin)
            xmlproyventas.Load(XmlMemoryStream)
        End Using

        Return xmlproyventas
    End Function

#End Region

End Class
