' Computes a loan's fixed installment and its initial amortization schedule, and answers charge
' and setting questions from the loan's charge list lPrestamosCargosA and from an XML settings
' file whose name is built from gsIdLorrinix. calcularCuota picks a formula by IdTipoPrestamo; the
' two annuity routines can replace the payment with an approximated figure and then store the
' implied rate in iCuota. getAmortizacionInicial walks the balance down month by month using
' ValorCuotaCorriente and emits one Cuota element per row. getValorAdmon reads the charge list and
' defers to aplicaExcepcionCargoCuota for the file's per-installment rules, while the
' getValorConfiguracion variants return "1" or "0" after checking the same file's exceptions.
Imports PrisaDex
Imports System.Xml

Partial Public Class PRSTSM


#Region "Declaracion de Atributos"

#End Region


#Region "Comportamiento"

    ''' <summary>
    ''' Returns True only when the CUOTA parameter named sNombreCargo has VALOR "1" and none of its
    ''' EXCEPCION children turns it off; getValorAdmon treats True as "charge this installment at
    ''' zero". A missing parameter, a missing VALOR, an unreadable file or an unparsable date all
    ''' end in False.
    ''' </summary>
    Public Function aplicaExcepcionCargoCuota(ByVal sNombreCargo As String, ByVal iCuota As Integer) As Boolean
        Dim bAplica As Boolean = False
        Try
            Dim oArchivo As New XmlDocument
            Dim nodeconfiguraciones As XmlNode
            ' The file is read again on every call, so each installment checked by getValorAdmon
            ' costs one load.
            oArchivo.Load("C:\Desarrollo\BD\ConfPagos" & gsIdLorrinix.Trim.ToUpper & ".xml")
            If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@TIPO='CUOTA' and @NOMBRE='" & sNombreCargo & "']") IsNot Nothing Then
                If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@TIPO='CUOTA' and @NOMBRE='" & sNombreCargo & "']").Attributes("VALOR") IsNot Nothing AndAlso oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@TIPO='CUOTA' and @NOMBRE='" & sNombreCargo & "']").Attributes("VALOR").Value.Trim = "1" Then
                    ' Start from True and let exceptions only switch it off; once False, a later
                    ' exception cannot turn it back on.
                    bAplica = True
                    For Each nodeconfiguraciones In oArchivo.SelectNodes("CONFIGURACION/PARAMETRO[@TIPO='CUOTA' and @NOMBRE='" & sNombreCargo & "']/EXCEPCION")
                        If nodeconfiguraciones.Attributes("TIPO") IsNot Nothing AndAlso nodeconfiguraciones.Attributes("VALOR") IsNot Nothing Then
                            Select Case nodeconfiguraciones.Attributes("TIPO").Value.Trim.ToUpper
                                Case "FECHAPAGO"
                                    ' FECHAPAGO: the installment's date is FechaInicial plus
                                    ' iCuota months. If the exception date is later than that, the
                                    ' exemption does not apply, e.g. start 2020-01-15, iCuota 3
                                    ' gives 2020-04-15, so an exception date of 2020-05-01 yields
                                    ' False.
                                    If CDate(nodeconfiguraciones.Attributes("VALOR").Value) > Me.FechaInicial.AddMonths(iCuota) Then
                                        bAplica = False
                                    End If
                                Case "ORIGINADOR"
                                    ' ORIGINADOR: the exemption holds only for loans whose
                                    ' KAsociada matches the configured value, ignoring case and
                                    ' surrounding spaces.
                                    If nodeconfiguraciones.Attributes("VALOR").Value.Trim.ToUpper <> Me.KAsociada.Trim.ToUpper Then
                                        bAplica = False
                                    End If
                            End Select
                        End If
                    Next

                End If
            End If
        Catch ex As Exception
            bAplica = False
        End Try
        Return bAplica
    End Function

    ''' <summary>
    ''' Returns "1" only when the parameter is "1" both in the settings file and in the loan's own
    ''' Conceptos XML and no exception vetoes it; any other outcome is "0". A missing node makes the
    ''' attribute access throw, which the Catch turns into "0".
    ''' </summary>
    Public Function getValorConfiguracion(ByVal sParametro As String) As String
        Dim sValorPrestamo As String = "0"
        Dim sValorConfig As String = "0"
        Dim dfechaCalculo As Date
        Dim dfechaComparar As Date
        Dim bentro As Boolean = False
        Try
            Dim oArchivo As New XmlDocument
            Dim nodeconfiguraciones As XmlNode
            oArchivo.Load("C:\Desarrollo\BD\ConfPagos" & gsIdLorrinix.Trim.ToUpper & ".xml")
            Dim oConceptos As New XmlDocument
            ' Conceptos must be a well-formed XML string with a CONCEPTOS root; otherwise LoadXml
            ' throws and the result is "0".
            oConceptos.LoadXml(Me.Conceptos)
            sValorPrestamo = oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']").Attributes("VALOR").Value
            sValorConfig = oConceptos.SelectSingleNode("CONCEPTOS/CONCEPTO[@NOMBRE='" & sParametro & "']").Attributes("VALOR").Value
            If sValorPrestamo.Trim = "1" AndAlso sValorConfig.Trim = "1" Then
                'Evaluar las fechas
                For Each nodeconfiguraciones In oArchivo.SelectNodes("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='FECHA']")
                    ' TIPOV chooses which loan date is tested: SOLICITUD uses FechaCreacion and
                    ' DESEMBOLSO uses FechaDesembolso.
                    Select Case nodeconfiguraciones.Attributes("TIPOV").Value.Trim.ToUpper
                        Case "SOLICITUD"
                            dfechaCalculo = Me.FechaCreacion
                        Case "DESEMBOLSO"
                            dfechaCalculo = Me.FechaDesembolso
                    End Select
                    dfechaComparar = CDate(nodeconfiguraciones.Attributes("VALOR").Value)
                    ' COMPARACION names the operator applied as loan date versus configured date:
                    ' MAY is greater, MEN is less, MAYIG and MENIG add equality, and IGUAL is
                    ' exact equality, including time of day.
                    Select Case nodeconfiguraciones.Attributes("COMPARACION").Value.Trim.ToUpper
                        Case "MAY"
                            bentro = dfechaCalculo > dfechaComparar
                        Case "MEN"
                            bentro = dfechaCalculo < dfechaComparar
                        Case "MAYIG"
                            bentro = dfechaCalculo >= dfechaComparar
                        Case "MENIG"
                            bentro = dfechaCalculo <= dfechaComparar
                        Case "IGUAL"
                            bentro = dfechaCalculo = dfechaComparar
                    End Select
                    ' Every FECHA exception must hold; the first one that fails forces "0" and
                    ' stops checking the remaining dates.
                    If Not bentro Then
                        sValorPrestamo = "0"
                        Exit For
                    End If
                Next

                'Evaluar cedulas 
                If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='CEDULAS']") IsNot Nothing Then
                    ' The list is split on commas without trimming, so NDoc must match an entry
                    ' exactly, spaces included, for the loan to be excluded.
                    If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='CEDULAS']").InnerText.Split(",").Contains(Me.NDoc) Then
                        sValorPrestamo = "0"
                    End If
                End If

                If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='LIBRANZAS']") IsNot Nothing Then
                    ' Same exclusion test as above, applied to Ctivo against the LIBRANZAS list.
                    If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='LIBRANZAS']").InnerText.Split(",").Contains(Me.Ctivo) Then
                        sValorPrestamo = "0"
                    End If
                End If

            Else
                sValorPrestamo = "0"
            End If
        Catch ex As Exception
            sValorPrestamo = "0"
        End Try
        Return sValorPrestamo
    End Function

    ''' <summary>
    ''' Returns the amount of the charge named sNombre, or -1 when gxCuotas is not empty or no
    ''' charge matches. Names are compared against sNombre in uppercase, so stored names must be
    ''' uppercase. With iCuota set, the result is for that installment; otherwise the first charge
    ''' with that name decides.
    ''' </summary>
    Public Function getValorAdmon(ByVal sNombre As String, Optional sTipo As String = "", Optional iCuota As Integer = -1) As Double
        Dim dVal As Double = -1
        Dim oParamAdmon As PrestamosCargos
        If gxCuotas = "" Then
            For Each oParamAdmon In lPrestamosCargosA
                ' Per-installment mode scans every charge without leaving the outer loop, so when
                ' several charges match, the last one wins.
                If iCuota <> -1 Then
                    ' A charge without intervals is zero on installments where the settings file
                    ' exempts it, and otherwise its base Valor.
                    If oParamAdmon.IntervalosCargos.Count = 0 And oParamAdmon.Nombre = sNombre.ToUpper Then
                        'verificar en archivo xml
                        If aplicaExcepcionCargoCuota(sNombre.Trim.ToUpper, iCuota) Then
                            dVal = 0
                        Else
                            dVal = Convert.ToDouble(oParamAdmon.Valor)
                        End If
                    ElseIf oParamAdmon.IntervalosCargos.Count > 0 Then
                        For Each interval As PrstmsCargoIntervalo In oParamAdmon.IntervalosCargos
                            ' The interval bounds are inclusive. For example, base Valor 3000 with
                            ' intervals 1–6 (Valor 0) and 7–12 (Valor 5000) gives 3000 for
                            ' installment 3 and 5000 for installment 8. A non-positive interval
                            ' Valor falls back to the base amount.
                            If oParamAdmon.Nombre = sNombre.ToUpper And iCuota >= interval.Inicio And iCuota <= interval.Fin Then
                                If sTipo <> "" Then
                                    ' When sTipo is given, a charge of another TipoCargo leaves
                                    ' dVal unchanged, but the interval loop still exits.
                                    If sTipo.Trim.ToUpper = oParamAdmon.TipoCargo Then
                                        dVal = Convert.ToDouble(oParamAdmon.Valor)
                                        If interval.Valor > 0 Then
                                            dVal = interval.Valor
                                        End If
                                    End If
                                Else
                                    dVal = Convert.ToDouble(oParamAdmon.Valor)
                                    If interval.Valor > 0 Then
                                        dVal = interval.Valor
                                    End If
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Else
                    If oParamAdmon.Nombre = sNombre.ToUpper Then
                        If sTipo <> "" Then
                            If sTipo.Trim.ToUpper = oParamAdmon.TipoCargo Then
                                dVal = Convert.ToDouble(oParamAdmon.Valor)
                            End If
                        Else
                            dVal = Convert.ToDouble(oParamAdmon.Valor)
                        End If
                        ' Without an installment, the first charge with a matching name ends the
                        ' search even if the sTipo filter rejected it, so the result is then -1.
                        Exit For
                    End If
                End If
            Next
        End If
        Return dVal
    End Function

    ''' <summary>
    ''' Picks the payment formula from IdTipoPrestamo, and a type that is not listed returns 0. With
    ''' capital 1,000,000, Interes 2 and Plazo 6: the CVTFIM types give 20,000 per period, the
    ''' CVTFIV types give 1,000,000 + 120,000 = 1,120,000, and the CVTFIA types give 120,000. These
    ''' three families also copy Interes into iCuota.
    ''' </summary>
    Private Function calcularCuota() As Double


        Dim dValorCI As Double = 0

        Select Case Me.IdTipoPrestamo
            Case "PFIJA", "CFIJA", "FIJA", "PAVAL"
                dValorCI = Me.CalculoCuotaFija()
            Case "PFIJASEG"
                dValorCI = Me.CalculoCuotaFijaSEG()
            Case "PCVTFIM", "CCVTFIM", "CVTFIM"
                dValorCI = Me.CapitalInicial * Me.Interes / 100
                Me.iCuota = Me.Interes
            Case "PCVTFIV", "CCVTFIV", "CVTFIV"
                dValorCI = Me.CapitalInicial + (Me.CapitalInicial * Me.Interes / 100 * Me.Plazo)
                Me.iCuota = Me.Interes
            Case "PCVTFIA", "CCVTFIA", "CVTFIA"
                dValorCI = Me.CapitalInicial * Me.Interes / 100 * Me.Plazo
                Me.iCuota = Me.Interes
        End Select

        Return dValorCI
    End Function
    ''' <summary>
    ''' Same annuity calculation as CalculoCuotaFija, except that the payment is rounded to
    ''' oloParametros.Decimales before the approximation step. When Interes is not positive, the
    ''' payment stays 0.
    ''' </summary>
    Public Function CalculoCuotaFijaSEG() As Double
        Dim dvalorCuota, rate As Double
        Dim largo As String
        Dim parteEntera, parteFraccionaria As String
        Dim fraccion As Decimal = 0
        Dim factorRedondeo As Decimal = 0
        Dim Base As Decimal
        Dim tasaexp As Decimal
        Dim Capital As Decimal
        If Me.Interes > 0 Then
            ' tasaexp is (1 + r)^n for the periodic rate r = Interes/100. Math.Pow returns a
            ' Double, which is then stored in a Decimal.
            tasaexp = Math.Pow(1 + Me.Interes / 100, Me.Plazo)
            Capital = Me.CapitalInicial
            dvalorCuota = Capital * (Me.Interes / 100) * tasaexp / (tasaexp - 1)
            dvalorCuota = Math.Round(dvalorCuota, Me.oloParametros.Decimales)
            If Me.iAprox > 0 And Me.iAprox < 4 Then
                largo = Format(dvalorCuota, "#########")
                parteEntera = Left(largo, largo.Length - Me.iAprox)
                parteFraccionaria = Right(largo, Me.iAprox)
                fraccion = parteFraccionaria / (10 ^ Me.iAprox)
                If fraccion > 0.5 Then
                    dvalorCuota = (parteEntera + 1) * (10 ^ Me.iAprox)
                Else
                    dvalorCuota = parteEntera * (10 ^ Me.iAprox)
                End If
                If Me.Interes > 0 Then
                    rate = Financial.Rate(Me.Plazo, dvalorCuota * -1, Me.CapitalInicial, 0, DueDate.EndOfPeriod, 0.1)
                Else
                    rate = 0
                End If
                Me.iCuota = Math.Round(rate * 100, 6)
            End If
        End If
        If Me.iAprox = 0 Then
            dvalorCuota = Math.Round(dvalorCuota, Me.oloParametros.Decimales)
        Else
            dvalorCuota = Math.Round(dvalorCuota, Me.oloParametros.Decimales)
        End If

        Return dvalorCuota
    End Function

    ''' <summary>
    ''' Standard annuity payment P·r·(1+r)^n / ((1+r)^n − 1). For example, P 1000, Interes 1 and
    ''' Plazo 12 give tasaexp ≈ 1.126825 and a payment ≈ 88.85. A non-positive Interes leaves the
    ''' payment at 0.
    ''' </summary>
    Public Function CalculoCuotaFija() As Double
        Dim dvalorCuota, rate As Double
        Dim largo As String
        Dim parteEntera, parteFraccionaria As String
        Dim fraccion As Decimal = 0
        Dim factorRedondeo As Decimal = 0
        Dim Base As Decimal
        Dim tasaexp As Decimal
        If Me.Interes > 0 Then
            tasaexp = Math.Pow(1 + Me.Interes / 100, Me.Plazo)
            dvalorCuota = Me.CapitalInicial * (Me.Interes / 100) * tasaexp / (tasaexp - 1)
            ' With iAprox from 1 to 3, the payment is rounded to a multiple of 10^iAprox. Format
            ' keeps the integer digits, the last iAprox digits decide, and only a fraction
            ' strictly above 0.5 rounds up. For example, 123475 with iAprox 2 splits into "1234"
            ' and "75", and 0.75 > 0.5 gives 123500, while "…50" would round down to 123400.
            If Me.iAprox > 0 And Me.iAprox < 4 Then
                largo = Format(dvalorCuota, "#########")
                parteEntera = Left(largo, largo.Length - Me.iAprox)
                parteFraccionaria = Right(largo, Me.iAprox)
                fraccion = parteFraccionaria / (10 ^ Me.iAprox)
                If fraccion > 0.5 Then
                    dvalorCuota = (parteEntera + 1) * (10 ^ Me.iAprox)
                Else
                    dvalorCuota = parteEntera * (10 ^ Me.iAprox)
                End If
                If Me.Interes > 0 Then
                    ' After approximation, the periodic rate is solved back from the new payment,
                    ' with the capital as present value, zero future value and payments at period
                    ' end, and is stored in iCuota as a percentage with six decimals.
                    rate = Financial.Rate(Me.Plazo, dvalorCuota * -1, Me.CapitalInicial, 0, DueDate.EndOfPeriod, 0.1)
                Else
                    rate = 0
                End If
                Me.iCuota = Math.Round(rate * 100, 6)
            End If
        End If
        If Me.iAprox = 0 Then
            dvalorCuota = Math.Round(dvalorCuota, Me.oloParametros.Decimales)
        Else
            dvalorCuota = Math.Round(dvalorCuota, Me.oloParametros.Decimales)
        End If

        Return dvalorCuota
    End Function

    ''' <summary>
    ''' Builds the initial schedule as XML: each row takes interest on the current balance, treats
    ''' the rest of ValorCuotaCorriente as capital, and lowers the balance until it is no longer
    ''' positive. So the row count follows the balance, not Plazo, unless the final-row rule below
    ''' fires.
    ''' </summary>
    Public Function getAmortizacionInicial() As XmlDocument
        Dim dSaldo As Double
        Dim iNumeroC As Integer
        Dim dInteres As Double
        Dim sDatosCuota As String = ""
        Dim dOtrosCargos As Decimal = 0
        Try
            ' getPagosCuota supplies attribute text inserted into every Cuota element, and
            ' getDPagosCuota supplies the other charges added to CuotaTotal. If either call
            ' throws, rows are built with an empty fragment and zero extra charges.
            sDatosCuota = getPagosCuota(-1, -1)
            dOtrosCargos = getDPagosCuota(False, -1, -1)
        Catch ex As Exception

        End Try
        dSaldo = Math.Round(Me.CapitalInicial, Me.oloParametros.Decimales)

        Dim dCapital, dCuotaCorriente As Double

        dCuotaCorriente = Convert.ToDouble(Math.Round(Me.ValorCuotaCorriente, Me.oloParametros.Decimales))
        iNumeroC = 0
        dInteres = Math.Round(Me.CapitalInicial * (Me.Interes / 100), Me.oloParametros.Decimales)
        Dim docSal As New XmlDocument
        Dim sAmort As String = "<AmortizacionInicial>"
        Do While dSaldo > 0
            iNumeroC += 1
            ' On installment Plazo, if the balance left after this row's capital is within
            ' ±dTopeAmortiza, that residual is folded into Interes and the balance is closed at 0
            ' instead of emitting another row.
            If iNumeroC = Me.Plazo And (dSaldo - (dCuotaCorriente - dInteres)) < Me.dTopeAmortiza AndAlso (dSaldo - (dCuotaCorriente - dInteres)) > -Me.dTopeAmortiza Then
                sAmort = sAmort + "<Cuota "
                'Anotar que hay excepcion en el calculo de la cuota... monto verdadero
                sAmort = sAmort + " Estado=""1"""
                sAmort = sAmort + " NoCuota=""" & iNumeroC & """"
                sAmort = sAmort + " FechaVencimiento=""" & Me.FechaInicial.AddMonths(iNumeroC).ToString("yyyy/MM/dd") & """"
                sAmort = sAmort + " Capital=""" & Math.Round((dCuotaCorriente - dInteres), Me.oloParametros.Decimales) & """"
                ' Interes here is the computed interest minus the residual (dSaldo − capital).
                ' Capital still shows the full installment minus interest.
                sAmort = sAmort + " Interes=""" & Math.Round(dInteres + (-1 * (dSaldo - (dCuotaCorriente - dInteres))), Me.oloParametros.Decimales) & """"
                sAmort = sAmort + " CuotaCorriente=""" & Math.Round(dCuotaCorriente, Me.oloParametros.Decimales) & """"
                sAmort = sAmort + sDatosCuota
                sAmort = sAmort + " Saldo=""" & 0 & """"
                sAmort = sAmort + " FechaPago=""" & Me.FechaInicial.AddMonths(iNumeroC).ToString("yyyy/MM/dd") & """"
                sAmort = sAmort + " DiasMoraC= ""0"""
                sAmort = sAmort + " ValorMoraC= ""0"""
                sAmort = sAmort + " DiasMoraS= ""0"""
                sAmort = sAmort + " ValorMoraS= ""0"""
                ' CuotaTotal is the current installment plus the other charges, and it is the same
                ' on every row.
                sAmort = sAmort + " CuotaTotal=""" & Math.Round(dCuotaCorriente + Convert.ToDouble(dOtrosCargos), Me.oloParametros.Decimales) & """"
                sAmort = sAmort + " TVenta= ""Propio"""
                sAmort = sAmort + " TTitulo= """""
                sAmort = sAmort + "/> "
                dSaldo = 0
            Else
                sAmort = sAmort + "<Cuota "
                sAmort = sAmort + " Estado=""1"""
                sAmort = sAmort + " NoCuota=""" & iNumeroC & """"
                sAmort = sAmort + " FechaVencimiento=""" & Me.FechaInicial.AddMonths(iNumeroC).ToString("yyyy/MM/dd") & """"
                sAmort = sAmort + " Capital=""" & Math.Round(dCuotaCorriente - dInteres, Me.oloParametros.Decimales) & """"
                sAmort = sAmort + " Interes=""" & Math.Round(dInteres, Me.oloParametros.Decimales) & """"
                sAmort = sAmort + " CuotaCorriente=""" & Math.Round(dCuotaCorriente, Me.oloParametros.Decimales) & """"
                sAmort = sAmort + sDatosCuota
                ' Ordinary row example: balance 1000, Interes 1 and installment 88.85 give
                ' interest 10, capital 78.85 and a new balance of 921.15. The next row's interest
                ' is then 9.21.
                sAmort = sAmort + " Saldo=""" & Math.Round(dSaldo - (dCuotaCorriente - dInteres), Me.oloParametros.Decimales) & """"
                sAmort = sAmort + " FechaPago=""" & Me.FechaInicial.AddMonths(iNumeroC).ToString("yyyy/MM/dd") & """"
                sAmort = sAmort + " DiasMoraC= ""0"""
                sAmort = sAmort + " ValorMoraC= ""0"""
                sAmort = sAmort + " DiasMoraS= ""0"""
                sAmort = sAmort + " ValorMoraS= ""0"""
                sAmort = sAmort + " CuotaTotal=""" & Math.Round(dCuotaCorriente + Convert.ToDouble(dOtrosCargos), Me.oloParametros.Decimales) & """"
                sAmort = sAmort + " TVenta= ""Propio"""
                sAmort = sAmort + " TTitulo= """""
                sAmort = sAmort + "/> "
                dSaldo -= Math.Round(dCuotaCorriente - dInteres, Me.oloParametros.Decimales)
                dInteres = Math.Round(dSaldo * (Me.Interes / 100), Me.oloParametros.Decimales)
            End If
        Loop
        sAmort = sAmort + "</AmortizacionInicial>"
        ' The string is parsed as XML, so the fragment from getPagosCuota must be valid attribute
        ' text or LoadXml throws to the caller.
        docSal.LoadXml(sAmort)
        Return docSal
    End Function

    ''' <summary>
    ''' Returns the Valor of the first charge whose name equals sNombre in uppercase, or 0 when none
    ''' matches.
    ''' </summary>
    Public Function getDtos(ByVal sNombre As String) As Double
        Dim dVal As Double
        Dim oParamAdmon As PrestamosCargos
        For Each oParamAdmon In lPrestamosCargosA
            If oParamAdmon.Nombre = sNombre.ToUpper() Then
                dVal = Convert.ToDouble(oParamAdmon.Valor)
                Exit For
            End If
        Next
        Return dVal
    End Function

    ''' <summary>
    ''' Sums the ADMIN charges with FinIncluido 0; getDtosNCap sums those with FinIncluido 1.
    ''' Charges with other FinIncluido values are in neither total.
    ''' </summary>
    Public Function getDtosCap() As Double
        Dim dVal As Double = 0
        Dim oParamAdmon As PrestamosCargos
        For Each oParamAdmon In lPrestamosCargosA
            If oParamAdmon.FinIncluido = 0 And oParamAdmon.TipoCargo.ToUpper = "ADMIN" Then
                dVal += Convert.ToDouble(oParamAdmon.Valor)
            End If
        Next
        Return dVal
    End Function

    Public Function getDtosNCap() As Double
        Dim dVal As Double = 0
        Dim oParamAdmon As PrestamosCargos
        For Each oParamAdmon In lPrestamosCargosA
            If oParamAdmon.FinIncluido = 1 And oParamAdmon.TipoCargo.ToUpper = "ADMIN" Then
                dVal += Convert.ToDouble(oParamAdmon.Valor)
            End If
        Next
        Return dVal
    End Function
    ''' <summary>
    ''' Simpler form of getValorConfiguracion: it reads only the settings file, without the
    ''' Conceptos check. It has one date rule, where a FechaInicial earlier than the FECHA
    ''' exception's VALOR gives "0", and then applies the same CEDULAS and LIBRANZAS exclusions.
    ''' </summary>
    Public Function getValorConfiguracionV2(ByVal sParametro As String) As String
        Dim sValorPrestamo As String = "0"
        Try
            Dim oArchivo As New XmlDocument
            oArchivo.Load("C:\Desarrollo\BD\ConfPagos" & gsIdLorrinix.Trim.ToUpper & ".xml")
            sValorPrestamo = oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']").Attributes("VALOR").Value
            If sValorPrestamo.Trim = "1" Then
                If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='FECHA']") IsNot Nothing Then
                    ' Only the first FECHA exception is read here, and it is always compared
                    ' against FechaInicial.
                    If Me.FechaInicial < CDate(oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='FECHA']").Attributes("VALOR").Value) Then
                        sValorPrestamo = "0"
                    End If
                End If

                If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='CEDULAS']") IsNot Nothing Then
                    If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='CEDULAS']").InnerText.Split(",").Contains(Me.NDoc) Then
                        sValorPrestamo = "0"
                    End If
                End If

                If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='LIBRANZAS']") IsNot Nothing Then
                    If oArchivo.SelectSingleNode("CONFIGURACION/PARAMETRO[@NOMBRE='" & sParametro & "']/EXCEPCION[@TIPO='LIBRANZAS']").InnerText.Split(",").Contains(Me.Ctivo) Then
                        sValorPrestamo = "0"
                    End If
                End If
            Else
                sValorPrestamo = "0"
            End If
        Catch ex As Exception
            ' A missing parameter node, missing VALOR, an unreadable file or an unparsable date
            ' all end here as "0".
            sValorPrestamo = "0"
        End Try
        Return sValorPrestamo
    End Function

#End Region

End Class
