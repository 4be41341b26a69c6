' Handles the resale of a loan's portfolio in three steps. GenerarTrx_Flujo_ReVenta walks the sale
' rows against the loan's initial amortization schedule and prices the rows marked for sale. It
' adds a ProyVentasDetalle carrying the flow XML and the serialized titles to the project, and
' returns the project as XML. procesarReVentaPRSTMS later reads that detail, builds a bank account
' description and calls CRIngresoReVentaV2. CRIngresoReVentaV2 saves the loan, the resale and the
' transaction state inside one SQL transaction. It commits only when all three succeed.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports PrisaDex

Partial Public Class PRSTSM



#Region "Adiciones Para reventas"

    ''' <summary>
    ''' Builds one resale detail for the current loan and appends it to ioProyecto.Detail.
    ''' ioProyecto is ByRef and is changed in place, and the same project is also returned
    ''' serialized as XML. Any exception is rethrown to the caller.
    ''' </summary>
    Public Function GenerarTrx_Flujo_ReVenta(ByRef ioProyecto As ProyVentas, ByVal isCuentaDestino As String, ByVal ioNodoTrxProducto As XmlNode, ByVal ioListaCuentas As ListaCuentas, ByRef lError As Long, ByRef sError As String) As XmlDocument
        Dim olFRNLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim lMoratorios As Double

        Dim llfest As New List(Of Festivos)

        Dim lcodtitulo As String = ""
        Dim xmlCuenta As New XmlDocument
        Dim xmlTitulos As New XmlDocument

        lMoratorios = 0

        Dim lnumero As Integer = 1

        Dim lVFacialPropio As Double = 0

        Try
            ' The holiday list is loaded here but is not read again in this method.
            llfest = olFRNLorrinix.get_Festivos

            xmlCuenta.LoadXml("<VALIDACIONES/>")   'Archivo que contiene las validaciones

            Dim lTotalVendido As Double = 0

            Dim lProyectoVentasDetalle As New ProyVentasDetalle
            Dim lobjTitulosDP As New List(Of DPTitulos)

            Dim descontados As Integer = 0

            ' The detail starts from this loan's own fields. Later lines overwrite IdPrestamo and
            ' Desembolso with the same values.
            lProyectoVentasDetalle.NoPrestamo = CLng(Ctivo)
            lProyectoVentasDetalle.Nombre = Descripcion
            lProyectoVentasDetalle.IdPrestamo = CDbl(IdPrestamo)
            lProyectoVentasDetalle.ValorCuota = CDbl(ValorCuotaTotal)
            lProyectoVentasDetalle.Desembolso = CapitalInicial

            'Obtenemos la información de la cartera que se va a vender en esta venta
            xmlTitulos = olFRNLorrinix.get_VentaDetallexIdPrestamo(IdPrestamo, "", "")
            Dim xmlAmortizacionActivo As New XmlDocument
            xmlAmortizacionActivo = getAmortizacionInicial()

            ' Each VentaDetalle row is paired with amortization installment number lnumero,
            ' counting from 1. The third row therefore reads Cuota[@NoCuota='3']. If there are
            ' more rows than installments, SelectSingleNode returns Nothing and the attribute read
            ' throws.
            For Each lCartera As XmlNode In xmlTitulos.SelectNodes("/RESPUESTA/VentaDetalle")
                Dim lTitulo As New DPTitulos
                lTitulo.Capital = Math.Round(CDbl(xmlAmortizacionActivo.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & lnumero.ToString & "']").Attributes.GetNamedItem("Capital").Value), oloParametros.Decimales)
                lTitulo.Seguro = Math.Round(CDbl(xmlAmortizacionActivo.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & lnumero.ToString & "']").Attributes.GetNamedItem("Seguro").Value), oloParametros.Decimales)

                ' Each optional attribute is copied only when present, so a missing one leaves the
                ' DPTitulos property at its initial value.
                If (Not lCartera.Attributes("TipoDocumento") Is Nothing) Then lTitulo.TDocumento = lCartera.Attributes("TipoDocumento").InnerText
                If (Not lCartera.Attributes("FechaVencimiento") Is Nothing) Then lTitulo.FVencimiento = lCartera.Attributes("FechaVencimiento").InnerText
                If (Not lCartera.Attributes("NoDocumento") Is Nothing) Then lTitulo.NoCheque = lCartera.Attributes("NoDocumento").InnerText
                If (Not lCartera.Attributes("Banco") Is Nothing) Then lTitulo.Banco = lCartera.Attributes("Banco").InnerText
                If (Not lCartera.Attributes("CuentaBancaria") Is Nothing) Then lTitulo.CuentaB = lCartera.Attributes("CuentaBancaria").InnerText

                If (Not lCartera.Attributes("DiasVenta") Is Nothing) Then lTitulo.DiasVenta = lCartera.Attributes("DiasVenta").InnerText
                If (Not lCartera.Attributes("ValorFondoR") Is Nothing) Then lTitulo.FReserva = lCartera.Attributes("ValorFondoR").InnerText
                If (Not lCartera.Attributes("Cuota") Is Nothing) Then lTitulo.Cuota = lCartera.Attributes("Cuota").InnerText
                If (Not lCartera.Attributes("CapitalAlVencimiento") Is Nothing) Then lTitulo.CapitalVencimiento = lCartera.Attributes("CapitalAlVencimiento").InnerText

                If (Not lCartera.Attributes("ValorNegociacion") Is Nothing) Then lTitulo.VNegociado = lCartera.Attributes("ValorNegociacion").InnerText
                ' ValorNegociacion seeds both VNegociado and VDesembolso. For rows marked for
                ' sale, VDesembolso is recomputed below.
                If (Not lCartera.Attributes("ValorNegociacion") Is Nothing) Then lTitulo.VDesembolso = lCartera.Attributes("ValorNegociacion").InnerText

                If (Not lCartera.Attributes("ValorFondoR2") Is Nothing) Then lTitulo.FReserva2 = lCartera.Attributes("ValorFondoR2").InnerText
                If (Not lCartera.Attributes("CodBanco") Is Nothing) Then lTitulo.CodBanco = lCartera.Attributes("CodBanco").InnerText

                ' Every title gets the loan's full installment value as its face value, whatever
                ' sale row it came from.
                lTitulo.ValorTitulo = Math.Round(ValorCuotaTotal, oloParametros.Decimales)

                ' TipoF must be present on every row, otherwise reading InnerText throws. Rows
                ' arriving as "P" leave as "F" and are flagged sold. All other rows leave as "P"
                ' and unsold, and they add nothing to the totals.
                If (lCartera.Attributes("TipoF").InnerText = "P") Then 'Identificamos una Venta a Propio

                    'Calculamos lo que el Deceval nos va a mandar en las Simulaciones
                    lTitulo.DiasVenta = CInt(DateDiff(DateInterval.Day, ioProyecto.FCompra, lTitulo.FVencimiento))
                    lTitulo.TipoF = "F" 'Cambiamos el Tipo de Flujo y Sumamos al vendidos Proipios

                    descontados = descontados + 1
                    lTitulo.Vendido = True
                    Dim lSimulacion As Decimal
                    Try
                        ' Discounts the face value over DiasVenta / ValorAnualidad periods at
                        ' PTasa. The result is negated because PV returns a negative amount for a
                        ' positive future value. If PV throws, lSimulacion keeps its default of 0.
                        ' Interes then equals the whole face value and VDesembolso becomes 0.
                        lSimulacion = Math.Round(Microsoft.VisualBasic.Financial.PV(CDbl(ioProyecto.PTasa), lTitulo.DiasVenta / CDbl(ioProyecto.ValorAnualidad), 0, CDbl(lTitulo.ValorTitulo), DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                    Catch ex As Exception

                    End Try
                    ' The interest on a sold title is the discount: face value minus present
                    ' value.
                    lTitulo.Interes = Math.Round(lTitulo.ValorTitulo - lSimulacion, oloParametros.Decimales)


                    ' For this one funder document the XMil charge is taken out of the amount
                    ' (lSimulacion - lSimulacion/1.004). For every other funder it is added on top
                    ' (lSimulacion × 0.004). With lSimulacion = 1004, the first gives 4 and the
                    ' second gives 4.016.
                    If (ioProyecto.NDocFondeador.Equals("9002818503")) Then
                        lTitulo.XMil = CDec(Math.Round(CDbl(lSimulacion) - (CDbl(lSimulacion) / 1.004), oloParametros.Decimales))
                    Else
                        lTitulo.XMil = CDec(Math.Round(CDbl(lSimulacion) * 0.004, oloParametros.Decimales))
                    End If

                    ' When F4xmilNeg is set, the XMil amount computed above is subtracted from the
                    ' disbursement. Otherwise the full present value is disbursed.
                    If (ioProyecto.F4xmilNeg) Then
                        If (ioProyecto.NDocFondeador.Equals("9002818503")) Then
                            lTitulo.VDesembolso = CDec(Math.Round(CDbl(lSimulacion) - (CDbl(lSimulacion) - (CDbl(lSimulacion) / 1.004)), oloParametros.Decimales))
                        Else
                            lTitulo.VDesembolso = CDec(Math.Round(CDbl(lSimulacion) - (CDbl(lSimulacion) * 0.004), oloParametros.Decimales))
                        End If

                    Else
                        lTitulo.VDesembolso = Math.Round(lSimulacion, oloParametros.Decimales)
                    End If
                    ' Pmt gives the level installment for CapitalInicial over Plazo periods at
                    ' Interes percent. The double negation leaves its negative sign, so PV
                    ' discounts that installment over the Plazo - Cuota + 1 remaining periods to a
                    ' positive amount. With Plazo 12 and Cuota 12, it is discounted one period.
                    lTitulo.AbonoK = Microsoft.VisualBasic.Financial.PV(Interes / 100, Plazo - lTitulo.Cuota + 1, 0, Microsoft.VisualBasic.Financial.Pmt(Interes / 100, Plazo, Math.Round(CapitalInicial, oloParametros.Decimales), 0, DueDate.EndOfPeriod) * -1 * -1, DueDate.EndOfPeriod)
                    ' InteresKI is the part of the face value not covered by the discounted
                    ' installment AbonoK.
                    lTitulo.InteresKI = lTitulo.ValorTitulo - lTitulo.AbonoK
                    'Sumamos los Valores X Cuota, X de Mil, y Amortizaciones
                    lProyectoVentasDetalle.VNominalC = lProyectoVentasDetalle.VNominalC + CDbl(ValorCuotaTotal)
                    ' Reserve amounts from sold rows are summed here. For Proceso values 1 to 5,
                    ' the Select Case below replaces the sum. Any other value keeps it.
                    lProyectoVentasDetalle.FReserva = lProyectoVentasDetalle.FReserva + CDbl(lTitulo.FReserva)

                    lProyectoVentasDetalle.VendidoKPropio = Math.Round(lProyectoVentasDetalle.VendidoKPropio + lTitulo.Capital, oloParametros.Decimales)
                    lProyectoVentasDetalle.VendidoSPropio = Math.Round(lProyectoVentasDetalle.VendidoSPropio + lTitulo.Seguro, oloParametros.Decimales)

                    lProyectoVentasDetalle.VendidoXMil = Math.Round(lProyectoVentasDetalle.VendidoXMil + CDbl(lTitulo.XMil), oloParametros.Decimales)
                    lProyectoVentasDetalle.VendidoInteres = Math.Round(lProyectoVentasDetalle.VendidoInteres + CDbl(lTitulo.Interes), oloParametros.Decimales)
                    ' CantidadVendidos is simply incremented by one. The rounding does not change
                    ' an integer count.
                    lProyectoVentasDetalle.CantidadVendidos = CInt(Math.Round(CDec(lProyectoVentasDetalle.CantidadVendidos + 1), oloParametros.Decimales))
                    lProyectoVentasDetalle.TotalXCuotaVendido = Math.Round(lProyectoVentasDetalle.TotalXCuotaVendido + CDbl(lTitulo.ValorTitulo), oloParametros.Decimales)

                    lProyectoVentasDetalle.AbonoK = lProyectoVentasDetalle.AbonoK + lTitulo.AbonoK
                    lProyectoVentasDetalle.InteresKI = lProyectoVentasDetalle.InteresKI + lTitulo.InteresKI
                    lProyectoVentasDetalle.VNegociadoV = Math.Round(lProyectoVentasDetalle.VNegociadoV + CDbl(lTitulo.VDesembolso), oloParametros.Decimales)

                Else
                    lTitulo.TipoF = "P"
                    lTitulo.Vendido = False
                End If

                ' Sold and unsold titles both go into the list, so the serialized titles cover
                ' every sale row.
                lobjTitulosDP.Add(lTitulo)

                lnumero = lnumero + 1
            Next

            Dim lxmlTrx As New XmlDocument
            lProyectoVentasDetalle.TDocF = TDocFondeador
            lProyectoVentasDetalle.NDocF = NDocFondeador

            lProyectoVentasDetalle.Ctivo = ioProyecto.Ctivo
            lProyectoVentasDetalle.CodCtivo = CStr(ioProyecto.CodCtivo)

            lProyectoVentasDetalle.IdPrestamo = CDbl(IdPrestamo)
            lProyectoVentasDetalle.FPPago = ioProyecto.FPPago
            lProyectoVentasDetalle.IdCuentaDestino = CLng(isCuentaDestino)
            lProyectoVentasDetalle.Desembolso = CapitalInicial

            ' NoVendidoInteres is not assigned in this method, so TotalINV holds whatever value
            ' the new detail object starts with plus the sold interest.
            lProyectoVentasDetalle.TotalINV = lProyectoVentasDetalle.VendidoInteres + lProyectoVentasDetalle.NoVendidoInteres
            ' Proceso selects the reserve rule. With VNegociadoV = 1,000,000 and PFR1 = 5, case 1
            ' gives 50,000. Case 3 multiplies by PFR1 without dividing by 100. Case 4 works from
            ' the installment value times the sold count.
            Select Case ioProyecto.Proceso
                Case "1"
                    lProyectoVentasDetalle.FReserva = Math.Round((lProyectoVentasDetalle.VNegociadoV) * (ioProyecto.PFR1 / 100), oloParametros.Decimales)
                Case "2"
                    If lProyectoVentasDetalle.CantidadVendidos > 0 Then
                        ' The sold count cancels out, so any positive count gives PFR1 / 1.16.
                        ' With PFR1 = 116 the result is 100.
                        lProyectoVentasDetalle.FReserva = Math.Round(((ioProyecto.PFR1 / lProyectoVentasDetalle.CantidadVendidos) * lProyectoVentasDetalle.CantidadVendidos / (1.16)), oloParametros.Decimales)
                    Else
                        lProyectoVentasDetalle.FReserva = 0
                    End If
                Case "3"
                    lProyectoVentasDetalle.FReserva = Math.Round((lProyectoVentasDetalle.VNegociadoV + lProyectoVentasDetalle.VendidoXMil) * ioProyecto.PFR1, oloParametros.Decimales)
                Case "4"
                    lProyectoVentasDetalle.FReserva = Math.Round(lProyectoVentasDetalle.ValorCuota * lProyectoVentasDetalle.CantidadVendidos * ioProyecto.PFR1, oloParametros.Decimales)
                Case "5"
                    lProyectoVentasDetalle.FReserva = 0
            End Select

            Dim lsTRX As String
            ' The transaction document is built by string concatenation. Numbers go through the
            ' default string conversion, which uses the current culture's format. Account values
            ' are inserted as given, without escaping.
            lsTRX = "<TRX>"
            lsTRX = lsTRX + "<CUENTAS>"
            lsTRX = lsTRX + "<CUENTA TIPO='IdDestino' VALOR='" & isCuentaDestino & "' />"
            lsTRX = lsTRX + "<CUENTA TIPO='IdCuentaFR' VALOR='" & ioProyecto.CuentaFR & "' />"
            lsTRX = lsTRX + "<CUENTA TIPO='IdCuentaFR2' VALOR='" & ioProyecto.CuentaFR2 & "' />"
            lsTRX = lsTRX + "</CUENTAS>"
            lsTRX = lsTRX + "<MEMOS>"
            lsTRX = lsTRX + "<MEMO TIPO='CuentaCNC' VALOR='' />"
            lsTRX = lsTRX + "</MEMOS>"
            lsTRX = lsTRX + "<TERCEROS>"
            lsTRX = lsTRX + "<TERCERO TIPO='IUEmpresa' VALOR=''/>"
            lsTRX = lsTRX + "</TERCEROS>"
            lsTRX = lsTRX + "<SALDOS>"
            lsTRX = lsTRX + "<SALDO TIPO='VTotalNegociado' VALOR='" & lProyectoVentasDetalle.VTotalNegociado & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='NoVendidoXMil' VALOR='" & lProyectoVentasDetalle.NoVendidoXMil & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='VNegociadoV' VALOR='" & lProyectoVentasDetalle.VNegociadoV & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='AbonoK' VALOR='" & lProyectoVentasDetalle.AbonoK & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='InteresK' VALOR='" & lProyectoVentasDetalle.InteresKI & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='VendidoKPropio' VALOR='" & lProyectoVentasDetalle.VendidoKPropio & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='TotalXMilV' VALOR='" & lProyectoVentasDetalle.TotalXMilV & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='VendidoInteres' VALOR='" & lProyectoVentasDetalle.VendidoInteres & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='TotalINV' VALOR='" & lProyectoVentasDetalle.TotalINV & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='NoVendidoInteres' VALOR='" & lProyectoVentasDetalle.NoVendidoInteres & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='NoInteresKI' VALOR='" & lProyectoVentasDetalle.NoInteresKI & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='FReserva' VALOR='" & lProyectoVentasDetalle.FReserva & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='FReserva2' VALOR='" & Math.Round(lProyectoVentasDetalle.FReserva2, 2) & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='FReserva' VALOR='" & Math.Round(lProyectoVentasDetalle.FReserva2, 2) & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='FReservaKI' VALOR='" & Math.Round(lProyectoVentasDetalle.FReserva + Math.Round(lProyectoVentasDetalle.FReserva2, oloParametros.Decimales), oloParametros.Decimales) & "'/>"
            ' FReservaGlobal is fixed at 5% of the sold negotiated value. For example, 1,000,000
            ' gives 50,000.
            lsTRX = lsTRX + "<SALDO TIPO='FReservaGlobal' VALOR='" & Math.Round(lProyectoVentasDetalle.VNegociadoV * 0.05, oloParametros.Decimales) & "'/>"
            lsTRX = lsTRX + "<SALDO TIPO='CVendidas' VALOR='" & lProyectoVentasDetalle.CantidadVendidos & "'/>"
            lsTRX = lsTRX + "</SALDOS>"
            lsTRX = lsTRX + lcodtitulo
            lsTRX = lsTRX + "</TRX>"

            lxmlTrx.LoadXml(lsTRX)

            Dim xml As New XmlDocument
            ' XmlSerializer writes the list under its default array root. The next steps reload it
            ' and wrap its children in a TITULOS root instead.
            Dim olSer As New XmlSerializer(GetType(List(Of DPTitulos)))
            Using lms = New MemoryStream
                olSer.Serialize(lms, lobjTitulosDP)

                lms.Flush()
                lms.Seek(0, SeekOrigin.Begin)
                xml.Load(lms)
            End Using
            xml.LoadXml("<TITULOS>" + xml.DocumentElement.InnerXml + "</TITULOS>")

            ' The flow document is kept as a string. procesarReVentaPRSTMS later reloads it as the
            ' movement document it passes on.
            lProyectoVentasDetalle.XMLFlujos = getXMLFlujos(ioNodoTrxProducto, lxmlTrx, ioListaCuentas).OuterXml
            lProyectoVentasDetalle.XMLTrx = xml.OuterXml

            lProyectoVentasDetalle.CodCtivo = CStr(ioProyecto.CodCtivo)
            ' descontados is incremented alongside CantidadVendidos for each sold row, so this
            ' keeps the same count.
            lProyectoVentasDetalle.CantidadVendidos = descontados
            ioProyecto.Detalle.Add(lProyectoVentasDetalle)

            ' Each call adds the loan's full capital and one operation to the project totals.
            ' Generating the same loan twice counts it twice.
            ioProyecto.ValorFacial = ioProyecto.ValorFacial + CapitalInicial
            ioProyecto.NoOperaciones = ioProyecto.NoOperaciones + 1

            If Not lProyectoVentasDetalle Is Nothing Then
                ' registrarCambioV3 receives the detail only after it has been added to the
                ' project and the project totals are updated.
                registrarCambioV3(lProyectoVentasDetalle, ioProyecto)
            End If

            Dim xmlProyecto As New XmlDocument
            Dim olSerProyecto As New XmlSerializer(GetType(ProyVentas))
            Using lms = New MemoryStream
                olSerProyecto.Serialize(lms, ioProyecto)

                lms.Flush()
                lms.Seek(0, SeekOrigin.Begin)
                xmlProyecto.Load(lms)
            End Using
            Return xmlProyecto
        Catch ex As Exception

            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Posts a resale detail produced by GenerarTrx_Flujo_ReVenta. It returns the response of
    ''' CRIngresoReVentaV2 when that response's ERROR value equals 0 as a number. Every other
    ''' outcome, including a thrown exception or a missing ERROR node, becomes error 10003.
    ''' </summary>
    Public Function procesarReVentaPRSTMS(ByVal ioProyectoVentaDetalle As ProyVentasDetalle, ioProyVenta As ProyVentas, gsConexion As String, gsUsuarioActual As String, gsIPOrigen As String) As XmlDocument
        Dim xmlRta As XmlDocument
        Try

            Dim lNumeroDestino As String
            Dim lsTRX_Trx As String

            Dim lfechaTRX As DateTime
            Dim lvalorTRX As Double
            Dim lidDefinicion As String
            Dim lxmlMovimiento As XmlDocument

            Dim oListaCuenta As ListaCuentas
            Dim loFRNLorrinix As New FRNLorrinix(gsIdLorrinix)
            Dim oNCuenta As PrisaDex.Cuenta


            oListaCuenta = New ListaCuentas(gsConexion, gsIdLorrinix)
            lxmlMovimiento = New XmlDocument
            oNCuenta = New PrisaDex.Cuenta
            xmlRta = New XmlDocument


            'CASO 50: INGRESO DEL VALOR DE LA VENTA A LA CUENTA BANCARIA. 
            oNCuenta.IdCuenta = String.Empty
            oNCuenta.Categoria = "949505"
            ' The account name combines "V", the current time formatted with a 12-hour "hh" field,
            ' and the loan's Nombre.
            oNCuenta.Nombre = "V" & DateTime.Now.ToString("yyyy/MM/dd hhmmss") & " " & Nombre
            oNCuenta.Numero = IdPrestamo
            oNCuenta.Moneda = "COPESO"
            oNCuenta.Conversion = ""
            oNCuenta.FechaInicial = ioProyVenta.FCompra
            ' The new account opens on the purchase date with the sold negotiated value as its
            ' balance.
            oNCuenta.Saldoinicial = ioProyectoVentaDetalle.VNegociadoV
            oNCuenta.Tipo = IdTipoPrestamo
            oNCuenta.Tasa = Interes
            oNCuenta.IdUsuario = TDoc & "-" & NDoc
            lfechaTRX = ioProyVenta.FCompra
            lidDefinicion = TDoc & "-" & NDoc
            lsTRX_Trx = "Proceso de ReVenta No." & ioProyVenta.Ctivo
            ' XMLFlujos must hold well-formed XML, otherwise LoadXml throws and the caller gets
            ' error 10003.
            lxmlMovimiento.LoadXml(ioProyectoVentaDetalle.XMLFlujos)

            lNumeroDestino = ioProyectoVentaDetalle.IdCuentaDestino
            ' The project's ValorNegociado goes in as the total and the destination account goes
            ' in as the source account. The two data arguments and the per-installment id are
            ' passed as Nothing.
            xmlRta = CRIngresoReVentaV2(lfechaTRX, lidDefinicion, lsTRX_Trx, lxmlMovimiento, ioProyVenta.ValorNegociado, lNumeroDestino, Nothing, Nothing, Nothing, oNCuenta, gsConexion, ioProyectoVentaDetalle, ioProyVenta)
            If xmlRta.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing Then
                ' CRIngresoReVentaV2 returns "0" on success. CDbl also accepts forms such as
                ' "00000", but a non-numeric ERROR text throws and is reported as 10003.
                If CDbl(xmlRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText) = 0 Then
                    Return xmlRta
                End If
            End If

            xmlRta = New XmlDocument
            xmlRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")
            Return xmlRta

        Catch ex As Exception

            Dim xmlRtae As New XmlDocument
            xmlRtae.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>Error al procesar la Venta</DESCRIPCION></RESPUESTA>")

            Return xmlRtae

        End Try
    End Function

    ''' <summary>
    ''' Records a resale in one database transaction, in this order: save the loan, then
    ''' add_ReVenta, then updEstadoTRX. It commits only when every step succeeds. Any failure rolls
    ''' everything back and returns error 10008 with the message.
    ''' </summary>
    Public Function CRIngresoReVentaV2(ByVal idfecha As Date, ByVal isBeneficiario As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, isDato1 As String, isDato2 As String, ByVal isIdTrxPCuota As String, oNCuenta As PrisaDex.Cuenta, ByVal gsConexion As String, ioProyectoVentaDetalle As ProyVentasDetalle, ByVal ioProyectoVenta As ProyVentas) As XmlDocument

        Dim loGlobal As Globales = Globales.GetInstance()
        Dim lxmlRtaSalNat As New XmlDocument

        Dim loSQL As New GSQL(gsConexion)

        Dim loListaCuenta As ListaCuentas
        Dim lOPrestamo As PRSTSM
        Dim loFRNLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim lxmlRtaTransfer As New XmlDocument
        Dim losqlTrans As SqlCommand

        Dim lIdSistema As Long
        Dim lsMensaje As String

        Dim lxmlRtaCreditoPRSTMS As New XmlDocument

        loListaCuenta = New ListaCuentas(gsConexion, gsIdLorrinix)

        Dim lsNumeroPre As String = ""
        Dim lcodtitulo As String = ""

        Dim lSaldoPre As Decimal = 0
        Dim lValorTraslado As Decimal = 0

        Dim lTRX_Cuenta_Nat_Cta As String
        Dim lTRX_Cuenta_Cta_Nat As String
        Dim oAdmin As AdminXml
        Dim loListaNodos As XmlNodeList
        Dim loNodo As XmlNode


        isIdTrxPCuota = isDato2

        ' crearTransaccion reports failure by returning Nothing, with details in lIdSistema and
        ' lsMensaje. In that case the connection is closed before the error is returned, and no
        ' rollback is attempted.
        losqlTrans = loSQL.crearTransaccion(lIdSistema, lsMensaje)

        If losqlTrans Is Nothing Then
            loSQL.closeConnection()
            Return loGlobal.ArmarRtaError("10008", lsMensaje)
        End If

        Try

            lsNumeroPre = IdPrestamo

            ' The loan is read inside the same transaction, so its update and the later inserts
            ' commit or roll back together.
            lOPrestamo = loFRNLorrinix.get_OPrestamo(IdPrestamo, losqlTrans, lIdSistema, "1")
            lOPrestamo.IdEstado = "ACTIVO"
            lOPrestamo.SubEstado = "Venta"
            lOPrestamo.TDocFondeador = ioProyectoVentaDetalle.TDocF
            lOPrestamo.NDocFondeador = ioProyectoVentaDetalle.NDocF
            lOPrestamo.IdTipoPrestamo = gsIdTipoPrestamo
            lOPrestamo.IdPrestamo = IdPrestamo
            ' The loan's initial date is reset to the current moment, not to the sale's purchase
            ' date.
            lOPrestamo.FechaInicial = DateTime.Now
            lOPrestamo.IdProyectoVenta = ioProyectoVentaDetalle.Proyecto
            lxmlRtaCreditoPRSTMS = lOPrestamo.SalvarV2(losqlTrans)

            ' SalvarV2 signals success with "00000". A response without an ERROR node throws, and
            ' the catch block rolls the transaction back.
            If lxmlRtaCreditoPRSTMS.DocumentElement.SelectSingleNode("ERROR").InnerText.Equals("00000") Then

                ' add_ReVenta and updEstadoTRX report their result through lIdSistema, so each
                ' call must be checked for 0 before the next one runs.
                add_ReVenta(losqlTrans, gsConexion, ioProyectoVentaDetalle, ioProyectoVenta, lIdSistema, lsMensaje)

                If lIdSistema = 0 Then
                    updEstadoTRX(losqlTrans, gsIdLorrinix, IdPrestamo, gsConexion, lIdSistema, lsMensaje)


                    If lIdSistema = 0 Then
                        ' Commit happens only after both registrations succeed. The connection is
                        ' then closed, and the caller receives the ERROR 0 response it checks for.
                        losqlTrans.Transaction.Commit()
                        loSQL.closeConnection()
                        Dim lxmlRtaOK As New XmlDocument
                        lxmlRtaOK.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                        Return lxmlRtaOK
                    Else
                        Throw New Exception("Error Registrando Proceso")
                    End If
                Else
                    Throw New Exception("Error Registrando Proceso")
                End If


            Else
                Throw New Exception("Error Registrando Proceso")
            End If

        Catch ex As Exception
            ' Every failure path, including the explicit throws above, ends here. The whole
            ' transaction is undone before the connection closes.
            losqlTrans.Transaction.Rollback()
            loSQL.closeConnection()
            Return loGlobal.ArmarRtaError("10008", ex.Message)
        End Try

    End Function

#End Region

End Class
