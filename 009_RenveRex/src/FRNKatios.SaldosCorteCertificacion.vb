' Computes a loan's balances at a cutoff date and returns them as one SALDOSCORTE XML element
' string. The loan XML supplies the header balances and the installments due, and the loan object
' supplies dates, rates, charges and configuration. When none of the listed installments falls due
' by the cutoff, the optional amortization document supplies the previous installment. Characters
' in the parameter XML switch individual components in or out of the totals and the output
' attributes. Interest is accrued from the last due date to the cutoff, linearly or compounded.
' Credit balances, guarantee, complementary and collection charges are then folded into the
' subtotal.
Imports System.Math
Imports System.Xml

Partial Public Class FRNKatios

    ''' <summary>
    ''' Reads ENCABEZADO/SALDOS, ENCABEZADO/Intereses and CUOTAAPAGAR from xDocPrestamo by
    ''' InnerText, so each node must exist. sParametros is parsed with LoadXml, so it must be
    ''' well-formed XML.
    ''' </summary>
    Private Function saldosCorteCertificacion(ByVal xDocPrestamo As XmlDocument, ByVal FechaCorte As Date, ByVal oPrestamo As PRSTSM _
              , Optional ByVal xAmortizacion As XmlDocument = Nothing, Optional ByVal sParametros As String = "") As String

        Dim xSALDOSCORTE As String = String.Empty
        Dim CapitalDiferido As Double = 0
        Dim SaldoMoraAcumulada As Double = 0
        Dim CXCACT As Double = 0
        Dim VTotal As Double = 0
        Dim CapitalCartera As Double = 0
        Dim SegDiferido As Double = 0
        Dim xigv As Double = 0.1
        ' Applied to the recalculated initial capital when SCOMPLEMENTARIOS is set; 1,000,000
        ' gives 59,300 after rounding.
        Dim dTasaComplementarios As Double = 0.0593
        Dim cxc As Double = 0
        Dim cxcMora As Double = 0
        ' Each of these switches stays True unless its position in the PARAMETROS text holds the
        ' letter F.
        Dim incluircxc As Boolean = True
        Dim incluirsegundocargo As Boolean = True
        Dim IncluirCTACORRIENTE As Boolean = True
        Dim analisisc As Boolean = True
        Dim analisisav As Boolean = True
        Dim saldoaval As Decimal = 0
        Dim saldosComplementarios As Decimal = 0
        Dim SaldosGCobranza As Decimal = 0
        ' Guarantee still owed is the per-installment aval times the installments not yet paid;
        ' for example, aval 5,000 with Plazo 12 and Cpagadas 4 gives 40,000. It is reduced further
        ' once the overdue installments are counted.
        saldoaval = oPrestamo.calcularCuotaE("Aval", False, -1, -1) * (oPrestamo.Plazo - oPrestamo.PRSTMSSALDOS.Cpagadas)

        Dim fvacuota As Date
        Dim Financiacion As Double

        Dim xPagosACuenta As New XmlDocument
        xPagosACuenta.LoadXml(sParametros)

        Dim parametros As String
        If xPagosACuenta.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PARAMETROS']") IsNot Nothing Then
            parametros = xPagosACuenta.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PARAMETROS']").InnerText
            '                                First     Second    third     fourth    fifth
            Dim sepparametros As Integer = 1
            ' Each character is a positional switch, and the first five map in order to the five
            ' flags above. For example, "TFTTT" turns off only the second charge. Characters past
            ' the fifth only advance the counter.
            For Each stringvar As String In parametros.ToCharArray
                Select Case sepparametros
                    Case 1
                        If stringvar.Trim = "F" Then
                            incluircxc = False
                        End If
                    Case 2
                        If stringvar.Trim = "F" Then
                            incluirsegundocargo = False
                        End If
                    Case 3
                        If stringvar.Trim = "F" Then
                            IncluirCTACORRIENTE = False
                        End If
                    Case 4
                        If stringvar.Trim = "F" Then
                            analisisc = False
                        End If
                    Case 5
                        If stringvar.Trim = "F" Then
                            analisisav = False
                        End If
                End Select
                sepparametros = sepparametros + 1
            Next
        End If

        ' These header values are text converted implicitly to Double, so they must be numeric in
        ' the current culture. The two early-date branches below reset them to zero.
        cxc = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/IMTOTAL").InnerText
        cxcMora = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/ISTOTAL").InnerText
        CapitalDiferido = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoCapital").InnerText
        CXCACT = xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SCActual").InnerText
        Dim sCapitalMora As Decimal = 0
        Dim sInteresMora As Decimal = 0
        Dim Contcuoten As Integer = 0
        Dim sAporte As Decimal = 0
        Dim sSeguro As Decimal = 0
        Dim maxDiasMora As Integer = 0
        Dim cuotasvencidas As Integer = 0
        Dim sAval As Decimal = 0
        Dim Saval1 As Decimal = 0
        Dim SmoraInteres As Decimal = 0
        Dim SmoraC As Decimal = 0
        Dim Scapital1 As Decimal = 0
        Dim Sinteres1 As Decimal = 0
        Dim Sseguro1 As Decimal = 0
        Dim Saporte1 As Decimal = 0
        Dim tieneMoraCapital As Boolean = False

        Dim xdocumentoproducto As New XmlDocument
        ' The stored credit is negated, so a SaldoAFavor of 50,000 becomes -50,000 and lowers
        ' every total it is added to.
        Dim SaldosFavor As Double = -CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoAFavor").InnerText)

        ' Se inicializa la variable asobrante como falsa para no generar un sobrante no real
        asobrante_init:
        Dim asobrante As Boolean = False
        Dim vpln As Boolean = False
        Dim CapitalMoraMes As Decimal = 0
        Dim cAPAGAR As Boolean = False
        Dim xDocVM As New XmlDocument
        Dim interesesoperativos As Decimal = 0
        ' Treated as a monthly percentage: linear mode divides it by 100 and by 30 to get a daily
        ' rate, and compound mode raises 1 plus the rate to the 12th power.
        Dim intcom As Decimal = CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/Intereses").InnerText)
        Dim SaldosCorte As Double = 0
        Dim SaldoCorriente As Double = 0
        Dim interesesmes As Decimal = 0

        ' Any value other than LINEAL or FINANCIERO falls through to the linear formula.
        Dim confFinanciero As String = Me.getConfiguracionCalculoFinanciero()
        Dim dateobj As New PrisaDex.Days360

        ' The cutoff falls inside the first month of the loan, so there are no arrears yet and
        ' interest runs on the full initial capital from the start date.
        If oPrestamo.FechaInicial.AddMonths(1) > FechaCorte AndAlso FechaCorte >= oPrestamo.FechaInicial Then
            CapitalDiferido = oPrestamo.CapitalInicial
            CapitalMoraMes = 0
            CapitalCartera = 0
            cxc = 0
            cxcMora = 0
            VTotal = 0
            SaldoMoraAcumulada = 0
            VTotal = 0

            Select Case confFinanciero.Trim.ToUpper
                Case "LINEAL"
                    ' DateDiff from the cutoff back to the start is negative, so multiplying by -1
                    ' gives the elapsed days. For example, 1,000,000 at 2 percent for 15 days
                    ' gives 1,000,000 × 0.02 / 30 × 15 = 10,000.
                    interesesmes = Round((CapitalDiferido - CapitalMoraMes) * ((intcom / 100) / 30) * DateDiff(DateInterval.Day, FechaCorte, oPrestamo.FechaInicial) * -1, 0)
                Case "FINANCIERO"
                    ' Converts the monthly rate to an effective annual rate; 1 percent gives about
                    ' 0.126825.
                    Financiacion = ((intcom / 100 + 1) ^ 12) - 1
                    ' FV with zero payment and a negative present value grows the capital by the
                    ' annual rate over Days360/360 years, and subtracting the capital leaves the
                    ' interest. For example, 1,000,000 over 180 days at the rate above gives about
                    ' 61,520.
                    interesesmes = Round(FV(Financiacion, dateobj.Days360(oPrestamo.FechaInicial, FechaCorte) / 360, 0, -(CapitalDiferido - CapitalMoraMes)) - (CapitalDiferido - CapitalMoraMes), 0)
                Case Else
                    interesesmes = Round((CapitalDiferido - CapitalMoraMes) * ((intcom / 100) / 30) * DateDiff(DateInterval.Day, FechaCorte, oPrestamo.FechaInicial) * -1, 0)
            End Select

            SegDiferido = oPrestamo.getCargo("SEGURO")

        Else

            ' A cutoff before the start date leaves only the initial capital, with no interest or
            ' insurance.
            If FechaCorte < oPrestamo.FechaInicial Then
                'cuando no tenga periodo el prestamo
                CapitalDiferido = oPrestamo.CapitalInicial
                CapitalMoraMes = 0
                CapitalCartera = 0
                cxc = 0
                cxcMora = 0
                VTotal = 0
                SaldoMoraAcumulada = 0
                VTotal = 0
                interesesmes = 0
                SegDiferido = 0
            Else

                Dim hayconfiguracion As New XmlDocument
                Dim cuotasxcargos As String = "Capital,Interes,Aporte,Aval,Seguro"

                Dim nodoxAplPago As XmlNode

                ' The product definition cached on the loan is preferred, and the product is
                ' loaded by code only when that cache is empty.
                If Not oPrestamo.XProductoO Is Nothing Then
                    xdocumentoproducto = oPrestamo.XProductoO
                Else
                    xdocumentoproducto = empresa_DProductosxFondo(oPrestamo.Producto)
                End If

                nodoxAplPago = xdocumentoproducto.SelectSingleNode("/RESPUESTA/row")

                ' The PagoCuota attribute holds an XML document describing which charges make up
                ' an installment.
                hayconfiguracion.LoadXml(nodoxAplPago.Attributes("PagoCuota").InnerText)

                If xDocPrestamo.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then

                    'ciclo para detectar los valores causados en los vencimientos
                    For Each nodoVto As XmlNode In xDocPrestamo.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
                        ' Formatting and reparsing strips the time part, so the month/year test
                        ' compares calendar days only.
                        Dim fechacortedia As Date = CDate(Format(FechaCorte, "yyyy/MM/dd"))
                        ' An installment counts if it is due by the cutoff or due anywhere in the
                        ' cutoff's month, so one falling later in that month is still included.
                        If CDate(nodoVto.Attributes.GetNamedItem("FechaVencimiento").Value) <= FechaCorte Or (fechacortedia.Month = CDate(nodoVto.Attributes.GetNamedItem("FechaVencimiento").Value).Month AndAlso fechacortedia.Year = CDate(nodoVto.Attributes.GetNamedItem("FechaVencimiento").Value).Year) _
                            Then
                            ' Adds the late-charge values kept from the previous matching
                            ' installment; on the first pass both values are still zero.
                            CapitalCartera = CapitalCartera + CDbl(SmoraC) + CDbl(SmoraInteres)

                            sCapitalMora = CDbl(nodoVto.Attributes.GetNamedItem("Capital").Value)
                            ' Totaliza el capital en mora
                            Scapital1 = Scapital1 + CDbl(nodoVto.Attributes.GetNamedItem("Capital").Value)
                            sInteresMora = CDbl(nodoVto.Attributes.GetNamedItem("Interes").Value)
                            Contcuoten = Contcuoten + 1
                            If cuotasvencidas = 0 Then
                                ' Set only once, from the first matching installment in document
                                ' order. It holds days, not installments, and it later picks the
                                ' collection percentage.
                                cuotasvencidas = DateDiff(DateInterval.Day, CDate(nodoVto.Attributes.GetNamedItem("FechaVencimiento").Value), FechaCorte)
                            End If
                            If CInt(nodoVto.Attributes.GetNamedItem("DiasMoraC").Value) > maxDiasMora Then
                                maxDiasMora = CInt(nodoVto.Attributes.GetNamedItem("DiasMoraC").Value)
                            End If

                            Sinteres1 = Sinteres1 + CDbl(nodoVto.Attributes.GetNamedItem("Interes").Value)
                            sAporte = CDbl(nodoVto.Attributes.GetNamedItem("Aporte").Value)
                            Saporte1 = Saporte1 + CDbl(nodoVto.Attributes.GetNamedItem("Aporte").Value)
                            sAval = CDbl(nodoVto.Attributes.GetNamedItem("Aval").Value)
                            Saval1 = Saval1 + CDbl(nodoVto.Attributes.GetNamedItem("Aval").Value)
                            sSeguro = CDbl(nodoVto.Attributes.GetNamedItem("Seguro").Value)
                            Sseguro1 = Sseguro1 + CDbl(nodoVto.Attributes.GetNamedItem("Seguro").Value)
                            SmoraInteres = CDbl(nodoVto.Attributes.GetNamedItem("ValorMoraS").Value)
                            SmoraC = CDbl(nodoVto.Attributes.GetNamedItem("ValorMoraC").Value)
                            ' When SCAK is nonzero, the installment whose number equals the paid
                            ' count is left out of the capital deducted from the outstanding
                            ' balance.
                            If Not (oPrestamo.PRSTMSSALDOS.SCAK <> 0 AndAlso oPrestamo.PRSTMSSALDOS.Cpagadas = CDbl(nodoVto.Attributes.GetNamedItem("NoCuota").Value)) Then
                                CapitalMoraMes += sCapitalMora
                            End If

                            ' Overwritten on each match, so after the loop it holds only the last
                            ' matching installment's total.
                            VTotal = CDbl(sCapitalMora + sInteresMora + sAporte + sSeguro + sAval)
                            'Ajuste para que funcione cuando se pone el aval en 0
                            If sAval = 0 Then
                                cAPAGAR = False
                            Else
                                cAPAGAR = True
                            End If

                            ' Adds any non-current charges configured for the product that are not
                            ' among the five standard ones. This goes into VTotal only and never
                            ' into SaldoMoraAcumulada.
                            For Each nodocargoCouta As XmlNode In hayconfiguracion.SelectNodes("PGCUOTA/PCUOTA[@CORRIENTE='0']")
                                If cuotasxcargos.Trim.ToUpper.Split(","c).Contains(nodocargoCouta.Attributes("NOMBRE").Value.Trim.ToUpper) = False Then
                                    Dim strcampoP As String = nodocargoCouta.Attributes("NOMBRE").Value.Trim.ToUpper
                                    Try
                                        Dim oprimerchar As Char = strcampoP.First
                                        ' Turns the upper-cased name into capitalised form such as
                                        ' "Gastos" to match the installment attribute name. An
                                        ' empty name or a missing attribute raises an error that
                                        ' the Catch swallows, so that charge is skipped.
                                        strcampoP = oprimerchar.ToString.ToUpper & strcampoP.Substring(1, strcampoP.Length - 1).ToLower.Trim
                                        VTotal += CDbl(nodoVto.Attributes.GetNamedItem(strcampoP).Value)
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next

                            ' Sums all matching installments, so SaldoMoraAcumulada minus VTotal
                            ' is the arrears before the current installment.
                            SaldoMoraAcumulada += CDbl(sCapitalMora + sInteresMora + sAporte + sSeguro + sAval)
                            SegDiferido = oPrestamo.getCargo("SEGURO")
                            fvacuota = CDate(nodoVto.Attributes.GetNamedItem("FechaVencimiento").Value)
                            ' Marks that at least one installment matched, which keeps the
                            ' amortization fallback below from running.
                            asobrante = True
                        End If
                    Next
                Else
                    SegDiferido = oPrestamo.getCargo("SEGURO")
                    ' With nothing due listed, the due date is estimated as the start date plus
                    ' the paid count minus one month.
                    fvacuota = oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas - 1)
                End If

                Dim cuotasantarior As String = "<CUOTAANTERIOR>"
                Dim xcamortizacion As New XmlDocument

                ' The previous installment is rebuilt from the amortization document and wrapped
                ' in a root element, so it can be queried as CUOTAANTERIOR/Cuota.
                cuotasantarior = cuotasantarior & Me.armarXMLPagoC(xAmortizacion, oPrestamo.PRSTMSSALDOS.Cpagadas, oPrestamo)

                cuotasantarior = cuotasantarior & "</CUOTAANTERIOR>"

                xcamortizacion.LoadXml(cuotasantarior)

                Dim Nxcamortizacion As XmlNode = xcamortizacion.SelectSingleNode("CUOTAANTERIOR/Cuota")

                ' Only when no listed installment matched: a previous installment due by the
                ' cutoff supplies the due date and insurance. These values do not enter
                ' SaldoMoraAcumulada or VTotal.
                If asobrante = False And xAmortizacion IsNot Nothing Then
                    If Nxcamortizacion IsNot Nothing Then
                        If CDate(Nxcamortizacion.Attributes.GetNamedItem("FechaVencimiento").Value) <= FechaCorte Then
                            sCapitalMora = CDbl(Nxcamortizacion.Attributes.GetNamedItem("Capital").Value)
                            sInteresMora = CDbl(Nxcamortizacion.Attributes.GetNamedItem("Interes").Value)
                            sAporte = CDbl(Nxcamortizacion.Attributes.GetNamedItem("Aporte").Value)
                            sSeguro = CDbl(Nxcamortizacion.Attributes.GetNamedItem("Seguro").Value)
                            sAval = 0
                            If Nxcamortizacion.Attributes.GetNamedItem("Aval") IsNot Nothing Then
                                sAval = CDbl(Nxcamortizacion.Attributes.GetNamedItem("Aval").Value)
                            End If
                            SmoraInteres = CDbl(Nxcamortizacion.Attributes.GetNamedItem("ValorMoraS").Value)
                            SmoraC = CDbl(Nxcamortizacion.Attributes.GetNamedItem("ValorMoraC").Value)
                            ' Setting this flag keeps the per-installment amounts out of the
                            ' subtraction applied before the output is built.
                            tieneMoraCapital = True
                            SegDiferido = CDbl(sSeguro)
                            fvacuota = CDate(Nxcamortizacion.Attributes.GetNamedItem("FechaVencimiento").Value)
                        End If

                    End If
                End If

                If SegDiferido = 0 Then SegDiferido = oPrestamo.getCargo("SEGURO")
                ' A date never assigned equals Nothing, so no interest accrues unless a due date
                ' was found and some capital remains outstanding.
                If fvacuota <> Nothing AndAlso CapitalDiferido - CDbl(CapitalMoraMes) > 0 Then
                    Select Case confFinanciero.Trim.ToUpper
                        Case "LINEAL"
                            ' Same linear formula as the first month, but counted from the last
                            ' due date and applied to the capital remaining after arrears.
                            interesesmes = Round((CapitalDiferido - CapitalMoraMes) * ((intcom / 100) / 30) * DateDiff(DateInterval.Day, FechaCorte, fvacuota) * -1, 0)
                        Case "FINANCIERO"
                            Financiacion = ((intcom / 100 + 1) ^ 12) - 1
                            interesesmes = Round(FV(Financiacion, dateobj.Days360(fvacuota, FechaCorte) / 360, 0, -(CapitalDiferido - CapitalMoraMes)) - (CapitalDiferido - CapitalMoraMes), 0)
                        Case Else
                            interesesmes = Round((CapitalDiferido - CapitalMoraMes) * ((intcom / 100) / 30) * DateDiff(DateInterval.Day, FechaCorte, fvacuota) * -1, 0)
                    End Select

                End If
            End If
        End If

        ' If the last matching installment carried aval, one installment's aval is taken off and
        ' the count is reduced by one. The line below then removes the rest. For example, 40,000
        ' with three matches at 5,000 drops by 5,000, then by 10,000, to 25,000.
        If cAPAGAR Then
            If Contcuoten > 0 Then
                Contcuoten = Contcuoten - 1
            End If

            If saldoaval <> 0 Then
                saldoaval = saldoaval - oPrestamo.calcularCuotaE("Aval", False, -1, -1)
            End If
        End If

        If saldoaval <> 0 Then
            saldoaval = saldoaval - (oPrestamo.calcularCuotaE("Aval", False, -1, -1) * Contcuoten)
        End If

        'Calculo de subtotal
        Dim fechalibre As Date = Format(oPrestamo.FechaInicial, "yyyy/MM/dd")
        Dim fechadecorte As Date = Format(FechaCorte, "yyyy/MM/dd")

        ' Month boundaries between start and cutoff move fechalibre to the start's day of month
        ' inside the cutoff month. A start on the 10th makes the 10th of the cutoff month the
        ' threshold.
        Dim meses As Integer = DateDiff(DateInterval.Month, fechalibre, fechadecorte)
        Dim Vminimo As Double = 1000
        fechalibre = fechalibre.AddMonths(meses)
        Try
            ' The minimum credit defaults to 1000 and is replaced by VMINIMO from the product
            ' payment XML. Any parse or lookup error leaves the default in place.
            xDocVM.LoadXml(xdocumentoproducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            If Not xDocVM.SelectSingleNode("/PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") Is Nothing Then
                Vminimo = CDbl(xDocVM.SelectSingleNode("/PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").InnerText)
            End If
        Catch ex As Exception

        End Try

        ' The cutoff has not passed this month's due day, so the installment is not yet payable.
        ' Credit may be applied to it, and no interest or insurance is accrued.
        If fechadecorte <= fechalibre Then

            ' Credit is applied only to a positive installment total, and only when the credit
            ' exceeds the minimum.
            If VTotal > 0 AndAlso SaldosFavor < 0 AndAlso -SaldosFavor > Vminimo Then

                Dim SaldosFavorPrestamo As Decimal = CDec(SaldosFavor)

                ' With a credit of 50,000 and VTotal of 30,000, the credit drops to 20,000 and
                ' VTotal goes to 0. With VTotal of 80,000, VTotal becomes 30,000 and the credit
                ' goes to 0.
                If VTotal <= CDbl(-SaldosFavorPrestamo) Then
                    SaldosFavor += VTotal
                    VTotal = 0
                    SaldoMoraAcumulada = 0
                Else
                    SaldosFavor = 0
                    VTotal += SaldosFavorPrestamo
                    SaldoMoraAcumulada = VTotal

                End If

            End If

            interesesmes = 0
            SegDiferido = 0

        End If

        '**** Ahora calcula el saldo corriente ****

        If CapitalDiferido - CapitalMoraMes > 0 Then
            ' Outstanding capital never goes below zero in the subtotal.
            SaldosCorte = CapitalDiferido - CapitalMoraMes
        Else
            SaldosCorte = 0
        End If

        If incluircxc Then
            SaldosCorte += CapitalCartera + cxc + cxcMora
        End If

        SaldosCorte = SaldosCorte + VTotal

        ' Together with the line above, this nets to adding SaldoMoraAcumulada alone, since VTotal
        ' is added and then subtracted.
        SaldosCorte = SaldosCorte + SaldoMoraAcumulada - VTotal

        If IncluirCTACORRIENTE Then
            SaldosCorte = SaldosCorte + interesesmes
        End If

        'inclusion segundo cargo
        If incluirsegundocargo Then SaldosCorte = SaldosCorte + SegDiferido

        ' SaldosFavor is zero or negative here, so it reduces the subtotal by any credit left
        ' unapplied.
        SaldosCorte += SaldosFavor

        ' SaldosFavor holds only the credit not already applied to VTotal. Aval,
        ' complementary charges and collection costs are not included.
        SaldoCorriente = CapitalDiferido - CapitalMoraMes + VTotal + SaldosFavor
        If incluircxc Then
            SaldoCorriente += CapitalCartera + cxc + cxcMora
        End If

        If IncluirCTACORRIENTE Then
            SaldoCorriente = SaldoCorriente + interesesmes
        End If

        'inclusion segundo cargo
        If incluirsegundocargo Then SaldoCorriente = SaldoCorriente + SegDiferido

        SaldosCorte += saldoaval

        ' The configuration value is used as a Boolean; the percentage is taken on the capital
        ' returned by calcularCapitalInicial(True), not on the outstanding balance.
        If oPrestamo.getValorConfiguracion("SCOMPLEMENTARIOS") Then
            saldosComplementarios = oPrestamo.calcularCapitalInicial(True) * dTasaComplementarios
            saldosComplementarios = Math.Round(saldosComplementarios, 0)
            SaldosCorte = SaldosCorte + saldosComplementarios
        End If

        If oPrestamo.getValorConfiguracion("GCOBRANZA") Then
            Dim porcentajecobranza As Decimal = 0
            ' Brackets run on days since the first overdue installment: 62–90 days gives 10
            ' percent, 91–180 days gives 15 percent, and over 180 gives 20 percent. Anything up to
            ' 61 days gives zero.
            If cuotasvencidas > 61 And cuotasvencidas <= 90 Then
                porcentajecobranza = 0.1D
            ElseIf cuotasvencidas > 90 And cuotasvencidas <= 120 Then
                porcentajecobranza = 0.15D
            ElseIf cuotasvencidas > 120 And cuotasvencidas <= 150 Then
                porcentajecobranza = 0.15D
            ElseIf cuotasvencidas > 150 And cuotasvencidas <= 180 Then
                porcentajecobranza = 0.15D
            ElseIf cuotasvencidas > 180 Then
                porcentajecobranza = 0.2D
            End If
            ' The base is arrears excluding the current installment, and it is multiplied by 1.16.
            ' For example, 100,000 at 95 days gives 100,000 × 0.15 × 1.16 = 17,400.
            SaldosGCobranza = (SaldoMoraAcumulada - VTotal) * porcentajecobranza * 1.16
            SaldosGCobranza = Math.Round(SaldosGCobranza, 0)
            SaldosCorte += SaldosGCobranza
        End If

        ' Removes the last matching installment from the arrears totals, so the ValorMora
        ' attributes report only amounts before the current installment.
        If Not tieneMoraCapital Then
            Scapital1 = Scapital1 - sCapitalMora
            Sinteres1 = Sinteres1 - sInteresMora
            Saporte1 = Saporte1 - sAporte
            Sseguro1 = Sseguro1 - sSeguro
            Saval1 = Saval1 - sAval
        End If

        xSALDOSCORTE = "<SALDOSCORTE"
        ' The attribute is delimited by apostrophes, so they are removed, and ampersands and
        ' less-than signs are escaped to keep the XML parseable.
        xSALDOSCORTE = xSALDOSCORTE & " Libranza='" & oPrestamo.Descripcion.TrimEnd.Replace("'", "").Replace("&", "&amp;").Replace("<", "&lt;") & "'"
        xSALDOSCORTE = xSALDOSCORTE & " Documento='" & oPrestamo.NDoc & "'"
        If CapitalDiferido - CapitalMoraMes > 0 Then
            xSALDOSCORTE = xSALDOSCORTE & " SaldoCapital='" & CapitalDiferido - CDbl(CapitalMoraMes) & "'"
        Else
            xSALDOSCORTE = xSALDOSCORTE & " SaldoCapital='" & 0 & "'"
        End If

        ' With the fourth switch off, the whole arrears breakdown is reported as zero, although
        ' the totals above still include it.
        If Not analisisc Then
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraCapital='" & 0 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraIntereses='" & 0 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraSeguro='" & 0 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraAporte='" & 0 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraAval='" & 0 & "'"
        Else
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraCapital='" & Scapital1 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraIntereses='" & Sinteres1 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraSeguro='" & Sseguro1 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraAporte='" & Saporte1 & "'"
            xSALDOSCORTE = xSALDOSCORTE & " ValorMoraAval='" & Saval1 & "'"
        End If
        If incluircxc Then
            ' Numbers are concatenated as plain text, so they appear in the current culture's
            ' format and without rounding.
            xSALDOSCORTE = xSALDOSCORTE & " CXC='" & CapitalCartera + cxc + cxcMora & "'"
        Else
            xSALDOSCORTE = xSALDOSCORTE & " CXC='0'"
        End If
        xSALDOSCORTE = xSALDOSCORTE & " CuotaMes='" & VTotal & "'"
        xSALDOSCORTE = xSALDOSCORTE & " SaldoMora='" & SaldoMoraAcumulada - VTotal & "'"
        If IncluirCTACORRIENTE Then
            xSALDOSCORTE = xSALDOSCORTE & " IntFinales='" & interesesmes & "'"
        Else
            xSALDOSCORTE = xSALDOSCORTE & " IntFinales='0'"
        End If

        'inclusion segundo cargo
        If incluirsegundocargo Then
            xSALDOSCORTE = xSALDOSCORTE & " SegFinales='" & SegDiferido & "'"
        Else
            xSALDOSCORTE = xSALDOSCORTE & " SegFinales='0'"
        End If

        xSALDOSCORTE = xSALDOSCORTE & " OtrosDescuentos='0'"

        xSALDOSCORTE = xSALDOSCORTE & " Aval='" & saldoaval & "'"
        xSALDOSCORTE = xSALDOSCORTE & " SComplementarios='" & saldosComplementarios & "'"
        xSALDOSCORTE = xSALDOSCORTE & " GCobranza='" & SaldosGCobranza & "'"
        ' Subtotal and ValorTotal always carry the same figure.
        xSALDOSCORTE = xSALDOSCORTE & " Subtotal='" & SaldosCorte & "'"
        xSALDOSCORTE = xSALDOSCORTE & " SaldoCorriente='" & SaldoCorriente & "'"
        xSALDOSCORTE = xSALDOSCORTE & " ValorTotal='" & SaldosCorte & "'"
        ' Reported as one month after the loan start, independent of the due date used for
        ' interest.
        xSALDOSCORTE = xSALDOSCORTE & " FechaVencimiento='" & Format(oPrestamo.FechaInicial.AddMonths(1), "yyyy/MM/dd") & "'"
        xSALDOSCORTE = xSALDOSCORTE & " SaldoFavor='" & SaldosFavor & "'>"

        xSALDOSCORTE = xSALDOSCORTE & "</SALDOSCORTE>"

        Return xSALDOSCORTE

    End Function

End Class
