' Checks a credit against funder rules and simulates selling its pending installments to a funder.
' validaciones parses an XML list of rules and reads each rule's value from the applicant document
' by XPath. It compares that value with a constant, stops at the first failing rule and adds a
' VALIDACION message to the caller's response document. ventaSimulacion walks the unpaid
' installments, moves due dates off weekends and holidays, and discounts each installment to the
' purchase date. It splits the amounts into sold and unsold totals on one ProyVentasDetalle,
' applies funder-specific adjustments, appends the detail to the project and returns the whole
' project serialized as an XmlDocument.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports PrisaDex


Partial Public Class PRSTSM

    ''' <summary>
    ''' Nombre		validaciones
    ''' Tipo		Método 
    '''  Datos de entrada
    ''' <param name="xDoc"> XML con estructura de lorrinix con la información del adjudicatario.</param>
    ''' <param name="xRptaValidaciones">XML con un nodo .</param>
    ''' Retorna	       
    ''' <returns>Retorna un Boolean indicando que las validaciones son satisfactorias. </returns>
    ''' Descripción	Evalua todas las validaciones que dependen del fondo seleccionado
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Function validaciones(ByVal xDoc As XmlDocument, ByRef xRptaValidaciones As XmlDocument) As Boolean

#Disable Warning BC42105 ' La función no devuelve un valor en todas las RUTAS de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las RUTAS de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las RUTAS de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las RUTAS de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las RUTAS de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las RUTAS de acceso del código
#Disable Warning BC42105 ' La función no devuelve un valor en todas las RUTAS de acceso del código
        'se hace de lado esta implementacion
        Dim lsXpath As String = String.Empty

        'los elementos del xml son:
        '1) elemento a validar (en el segundo elemento podria venir una anidacion de condiciones... por ahora no)
        '2) simbolo de comparacion  ej: > 
        '3) valor constante ej: 18
        Dim xConf As New Xml.XmlDocument
        ' When the rule configuration string is empty the function returns False without reading
        ' xDoc. Otherwise the string is parsed as XML whose VALIDACIONES/VALIDACION elements carry
        ' NOMBRE, SIMBOLO, PATH and VALOR attributes, one rule each.
        If lsXpath <> String.Empty Then
            'Obtener las validaciones existentes:
            xConf.LoadXml(lsXpath)
            Dim xValidacion As XmlNode
            Dim lsSimbolo As String = String.Empty
            Dim lsPath As String = String.Empty
            Dim lsNombreValidacion As String = String.Empty
            Dim Valor As String = String.Empty
            Dim lsValor As String = String.Empty
            Dim lbPasa As Boolean = False
            ' Each rule pairs an XPath (PATH) evaluated against xDoc with an operator (SIMBOLO)
            ' and a constant (VALOR); NOMBRE is used only in the failure message.
            For Each xValidacion In xConf.SelectNodes("VALIDACIONES/VALIDACION")
                lsNombreValidacion = xValidacion.Attributes("NOMBRE").Value
                lsSimbolo = xValidacion.Attributes("SIMBOLO").Value
                lsPath = xValidacion.Attributes("PATH").Value
                lsValor = xValidacion.Attributes("VALOR").Value
                ' The node is looked up twice, once to test it exists and once to read its text,
                ' so a missing node does not raise an exception here.
                If xDoc.SelectSingleNode(lsPath) IsNot Nothing Then
                    Valor = xDoc.SelectSingleNode(lsPath).InnerText
                End If
                ' A rule whose value resolves to an empty string is not compared at all and does
                ' not count as a failure.
                If Valor <> String.Empty Then
                    Select Case lsSimbolo
                        Case ">"
                            ' Both sides go through CDec, so non-numeric text raises
                            ' InvalidCastException. The rule fails when the document value is
                            ' above the constant, e.g. value "70" with VALOR "65".
                            If (CDec(Valor) > CDec(lsValor)) Then
                                Dim xEle As Xml.XmlNode
                                ' CreateElement and AppendChild need xRptaValidaciones to already
                                ' have a root element; the message is added under that root.
                                xEle = xRptaValidaciones.CreateElement("VALIDACION")
                                xEle.InnerText = "El credito no cumple " & lsNombreValidacion & " del fondeador "
                                xRptaValidaciones.DocumentElement.AppendChild(xEle)
                                ' Returning here ends the loop, so True means at least one rule
                                ' failed and only the first failure is reported.
                                Return True
                            End If
                        Case "<"
                            ' Mirror of the ">" case: the rule fails when the document value is
                            ' below the constant, e.g. value "17" with VALOR "18".
                            If (CDec(Valor) < CDec(lsValor)) Then
                                Dim xEle As Xml.XmlNode
                                xEle = xRptaValidaciones.CreateElement("VALIDACION")
                                xEle.InnerText = "El credito no cumple " & lsNombreValidacion & " del fondeador "
                                xRptaValidaciones.DocumentElement.AppendChild(xEle)
                                Return True
                            End If
                        Case "="
                            ' A VALOR containing ",)" is read as a list such as "(A, B,)".
                            ' Splitting on commas and trimming spaces and parentheses gives "A",
                            ' "B" and an empty item, and the rule fails only if the value matches
                            ' none of them.
                            If lsValor.Contains(",)") = True Then ' para los ciiu donde se pasa un arreglo de valores
                                Dim lsValores() As String = lsValor.Split(","c)
                                Dim Valr As String
                                lbPasa = True
                                For Each Valr In lsValores
                                    If Valor = Valr.Trim(" "c, "("c, ")"c) Then
                                        lbPasa = False
                                        Exit For
                                    End If
                                Next

                                ' lbPasa starts True and is cleared on the first match, so it
                                ' stays True only when no list item equalled the value.
                                If lbPasa = True Then
                                    Dim xEle As Xml.XmlNode
                                    xEle = xRptaValidaciones.CreateElement("VALIDACION")
                                    xEle.InnerText = "El credito no cumple " & lsNombreValidacion & " del fondeador "
                                    xRptaValidaciones.DocumentElement.AppendChild(xEle)
                                    Return lbPasa
                                End If

                            ElseIf IsNumeric(Valor) Then
                                ' For a numeric value the strings are compared exactly, so "18"
                                ' and "18.0" are different, and an equal value produces the
                                ' failure message.
                                If (Valor = lsValor) = True Then
                                    Dim xEle As Xml.XmlNode
                                    xEle = xRptaValidaciones.CreateElement("VALIDACION")
                                    xEle.InnerText = "El credito no cumple " & lsNombreValidacion & " del fondeador "
                                    xRptaValidaciones.DocumentElement.AppendChild(xEle)
                                    Return True
                                End If
                            Else
                                'Si el valor recibido es diferente al de la validación
                                If (Valor.Equals(lsValor) = False) Then
                                    ' For non-numeric values the comparison is an ordinal,
                                    ' case-sensitive string equality, and any difference produces
                                    ' the failure message.
                                    Dim xEle As Xml.XmlNode
                                    xEle = xRptaValidaciones.CreateElement("VALIDACION")
                                    xEle.InnerText = "El credito no cumple " & lsNombreValidacion & " del fondeador "
                                    xRptaValidaciones.DocumentElement.AppendChild(xEle)
                                    Return True
                                End If
                            End If
                    End Select
                End If
            Next
        Else
            ' Reached only when no configuration was available; no message is added to
            ' xRptaValidaciones in that case.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Simulates selling the unpaid installments of this credit to the funder in ioProyecto.
    ''' oloParametros and gsIdLorrinix must be set beforehand, because every amount is rounded to
    ''' oloParametros.Decimales.
    ''' </summary>
    Public Function ventaSimulacion(ByRef ioProyecto As ProyVentas)

        ' The FRNLorrinix instance is created only to fetch the holiday list used when moving due
        ' dates.
        Dim oFlujo As FRNLorrinix
        oFlujo = New FRNLorrinix(gsIdLorrinix)
        Dim ltFestivos As List(Of PrisaDex.Festivos)
        Dim oDetalle As dpTitulos
        Dim oDetalleProyVen As ProyVentasDetalle

        Dim sDocVenta As String = ""
        'Obtener Festivos o los días en que no se realiza la compra de cartera
        ltFestivos = New List(Of PrisaDex.Festivos)

        Dim xRes As XmlDocument = New XmlDocument
        Try
            ' The holiday list is loaded once per call and reused for every installment.
            ltFestivos = oFlujo.get_Festivos
            Dim ldCI As Double
            Dim ldInteres As Double
            Dim ldDesembolso As Double
            Dim ldVenta As Decimal
            Dim ldbiTCE As Double

            Dim ldTasainteresLorrinix As Double
            Dim itera As Integer
            Dim InteresFR2 As Double = 0
            Dim lxFlujoAmortizacionI As System.Xml.XmlDocument
            Dim licuota As Integer
            Dim MaxFechaPago As Date
            Dim ltDetallecartera As List(Of dpTitulos)

            ' One detail record is filled per call. It carries the credit's number, description,
            ' installment and initial capital plus the project's rate and reserve percentage, and
            ' all per-installment amounts are accumulated into it.
            oDetalleProyVen = New ProyVentasDetalle
            oDetalleProyVen.NoPrestamo = Ctivo
            oDetalleProyVen.Nombre = Descripcion
            oDetalleProyVen.ValorCuota = ValorCuotaTotal
            oDetalleProyVen.Desembolso = CapitalInicial
            oDetalleProyVen.Tasa = ioProyecto.PTasa
            oDetalleProyVen.VendidoInteres = ioProyecto.PTasa
            oDetalleProyVen.PFReserva = ioProyecto.PFR1
            oDetalleProyVen.Estado = "ACTIVA"
            lxFlujoAmortizacionI = New XmlDocument
            lxFlujoAmortizacionI = getAmortizacionInicial()

            ltDetallecartera = New List(Of dpTitulos)
            ' The first candidate due date is the project's first payment date. Later dates are
            ' rebuilt from it on each pass instead of from the previously adjusted date.
            MaxFechaPago = ioProyecto.FPPago
            ldTasainteresLorrinix = 0
            itera = 1
            ' For an ACTIVO credit the installment numbers continue after those already paid.
            ' Example: Plazo 12 and Cpagadas 4 give 8 passes numbered 5 to 12; any other state
            ' numbers the same 8 passes 1 to 8.
            If IdEstado = "ACTIVO" Then
                itera = PRSTMSSALDOS.Cpagadas + 1
            End If
            For licuota = 1 To (Plazo - PRSTMSSALDOS.Cpagadas)
                oDetalle = New dpTitulos

                oDetalle.Cuota = itera
                itera = itera + 1

                oDetalle.TDocumento = "CHEQUE"

                ' gsFFestivo is kept equal to the candidate date at every
                ' ltFestivos.Exists(AddressOf buscaFestivo) check, since the predicate receives
                ' only the list item.
                gsFFestivo = MaxFechaPago

                If ioProyecto.Fhabiles Then
                    ' Repeats until the date is a weekday outside the holiday list. Example: a
                    ' Saturday moves 2 days to Monday, and if that Monday is in the list it moves
                    ' on to Tuesday and is checked again.
                    Do While MaxFechaPago.DayOfWeek = DayOfWeek.Sunday OrElse MaxFechaPago.DayOfWeek = DayOfWeek.Saturday OrElse ltFestivos.Exists(AddressOf buscaFestivo)
                        If MaxFechaPago.DayOfWeek = DayOfWeek.Sunday Then
                            MaxFechaPago = MaxFechaPago.AddDays(1)
                            gsFFestivo = MaxFechaPago
                        ElseIf MaxFechaPago.DayOfWeek = DayOfWeek.Saturday Then
                            MaxFechaPago = MaxFechaPago.AddDays(2)
                            gsFFestivo = MaxFechaPago
                        ElseIf ltFestivos.Exists(AddressOf buscaFestivo) Then
                            MaxFechaPago = MaxFechaPago.AddDays(1)
                            gsFFestivo = MaxFechaPago
                        End If
                    Loop

                End If
                ' With a 360-day year the days to each installment come from Days360 with its
                ' third argument True; otherwise they are actual calendar days from the purchase
                ' date.
                If (ioProyecto.ValorAnualidad = 360) Then
                    Dim ObjClass360 As New Days360
                    Dim ObjClass360Actual As New Days360
                    oDetalle.DiasVenta = ObjClass360Actual.Days360(ioProyecto.FCompra, MaxFechaPago, True)


                Else
                    oDetalle.DiasVenta = DateDiff(DateInterval.Day, ioProyecto.FCompra, MaxFechaPago)
                End If


                ' Only for this lorrinix id and this funder document number: a day count that is
                ' not a multiple of 30 is replaced by 30 per pass. Example: an 88-day third pass
                ' becomes 90.
                If Trim(IdLorrinix.ToUpper) = "EXPC" Then
                    If Trim(ioProyecto.NDocFondeador) = "8600507501" Then
                        If oDetalle.DiasVenta Mod 30 <> 0 Then
                            oDetalle.DiasVenta = licuota * 30
                        End If
                    End If
                End If


                oDetalle.FVencimiento = MaxFechaPago

                ' Installments due before the purchase date are skipped entirely. They add nothing
                ' to the totals and are not put in the list.
                If MaxFechaPago >= ioProyecto.FCompra Then
                    ' A sale limit counts only when it is neither the default Date nor the
                    ' sentinel literal; installments due after that limit are kept as not sold.
                    If ioProyecto.FechaLimiteVTA <> #12:00:00 AM# AndAlso ioProyecto.FechaLimiteVTA <> CDate("1900/01/01") AndAlso MaxFechaPago > ioProyecto.FechaLimiteVTA Then
                        oDetalle.Vendido = False
                    Else
                        oDetalle.Vendido = True
                    End If

                    ' The face value of each installment is the credit's full installment amount,
                    ' the same for every pass.
                    oDetalle.ValorTitulo = Math.Round(Me.ValorCuotaTotal, oloParametros.Decimales)

                    Try
                        ' PV with the future value as the face value and the period as a fraction
                        ' of a year discounts the installment. Example: rate 0.12, 180 days over
                        ' 360 and value 1000 give 1000 / 1.12^0.5 ≈ 944.91.
                        ldVenta = Math.Round(PV(oDetalleProyVen.Tasa, oDetalle.DiasVenta / ioProyecto.ValorAnualidad, 0, oDetalle.ValorTitulo, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                    Catch ex As Exception
                    End Try

                    'Coherencia con EPC VENTA CARTERA
                    If ioProyecto.F4xmilNeg Then

                        'se asigna el 4 x mil calculado sobre el valor negociado
                        If ioProyecto.NDocFondeador.Equals("9002818503") Then
                            ' This expression reduces to ldVenta / 1.004, so 1004 negotiated gives
                            ' 1000 disbursed.
                            oDetalle.VDesembolso = Math.Round(ldVenta - (ldVenta - (ldVenta / 1.004)), oloParametros.Decimales)
                        Else
                            ' The other funders deduct 0.4% directly: 1000 negotiated gives 996
                            ' disbursed.
                            oDetalle.VDesembolso = Math.Round(ldVenta - (ldVenta * 0.004), oloParametros.Decimales)
                        End If

                    Else
                        oDetalle.VDesembolso = Math.Round(ldVenta, oloParametros.Decimales)
                    End If

                    Try
                        ' The discount earned on the installment is its face value minus its
                        ' present value, e.g. 1000 - 944.91 = 55.09.
                        oDetalle.Interes = Math.Round(oDetalle.ValorTitulo - ldVenta, oloParametros.Decimales)

                        ' Pmt gives the credit's installment for the initial capital over Plazo at
                        ' Interes percent. The two -1 factors cancel, and PV of the installments
                        ' from this one to the last gives the balance outstanding before it.
                        oDetalle.AbonoK = PV(Interes / 100, Plazo - oDetalle.Cuota + 1, 0, Pmt((Interes / 100), Plazo, Math.Round(Me.CapitalInicial, Me.loParametros.Decimales), 0, DueDate.EndOfPeriod) * -1 * -1, DueDate.EndOfPeriod)
                        oDetalle.InteresKI = oDetalle.ValorTitulo - oDetalle.AbonoK

                        ' Reserve as PFR1 percent of the amount disbursed, e.g. 996 at 2 gives
                        ' 19.92.
                        oDetalle.FReserva = Math.Round(oDetalle.VDesembolso * (ioProyecto.PFR1 / 100), oloParametros.Decimales)

                        '' se calcula la X mil sobre el nuevo valor del desembolso total
                        If ioProyecto.NDocFondeador.Equals("9002818503") Then
                            ' The 0.4% charge is computed in three ways depending on the funder
                            ' document. The first is ldVenta - ldVenta / 1.004, the second is 0.4%
                            ' of ldVenta minus the reserve with no final rounding, and the rest
                            ' use 0.4% of ldVenta.
                            oDetalle.XMil = Math.Round(ldVenta - (ldVenta / 1.004), oloParametros.Decimales)
                        ElseIf ioProyecto.NDocFondeador.Equals("8001201843") Then
                            oDetalle.XMil = (Math.Round(ldVenta - oDetalle.FReserva, oloParametros.Decimales) * 0.004)
                        Else
                            oDetalle.XMil = Math.Round(ldVenta * 0.004, oloParametros.Decimales)
                        End If

                        ' The charge becomes a cost of the installment only when it is deducted
                        ' from the negotiated value.
                        If ioProyecto.F4xmilNeg Then
                            oDetalle.Costos = oDetalle.XMil
                        Else
                            oDetalle.Costos = 0
                        End If
                        oDetalle.FReserva = Math.Round(oDetalle.VDesembolso * (ioProyecto.PFR1 / 100), oloParametros.Decimales)

                        If ioProyecto.PFR2 <> 0 Then 'Si se calculo un fiador
                            ' The second reserve discounts the face value at PFR2 percent over the
                            ' same fraction of a year, and the results are summed in InteresFR2. A
                            ' zero PFR2 on any pass resets that running sum.
                            oDetalle.FReserva2 = PV(ioProyecto.PFR2 / 100, oDetalle.DiasVenta / ioProyecto.ValorAnualidad, 0, oDetalle.ValorTitulo, DueDate.EndOfPeriod) * -1
                            InteresFR2 = InteresFR2 + oDetalle.FReserva2
                        Else
                            oDetalle.FReserva2 = 0
                            InteresFR2 = 0
                        End If

                    Catch ex As Exception
                        Throw
                    End Try

                    ' This fraction always uses 365 days, whatever ValorAnualidad is. Example: 90
                    ' days give 0.2466.
                    oDetalle.Anualizado = Math.Round(oDetalle.DiasVenta / 365, 4)

                    ' Unsold installments are tagged "P" and summed into the NoVendido fields.
                    ' VNegociado on the installment records the running unsold total at this
                    ' point.
                    If oDetalle.Vendido = False Then
                        oDetalle.TipoF = "P"
                        oDetalleProyVen.VNegociadoNV = Math.Round(oDetalleProyVen.VNegociadoNV + oDetalle.VDesembolso, oloParametros.Decimales)
                        oDetalleProyVen.NoVendidoXMil = Math.Round(oDetalleProyVen.NoVendidoXMil + oDetalle.XMil, oloParametros.Decimales)
                        oDetalleProyVen.NoVendidoInteres = Math.Round(oDetalleProyVen.NoVendidoInteres + oDetalle.Interes, oloParametros.Decimales)
                        oDetalleProyVen.NoVendidoKPropio = Math.Round(oDetalleProyVen.NoVendidoKPropio + oDetalle.Capital, oloParametros.Decimales)
                        oDetalleProyVen.NoVendidoSPropio = Math.Round(oDetalleProyVen.NoVendidoSPropio + oDetalle.Seguro, oloParametros.Decimales)
                        oDetalleProyVen.TotalXCuotaNoVendido = Math.Round(oDetalleProyVen.TotalXCuotaNoVendido + oDetalle.ValorTitulo, oloParametros.Decimales)
                        oDetalleProyVen.NoAbonoK = oDetalleProyVen.NoAbonoK + oDetalle.AbonoK
                        oDetalleProyVen.NoInteresKI = oDetalleProyVen.NoInteresKI + oDetalle.InteresKI
                        oDetalle.VNegociado = oDetalleProyVen.VNegociadoNV

                        ' Each unsold installment adds its own CPROPIAS wrapper around one CPROPIA
                        ' element with due date and value.
                        sDocVenta = sDocVenta + "<CPROPIAS>"
                        sDocVenta = sDocVenta + "<CPROPIA FVENCIMIENTO='" & oDetalle.FVencimiento & "' VALOR='" & oDetalle.ValorTitulo & "'/>"
                        sDocVenta = sDocVenta + "</CPROPIAS>"
                    Else
                        ' Sold installments are tagged "F" and summed into the Vendido fields.
                        ' CantidadVendidos counts them, and VNegociado records the running sold
                        ' total.
                        oDetalle.TipoF = "F"
                        oDetalleProyVen.VendidoKPropio = Math.Round(oDetalleProyVen.VendidoKPropio + oDetalle.Capital, oloParametros.Decimales)
                        oDetalleProyVen.VendidoSPropio = Math.Round(oDetalleProyVen.VendidoSPropio + oDetalle.Seguro, oloParametros.Decimales)
                        oDetalleProyVen.VendidoXMil = Math.Round(oDetalleProyVen.VendidoXMil + oDetalle.XMil, oloParametros.Decimales)
                        oDetalleProyVen.VendidoInteres = Math.Round(oDetalleProyVen.VendidoInteres + oDetalle.Interes, oloParametros.Decimales)
                        oDetalleProyVen.CantidadVendidos = Math.Round(oDetalleProyVen.CantidadVendidos + 1, oloParametros.Decimales)
                        oDetalleProyVen.TotalXCuotaVendido = Math.Round(oDetalleProyVen.TotalXCuotaVendido + oDetalle.ValorTitulo, oloParametros.Decimales)
                        oDetalleProyVen.VNegociadoV = Math.Round(oDetalleProyVen.VNegociadoV + oDetalle.VDesembolso, oloParametros.Decimales)
                        oDetalleProyVen.AbonoK = oDetalleProyVen.AbonoK + oDetalle.AbonoK
                        oDetalleProyVen.InteresKI = oDetalleProyVen.InteresKI + oDetalle.InteresKI
                        oDetalle.VNegociado = oDetalleProyVen.VNegociadoV
                    End If

                    ltDetallecartera.Add(oDetalle)

                End If

                ' Adding licuota months to the original first payment date keeps weekend and
                ' holiday shifts from carrying into later dates; AddMonths clamps to the last day
                ' of shorter months.
                MaxFechaPago = ioProyecto.FPPago.AddMonths(licuota)

            Next
            'Criterio de Venta 30 Dias Trimestral
            MaxFechaPago = ioProyecto.FCompra

            ' For these two funder documents the sold value is recomputed as the present value of
            ' the remaining installments. The per-installment sum is discarded.
            Select Case ioProyecto.NDocFondeador
                Case "8600067979"
                    Dim ObjClass360Vnegociado As New Days360
                    ' Dd is the 30/360 day count from the purchase date to one month before the
                    ' first payment date.
                    Dim Dd As Integer = ObjClass360Vnegociado.Days360(MaxFechaPago, ioProyecto.FPPago.AddMonths(-1), True)

                    ' The first funder discounts CantidadVendidos installments of
                    ' ValorCuotaCorriente at Tasa/12 per month. It then subtracts simple interest
                    ' at Tasa/360 per day over Dd days.
                    oDetalleProyVen.VNegociadoV = Math.Round(PV(oDetalleProyVen.Tasa / 12, oDetalleProyVen.CantidadVendidos, ValorCuotaCorriente) * -1, oloParametros.Decimales)

                    Dim ldDescuento As Double = Math.Round(oDetalleProyVen.Tasa / 360 * oDetalleProyVen.VNegociadoV * Dd, oloParametros.Decimales)
                    oDetalleProyVen.VNegociadoV = oDetalleProyVen.VNegociadoV - ldDescuento
                Case "860043186"
                    'ojo con el ValorCuotaCorriente
                    Dim ObjClass360Vnegociado As New Days360
                    ' The annual effective rate is converted to a monthly rate rounded to 4
                    ' places. Example: 0.12 gives 1.12^(1/12) - 1 ≈ 0.0095.
                    Dim lnTasaMensual As Decimal = Math.Round(((1 + oDetalleProyVen.Tasa) ^ (1 / 12)) - 1, 4)
                    Dim Dd As Integer = ObjClass360Vnegociado.Days360(MaxFechaPago, (ioProyecto.FPPago.AddMonths(-1)), True)
                    ' This case uses the number of installments in the list, sold and unsold, and
                    ' then scales by 1 minus the monthly rate over 30 times Dd.
                    oDetalleProyVen.VNegociadoV = Math.Round(PV(lnTasaMensual, ltDetallecartera.Count, ValorCuotaCorriente) * -1, oloParametros.Decimales)
                    oDetalleProyVen.VNegociadoV = oDetalleProyVen.VNegociadoV * (1 + (lnTasaMensual / 30) * (Dd * -1))
            End Select

            oDetalleProyVen.FReserva2 = InteresFR2
            ' How the overall reserve is computed depends on the project's process code. Codes 3
            ' and 4 multiply by PFR1 as a plain factor, not a percentage. Code 2 simplifies to
            ' PFR1 / 1.16 whenever any installment was sold, e.g. 116 gives 100. Any other code
            ' leaves FReserva as it was.
            Select Case ioProyecto.Proceso
                Case "1"
                    oDetalleProyVen.FReserva = Math.Round(oDetalleProyVen.VNegociadoV * (ioProyecto.PFR1 / 100), oloParametros.Decimales)
                Case "2"
                    If oDetalleProyVen.CantidadVendidos = 0 Then
                        oDetalleProyVen.FReserva = 0
                    Else
                        oDetalleProyVen.FReserva = Math.Round(((ioProyecto.PFR1 / oDetalleProyVen.CantidadVendidos) * oDetalleProyVen.CantidadVendidos) / 1.16, oloParametros.Decimales)
                    End If
                Case "3"
                    oDetalleProyVen.FReserva = Math.Round((oDetalleProyVen.VNegociadoV + oDetalleProyVen.VendidoXMil) * ioProyecto.PFR1, oloParametros.Decimales)
                Case "4"
                    oDetalleProyVen.FReserva = Math.Round(oDetalleProyVen.ValorCuota * oDetalleProyVen.CantidadVendidos * ioProyecto.PFR1, oloParametros.Decimales)
                Case "5"
                    oDetalleProyVen.FReserva = 0
            End Select

            Dim ioActaParametros As Decimal = 0
            ioActaParametros = Math.Round(oDetalleProyVen.VNegociadoV * 0.05, oloParametros.Decimales)
            ' Totals combine sold and unsold parts. ValorNegociado on the project is added to, not
            ' replaced, so repeated calls on the same project accumulate.
            oDetalleProyVen.VTotalNegociado = oDetalleProyVen.VNegociadoV + oDetalleProyVen.VNegociadoNV
            oDetalleProyVen.TotalKPropio = oDetalleProyVen.VendidoKPropio + oDetalleProyVen.NoVendidoKPropio
            oDetalleProyVen.TotalSPropio = oDetalleProyVen.VendidoSPropio + oDetalleProyVen.NoVendidoSPropio
            oDetalleProyVen.TotalINV = oDetalleProyVen.VendidoInteres + oDetalleProyVen.NoVendidoInteres
            oDetalleProyVen.TotalXMilV = oDetalleProyVen.VendidoXMil + oDetalleProyVen.NoVendidoXMil
            ioProyecto.ValorNegociado = ioProyecto.ValorNegociado + oDetalleProyVen.VTotalNegociado
            Dim vNegociado As Double = oDetalleProyVen.VNegociadoV
            Dim CapitalVencimientoFechaAnterior As Double = ldTasainteresLorrinix
            Dim CuotaFechaAnterior As Integer = 1
            Dim vValor1 As Decimal = Nothing
            Dim vNegociadoRestar As Decimal = oDetalleProyVen.VNegociadoV

            ' CapitalVencimiento for each installment is the drop between consecutive values from
            ' calcularCapitalVencimiento, starting from the sold negotiated value. Example: 5000
            ' then 4200 then 3350 give 800 and 850.
            For Each oDetalleldTitulosR In ltDetallecartera
                vValor1 = Math.Round(calcularCapitalVencimiento(ioProyecto.Metodologia, oDetalleProyVen.Tasa, oDetalleldTitulosR.FVencimiento, ioProyecto.FPPago, CuotaFechaAnterior, ltDetallecartera), oloParametros.Decimales)
                oDetalleldTitulosR.CapitalVencimiento = (vNegociadoRestar - vValor1)
                vNegociadoRestar = vValor1

                CuotaFechaAnterior = CuotaFechaAnterior + 1
            Next


            oDetalleProyVen.TDocF = ioProyecto.TDocFondeador
            oDetalleProyVen.NDocF = ioProyecto.NDocFondeador
            ' CodCtivo is read through the Proyecto type that ioProyecto is converted to.
            oDetalleProyVen.CodCtivo = CType(ioProyecto, Proyecto).CodCtivo
            oDetalleProyVen.FPPago = ioProyecto.FPPago
            ldCI = 0
            ldInteres = 0
            ldDesembolso = 0
            'cargo directo ojo con los cliente de ioproyecto.F4xmilCont==true
            If oDetalleProyVen.FReserva2 <> 0 Then
                If ioProyecto.NDocFondeador = "90006046912" Then
                    oDetalleProyVen.FReserva2 = Math.Round(((oDetalleProyVen.VNegociadoV - oDetalleProyVen.FReserva - oDetalleProyVen.AbonoK) * (ioProyecto.PFR2 / 100)), oloParametros.Decimales)
                Else
                    oDetalleProyVen.FReserva2 = Math.Round(oDetalleProyVen.VNegociadoV - oDetalleProyVen.FReserva2, oloParametros.Decimales)
                End If

            End If
            If ioProyecto.F4xmilCont Then
                If oDetalleProyVen.FReserva2 <> 0 Then
                    ldInteres = Math.Round(oDetalleProyVen.VNegociadoV - oDetalleProyVen.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva - oDetalleProyVen.FReserva2 - oDetalleProyVen.VendidoXMil, oloParametros.Decimales)
                Else
                    ldInteres = Math.Round(oDetalleProyVen.VNegociadoV - oDetalleProyVen.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva - oDetalleProyVen.VendidoXMil, oloParametros.Decimales)
                End If
            Else
                If oDetalleProyVen.FReserva2 <> 0 Then
                    ldInteres = Math.Round(oDetalleProyVen.VNegociadoV - oDetalleProyVen.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva - oDetalleProyVen.FReserva2, oloParametros.Decimales)
                Else
                    ldInteres = Math.Round(oDetalleProyVen.VNegociadoV - oDetalleProyVen.AbonoK + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva, oloParametros.Decimales)
                End If
            End If

            If ioProyecto.F4xmilCont Then
                ldDesembolso = Math.Round(oDetalleProyVen.VendidoXMil, oloParametros.Decimales)
            Else
                ldDesembolso = 0
            End If

            Select Case IdEstado.TrimEnd
                Case "CREADO"
                    If ioProyecto.F4xmilCont Then
                        If oDetalleProyVen.FReserva2 <> 0 Then
                            ldCI = Math.Round(oDetalleProyVen.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva - (oDetalleProyVen.VNegociadoV - oDetalleProyVen.FReserva2) - oDetalleProyVen.VendidoXMil, oloParametros.Decimales)
                        Else
                            ldCI = Math.Round(oDetalleProyVen.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva - oDetalleProyVen.VendidoXMil, oloParametros.Decimales)
                        End If
                    Else
                        If oDetalleProyVen.FReserva2 <> 0 Then
                            ldCI = Math.Round(oDetalleProyVen.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva - (oDetalleProyVen.VNegociadoV - oDetalleProyVen.FReserva2), oloParametros.Decimales)
                        Else
                            ldCI = Math.Round(oDetalleProyVen.VNegociadoV - CapitalInicial + Math.Round(getDtos("AVAL"), oloParametros.Decimales) - oDetalleProyVen.FReserva, oloParametros.Decimales)
                        End If
                    End If
                Case Else
                    ldCI = Math.Round(oDetalleProyVen.VNegociadoV - oDetalleProyVen.FReserva, oloParametros.Decimales)
            End Select

            ' The detail is added before serializing, so the returned XML includes it along with
            ' all earlier details of the project.
            ioProyecto.Detalle.Add(oDetalleProyVen)
            Dim lxProyecto As New XmlDocument
            Dim oSerializeProy As New Xml.Serialization.XmlSerializer(GetType(ProyVentas))

            Using Ms As New IO.MemoryStream

                ' The project is serialized into memory with XmlSerializer, which needs ProyVentas
                ' to be a public type with a parameterless constructor.
                oSerializeProy.Serialize(Ms, ioProyecto)


                Ms.Flush()
                ' Rewinding to the start is required because Serialize leaves the position at the
                ' end, and Load would otherwise find no content.
                Ms.Seek(0, IO.SeekOrigin.Begin)
                lxProyecto.Load(Ms)

            End Using

            ' The function has no declared return type, so callers receive the XmlDocument as
            ' Object.
            ventaSimulacion = lxProyecto


        Catch ex As Exception
            Throw ex
        End Try

    End Function


End Class
