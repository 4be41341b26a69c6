' Builds a loan's initial amortization schedule as an XML document of Cuota elements, each with
' due date, capital, interest, fixed payment, balance, charge attributes and zeroed arrears
' fields. normalizacion and getAmortizacionInicialV2 both derive the payment with Financial.Pmt,
' read MORA-rule items from the product's PagoCuota XML, then loop while capital stays positive,
' letting the installment at Plazo absorb any residual within dTopeAmortiza. Both overwrite the
' shared sPagoCuota and sPagoDCuota fields per installment, record them in hmCargosValor and
' hmCargosString, and restore the general values at the end. crearAmortizacionInicial picks the
' builder by loan type, and the rest are backing fields and serializable properties.
Imports ElraZo
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Runtime.Serialization
Imports PrisaDex
Partial Public Class PRSTSM

    Public oDetalle As New ADetalle
    Dim gxImpuestos As New Xml.XmlDocument
    ''' <summary>
    ''' Tolerance for the final installment. When the installment number equals Plazo and the
    ''' leftover capital after its scheduled amortization lies strictly between -1000 and 1000, that
    ''' installment takes the whole remainder and its balance is written as 0.
    ''' </summary>
    Private dTopeAmortiza As Double = 1000
    Dim oPrestamosCargos As New List(Of PrestamosCargos)
    Dim lPrestamosCargosA As New List(Of PrestamosCargos)
    Dim lPRSTMSCC As New List(Of PrstmsCC)
    Dim aoStorage As ABSStorage = (New Storage).getStorage
    Dim gxPagos As New Xml.XmlDocument
    Dim gxAdicionales As New Xml.XmlDocument
    Dim gxADDinamicos As New Xml.XmlDocument
    Dim gxVenta As New Xml.XmlDocument
    Dim oFestivos As New List(Of PrisaDex.Festivos)
    Public xCuotaVentaPago As New Xml.XmlDocument
    Public xAmortizacionRPago As New Xml.XmlDocument
    Public xXMLConfigPagos As New Xml.XmlDocument
    Dim dFechaPagoReferencia As Date = New Date
    Dim gdSaldoInicial As Double = 0 'Campo utilizado para los prestamos que manejan sdos
    Dim gsEdadMora As String = ""
    Dim giMetodologiaPagoFond As Integer = -1
    Dim bSaldos As Boolean = False
    ''' <summary>
    ''' Chooses how the payment is obtained. True recomputes it with Financial.Pmt from
    ''' CapitalInicial, Interes and Plazo, and False reuses ValorCuotaCorriente. In
    ''' getAmortizacionInicialV2 it also picks the first installment number: 1, or Cpagadas + 1.
    ''' </summary>
    Dim bCambiaValorCuota As Boolean = True
    Dim bCambioCondiciones As Boolean = False
    Dim gsSubEstadoPrestamo As String = ""

    ''' <summary>
    ''' Charge total per installment number, filled by both schedule builders. Dictionary.Add throws
    ''' ArgumentException on a repeated key, so building a schedule twice on the same instance over
    ''' the same installment numbers fails unless these maps are cleared first.
    ''' </summary>
    Private hmCargosValor As New Generic.Dictionary(Of Integer, Double)
    ''' <summary>
    ''' Charge attribute text per installment number, kept in step with hmCargosValor: both are
    ''' always added together with the same key.
    ''' </summary>
    Private hmCargosString As New Generic.Dictionary(Of Integer, String)


    ''' <summary>
    ''' Rebuilds the schedule from the next pending installment. The numbering continues from
    ''' PRSTMSSALDOS.Cpagadas plus the count returned by getCuotasNormalizadas(xDoc), while amounts
    ''' start again from CapitalInicial. Any exception, including malformed XML in the assembled
    ''' string, is caught, and the method then returns Nothing instead of a document.
    ''' </summary>
    Public Function normalizacion(ByVal xDoc As String) As Xml.XmlDocument

        Try


            Dim esAjustada As Boolean
            Dim tieneCargosAdicionales As Boolean
            Dim aplicaNatural As Boolean = False

            Dim acumuladoPagos As Double = 0
            Dim iPM As Integer = 0
            Dim iPagado As Integer = 0
            iPM = Me.getCuotasNormalizadas(xDoc)

            Dim lorrinix As New FRNLorrinix(Me.gsIdLorrinix)

            Dim capital As Double = Math.Round(Me.CapitalInicial, oloParametros.Decimales)
            Dim sNormalizar As String
            Dim PMT As Double
            Dim intereses As Double

            Dim nodo As Xml.XmlNode
            Dim aplicaImpuestos As Boolean = False

            Dim salimos As Boolean = False
            Dim conrubrosmora As Boolean = False
            Dim eab As Boolean = False
            Dim scaumuladas As List(Of String)
            Dim conceptosCargo As Boolean


            Dim pagoscuota As String
            Dim dpagoscuota As Decimal
            Dim impMorat As Decimal
            Dim dPagoDCuotaAnterior As Double
            Dim iNoCuota As Integer
            Dim ficticios As Decimal = 0
            Dim diferencia As Double
            If bCambiaValorCuota Then
                ' Financial.Pmt returns a negative figure for a positive present value, hence the
                ' sign flip, and Interes is taken as a percentage per period. Example:
                ' CapitalInicial 1000, Interes 1 and Plazo 12 give about 88.85, rounded to 89 with
                ' Decimales 0. Math.Round uses banker's rounding by default, so 88.5 would become
                ' 88.
                PMT = Math.Round(Financial.Pmt(Me.Interes / 100, Me.Plazo, Me.CapitalInicial) * (-1), Me.oloParametros.Decimales)
            Else
                PMT = Me.ValorCuotaCorriente
            End If

            Dim interesInicial As Double


            ' When SCActual is positive the numbering starts at Cpagadas + iPM, otherwise one
            ' later. Example: Cpagadas 5 and iPM 2 give 7 in the first case and 8 in the second.
            If Me.PRSTMSSALDOS.SCActual > 0 Then

                iNoCuota = Me.PRSTMSSALDOS.Cpagadas + iPM


            Else
                iNoCuota = Me.PRSTMSSALDOS.Cpagadas + iPM + 1
            End If

            ' First-period interest on the full principal. Later periods recompute it on the
            ' running balance at the end of each non-final installment. Example: 1000 at 1 percent
            ' gives 10.
            intereses = Math.Round((Me.CapitalInicial * (Interes / 100)), oloParametros.Decimales)
            interesInicial = intereses

            Dim xdocumento As New Xml.XmlDocument
            Dim xrubros As New Xml.XmlDocument
            Dim xp As New Xml.XmlDocument

            Dim xRetorneTRX As System.Xml.XmlNode
            dPagoDCuotaAnterior = 0


            If Me.XProductoO Is Nothing Then
                xp = lorrinix.empresa_DProductosxFondo(Producto)
            Else
                xp = XProductoO
            End If

            ' Only the first row of the product response is read. Its PagoCuota attribute holds
            ' XML text that is parsed as a second document with PGCUOTA/PCUOTA items. A missing
            ' row or attribute raises an exception here.
            xRetorneTRX = xp.SelectSingleNode("/RESPUESTA/row")
            xrubros.LoadXml(xRetorneTRX.Attributes.ItemOf("PagoCuota").InnerText)
            Dim xConfiguracion As New Xml.XmlDocument


            'No Monta Mora
            esAjustada = False
            'No Inlcuye Rubros Adicionales
            tieneCargosAdicionales = False
            conrubrosmora = False
            conrubrosmora = conrubrosmora
            eab = False
            scaumuladas = New List(Of String)
            conceptosCargo = False


            Try
                ' Collects one key per MORA-rule item whose NOMBRE is not CAPITAL, in the form "I"
                ' + SIGLA + "TOTAL". The empty Catch stops a malformed item from aborting the
                ' schedule, for example one without a SIGLA attribute, where ItemOf gives Nothing.
                ' Items after the failing one are then skipped.
                For Each sofcp As Xml.XmlNode In xrubros.SelectNodes("PGCUOTA/PCUOTA[@REGLA='MORA']")

                    If Not sofcp.Attributes.ItemOf("NOMBRE").Value.Trim.ToUpper = "CAPITAL" Then
                        scaumuladas.Add("I" + sofcp.Attributes.ItemOf("SIGLA").Value + "TOTAL")
                    End If

                Next
            Catch ex As Exception
            End Try

            'Si viene con pagos Configuración Máxima
            If sPagoCuota Is Nothing Then

                ' With no charge text set yet, both fields are loaded with the -1, -1 variant, the
                ' same call used after the loop to restore them.
                sPagoCuota = Me.getPagosCuota(-1, -1)
                sPagoDCuota = Me.getDPagosCuota(False, -1, -1)
            End If



            impMorat = 0
            ' Baseline charge total. In this method it is never updated inside the loop, so
            ' hmCargosValor and hmCargosString only get entries for installments whose charge
            ' total differs from this starting value.
            dPagoDCuotaAnterior = Me.sPagoDCuota
            sNormalizar = "<AmortizacionInicial>"
            ' When tieneIntervaloCargos is True, the charge text and total are fetched per
            ' installment number. Otherwise the values loaded before the loop are reused for every
            ' installment.
            aplicaNatural = Me.tieneIntervaloCargos


            While capital > 0

                If aplicaNatural Then


                    sPagoCuota = Me.getPagosCuota(iNoCuota, -1)
                    sPagoDCuota = Me.getDPagosCuota(False, iNoCuota, -1)
                End If


                If Not sPagoDCuota = dPagoDCuotaAnterior Then
                    Me.hmCargosValor.Add(iNoCuota, sPagoDCuota)
                    Me.hmCargosString.Add(iNoCuota, sPagoCuota)
                End If

                ' Both conditions must hold. If the loop reaches Plazo with a leftover outside the
                ' dTopeAmortiza band, the ordinary branch runs instead, and numbering goes on past
                ' Plazo until capital is used up.
                If iNoCuota = Me.Plazo And (capital - (PMT - intereses)) < Me.dTopeAmortiza _
                    AndAlso (capital - (PMT - intereses)) > -1 * Me.dTopeAmortiza Then
                    sNormalizar = sNormalizar + "<Cuota "

                    sNormalizar = sNormalizar + " Estado=""1"""
                    sNormalizar = sNormalizar + " NoCuota=""" + CStr(iNoCuota) + """"
                    ' AddMonths keeps the day of month where it can and clamps to the month's last
                    ' day otherwise, so a start on the 31st gives the 30th or the 28th/29th in
                    ' shorter months. In the format string, "/" is the current culture's date
                    ' separator, not a literal slash.
                    sNormalizar = sNormalizar + " FechaVencimiento=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"


                    ' Capping PMT at capital + intereses makes the leftover zero, so the lines
                    ' below then write exactly the remaining capital and the full interest.
                    If PMT - intereses > capital Then
                        PMT = capital + intereses

                    End If
                    ' Adding the leftover back makes Capital equal to the remaining capital,
                    ' whatever PMT was.
                    sNormalizar = sNormalizar + " Capital=""" + CStr(Math.Round(PMT - intereses + (capital - (PMT - intereses)), Me.oloParametros.Decimales)) + """"


                    ' The leftover is taken out of the interest figure. Example: capital 10,000,
                    ' interest 300 and PMT 10,250 give Capital 10,000 and Interes 250.
                    sNormalizar = sNormalizar + " Interes=""" + CStr(Math.Round((intereses + -(capital - (PMT - intereses))), Me.oloParametros.Decimales)) + """"

                    sNormalizar = sNormalizar + " CuotaCorriente=""" + CStr(Math.Round(PMT, Me.oloParametros.Decimales)) + """"


                    ' sPagoCuota is raw attribute text inserted inside the Cuota tag. It must be
                    ' well-formed attributes with a leading space, or LoadXml at the end fails.
                    sNormalizar = sNormalizar + Me.sPagoCuota

                    sNormalizar = sNormalizar + " Saldo=""" + CStr(0) + """"
                    sNormalizar = sNormalizar + " FechaPago=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"

                    sNormalizar = sNormalizar + " DiasMoraC= ""0"""
                    sNormalizar = sNormalizar + " ValorMoraC= ""0"""

                    ' Writes zeroed DiasMora and ValorMora attributes for each collected MORA
                    ' item. Removing "TOTAL" and then the first character turns "ISegTOTAL" into
                    ' "SEG", giving DiasMoraSEG and ValorMoraSEG. Any "TOTAL" inside a SIGLA is
                    ' removed as well.
                    For Each stri As String In scaumuladas

                        Dim stri2 As String = stri.ToUpper.Replace("TOTAL", "")
                        stri2 = stri2.Substring(1, stri2.Length - 1)


                        sNormalizar = sNormalizar + " DiasMora" + stri2 + "= """ + CStr(0) + """"
                        sNormalizar = sNormalizar + " ValorMora" + stri2 + "= """ + CStr(0) + """"

                    Next
                    ' CuotaTotal is the fixed payment plus this installment's charge total
                    ' sPagoDCuota. TotalOtrosCargos repeats that charge total unrounded.
                    sNormalizar = sNormalizar + " CuotaTotal=""" + CStr(Math.Round(PMT + sPagoDCuota, Me.oloParametros.Decimales)) + """"
                    sNormalizar = sNormalizar + " TVenta= ""Propio"""
                    sNormalizar = sNormalizar + " TTitulo= """""

                    sNormalizar = sNormalizar + " TotalOtrosCargos= """ + CStr(sPagoDCuota) + """"

                    sNormalizar = sNormalizar + "/> "

                    ' Forcing capital to 0 ends the While loop after the final installment.
                    capital = 0
                Else
                    sNormalizar = sNormalizar + "<Cuota "
                    sNormalizar = sNormalizar + " Estado=""1"""
                    sNormalizar = sNormalizar + " NoCuota=""" + CStr(iNoCuota) + """"

                    sNormalizar = sNormalizar + " FechaVencimiento=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"

                    ' Same cap as in the final branch: a short payment collects only the remaining
                    ' capital plus its interest. Example: capital 50, intereses 1 and PMT 89 give
                    ' PMT 51, Capital 50 and a balance of 0.
                    If PMT - intereses > capital Then
                        PMT = capital + intereses

                    End If
                    sNormalizar = sNormalizar + " Capital=""" + CStr(Math.Round((PMT - intereses), Me.oloParametros.Decimales)) + """"
                    sNormalizar = sNormalizar + " Interes=""" + CStr(Math.Round(intereses, Me.oloParametros.Decimales)) + """"
                    sNormalizar = sNormalizar + " CuotaCorriente=""" + CStr(Math.Round(PMT, Me.oloParametros.Decimales)) + """"
                    sNormalizar = sNormalizar + Me.sPagoCuota


                    ' The balance is clamped at 0. The comparison uses the rounded value, so a
                    ' tiny negative rounding remainder also shows as 0.
                    If Math.Round(capital - (PMT - intereses), Me.oloParametros.Decimales) < 0 Then
                        sNormalizar = sNormalizar + " Saldo=""" + CStr(0) + """"
                    Else

                        sNormalizar = sNormalizar + " Saldo=""" + CStr(Math.Round(capital - (PMT - intereses), Me.oloParametros.Decimales)) + """"
                    End If


                    sNormalizar = sNormalizar + " FechaPago=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"
                    sNormalizar = sNormalizar + " DiasMoraC= ""0"""
                    sNormalizar = sNormalizar + " ValorMoraC= ""0"""

                    For Each stri In scaumuladas
                        Dim stri2 As String = stri.ToUpper.Replace("TOTAL", "")
                        stri2 = stri2.Substring(1, stri2.Length - 1)


                        sNormalizar = sNormalizar + " DiasMora" + stri2 + "= """ + CStr(0) + """"
                        sNormalizar = sNormalizar + " ValorMora" + stri2 + "= """ + CStr(0) + """"

                    Next

                    sNormalizar = sNormalizar + " CuotaTotal=""" + CStr(Math.Round((PMT + sPagoDCuota), Me.oloParametros.Decimales)) + """"
                    sNormalizar = sNormalizar + " TVenta= ""Propio"""
                    sNormalizar = sNormalizar + " TTitulo= """""

                    sNormalizar = sNormalizar + " TotalOtrosCargos= """ + CStr(sPagoDCuota) + """"


                    sNormalizar = sNormalizar + "/> "
                    ' The subtraction uses the same rounded amortization written in Capital, so
                    ' the running capital matches the displayed balances. Example continuing the
                    ' Pmt figures: 1000 - (89 - 10) = 921, and the next interest rounds to 9.
                    capital = capital - Math.Round((PMT - intereses), Me.oloParametros.Decimales)
                    intereses = Math.Round(capital * (Me.Interes / 100), Me.oloParametros.Decimales)

                End If
                iNoCuota = iNoCuota + 1

            End While

            ' Restores the general charge values, so later users of these fields don't see the
            ' values of the last installment built.
            sPagoCuota = Me.getPagosCuota(-1, -1)
            sPagoDCuota = Me.getDPagosCuota(False, -1, -1)

            sNormalizar = sNormalizar + "</AmortizacionInicial>"

            ' LoadXml parses the accumulated string. If the loop never ran because capital was not
            ' positive, the result is an empty AmortizacionInicial root.
            xdocumento.LoadXml(sNormalizar)

            Return xdocumento
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


#Region " Amortizacion Inicial "

    ''' <summary>
    ''' Builds the schedule from installment 1, or from Cpagadas + 1 using ValorCuotaCorriente when
    ''' bCambiaValorCuota is False, with per-installment charge overrides. Unlike normalizacion it
    ''' has no exception handler, so errors in the product XML, duplicate keys in the charge maps or
    ''' malformed assembled XML reach the caller.
    ''' </summary>
    Public Function getAmortizacionInicialV2() As Xml.XmlDocument

        Dim tieneCargosAdicionales As Boolean
        Dim aplicaNatural As Boolean = False
        Dim cargosPA As Boolean

        Dim lorrinix As New FRNLorrinix(Me.gsIdLorrinix)

        Dim capital As Double = Math.Round(Me.CapitalInicial, oloParametros.Decimales)
        Dim sNormalizar As String
        Dim PMT As Double
        Dim intereses As Double

        Dim nodo As Xml.XmlNode
        Dim nodoFirst As Xml.XmlNode
        Dim nodos As Xml.XmlNodeList
        Dim aplicaImpuestos As Boolean = False

        Dim salimos As Boolean = False
        Dim conrubrosmora As Boolean = False
        Dim eab As Boolean = False
        Dim scaumuladas As List(Of String)
        Dim conceptosCargo As Boolean


        Dim pagoscuota As String
        Dim dpagoscuota As Decimal
        Dim impMorat As Decimal
        Dim dPagoDCuotaAnterior As Double
        Dim iNoCuota As Integer
        Dim ficticios As Decimal = 0
        Dim diferencia As Double
        If bCambiaValorCuota Then
            PMT = Math.Round(Financial.Pmt(Me.Interes / 100, Me.Plazo, Me.CapitalInicial) * (-1), Me.oloParametros.Decimales)
        Else
            PMT = Me.ValorCuotaCorriente
        End If

        Dim interesInicial As Double

        If bCambiaValorCuota Then
            iNoCuota = 1
        Else
            iNoCuota = Me.PRSTMSSALDOS.Cpagadas + 1
        End If

        intereses = Math.Round((Me.CapitalInicial * (Interes / 100)), oloParametros.Decimales)

        interesInicial = intereses

        Dim xdocumento As New Xml.XmlDocument
        Dim xrubros As New Xml.XmlDocument
        Dim xp As New Xml.XmlDocument

        Dim xRetorneTRX As System.Xml.XmlNode
        dPagoDCuotaAnterior = 0

        If Me.XProductoO Is Nothing Then
            xp = lorrinix.empresa_DProductosxFondo(Producto)
        Else
            xp = XProductoO
        End If

        xRetorneTRX = xp.SelectSingleNode("/RESPUESTA/row")
        xrubros.LoadXml(xRetorneTRX.Attributes.ItemOf("PagoCuota").InnerText)
        Dim xConfiguracion As New Xml.XmlDocument


        'No Monta Mora
        Dim esAjustada As Boolean = False
        'No Inlcuye Rubros Adicionales
        tieneCargosAdicionales = False
        conrubrosmora = False
        conrubrosmora = conrubrosmora
        eab = False
        scaumuladas = New List(Of String)
        conceptosCargo = False


        Try
            For Each sofcp As Xml.XmlNode In xrubros.SelectNodes("PGCUOTA/PCUOTA[@REGLA='MORA']")

                If Not sofcp.Attributes.ItemOf("NOMBRE").Value.Trim.ToUpper = "CAPITAL" Then
                    scaumuladas.Add("I" + sofcp.Attributes.ItemOf("SIGLA").Value + "TOTAL")
                End If

            Next
        Catch ex As Exception
        End Try

        'Si viene con pagos Configuración Máxima
        If sPagoCuota Is Nothing Then
            sPagoCuota = Me.getPagosCuota(-1, -1)
            sPagoDCuota = Me.getDPagosCuota(False, -1, -1)
        End If

        diferencia = sPagoDCuota
        impMorat = 0
        dpagoscuota = Me.sPagoDCuota
        sNormalizar = "<AmortizacionInicial>"
        aplicaNatural = Me.tieneIntervaloCargos
        Dim aplicaFactorK As Boolean = False

        cargosPA = Me.tieneFactorK(xrubros)


        While capital > 0
            Dim isMContain As Boolean = False
            ' Charge selection runs in order, and each later rule overrides the earlier ones:
            ' interval charges by installment number, then the capital-dependent call when
            ' cargosPA is True, then the exception call when any item qualifies. So an installment
            ' with an exception uses getPagosCuota(iNoCuota, -1) even when cargosPA is True.
            If aplicaNatural Then
                sPagoCuota = Me.getPagosCuota(iNoCuota, -1)
                sPagoDCuota = Me.getDPagosCuota(False, iNoCuota, -1)
            End If

            ' When tieneFactorK(xrubros) returned True, the current remaining capital is passed
            ' along with the installment number, so the charges can differ from one installment to
            ' the next as capital falls.
            If cargosPA Then
                sPagoCuota = Me.getPagosCuota(iNoCuota, capital)
                sPagoDCuota = Me.getDPagosCuota(False, iNoCuota, capital)
            End If

            ' Checks every PCUOTA item, not only the MORA ones, against aplicaExcepcionCargoCuota
            ' for this installment. One match is enough to set isMContain.
            For Each son As System.Xml.XmlNode In xrubros.SelectNodes("PGCUOTA/PCUOTA")


                If Me.aplicaExcepcionCargoCuota(son.Attributes.ItemOf("NOMBRE").Value.Trim().ToUpper(), iNoCuota) Then
                    isMContain = True
                End If

            Next

            If isMContain Then

                sPagoCuota = Me.getPagosCuota(iNoCuota, -1)
                sPagoDCuota = Me.getDPagosCuota(False, iNoCuota, -1)
            End If


            ' Unlike normalizacion, every installment is recorded, whether or not its charge
            ' changed.
            Me.hmCargosValor.Add(iNoCuota, sPagoDCuota)
            Me.hmCargosString.Add(iNoCuota, sPagoCuota)

            If iNoCuota = Me.Plazo And (capital - (PMT - intereses)) < Me.dTopeAmortiza _
                AndAlso (capital - (PMT - intereses)) > -1 * Me.dTopeAmortiza Then
                sNormalizar = sNormalizar + "<Cuota "

                sNormalizar = sNormalizar + " Estado=""1"""
                sNormalizar = sNormalizar + " NoCuota=""" + CStr(iNoCuota) + """"
                sNormalizar = sNormalizar + " FechaVencimiento=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"


                ' When the remaining capital is below the scheduled amortization, Capital is just
                ' the remaining capital and Interes stays whole. CuotaCorriente still shows the
                ' uncapped PMT, because PMT is not reduced in this method.
                If capital < PMT - intereses Then
                    sNormalizar = sNormalizar + " Capital=""" + CStr(Math.Round(capital, Me.oloParametros.Decimales)) + """"
                Else

                    ' Otherwise the leftover is added to Capital and taken from Interes. Example:
                    ' capital 85, intereses 10 and PMT 89 give an amortization of 79 and a
                    ' leftover of 6, so Capital 85 and Interes 4.
                    sNormalizar = sNormalizar + " Capital=""" + CStr(Math.Round(PMT - intereses + (Math.Abs(capital - (PMT - intereses))), Me.oloParametros.Decimales)) + """"
                End If


                If capital < PMT - intereses Then
                    sNormalizar = sNormalizar + " Interes=""" + CStr(Math.Round(intereses, Me.oloParametros.Decimales)) + """"
                Else
                    sNormalizar = sNormalizar + " Interes=""" + CStr(Math.Round((intereses - (Math.Abs(capital - (PMT - intereses)))), Me.oloParametros.Decimales)) + """"
                End If


                sNormalizar = sNormalizar + " CuotaCorriente=""" + CStr(Math.Round(PMT, Me.oloParametros.Decimales)) + """"


                sNormalizar = sNormalizar + Me.sPagoCuota

                sNormalizar = sNormalizar + " Saldo=""" + CStr(0) + """"
                sNormalizar = sNormalizar + " FechaPago=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"

                sNormalizar = sNormalizar + " DiasMoraC= ""0"""
                sNormalizar = sNormalizar + " ValorMoraC= ""0"""

                For Each stri As String In scaumuladas

                    Dim stri2 As String = stri.ToUpper.Replace("TOTAL", "")
                    stri2 = stri2.Substring(1, stri2.Length - 1)


                    sNormalizar = sNormalizar + " DiasMora" + stri2 + "= """ + CStr(0) + """"
                    sNormalizar = sNormalizar + " ValorMora" + stri2 + "= """ + CStr(0) + """"

                Next
                sNormalizar = sNormalizar + " CuotaTotal=""" + CStr(Math.Round(PMT + sPagoDCuota, Me.oloParametros.Decimales)) + """"
                sNormalizar = sNormalizar + " TVenta= ""Propio"""
                sNormalizar = sNormalizar + " TTitulo= """""

                sNormalizar = sNormalizar + " TotalOtrosCargos= """ + CStr(sPagoDCuota) + """"

                sNormalizar = sNormalizar + "/> "

                capital = 0
            Else
                sNormalizar = sNormalizar + "<Cuota "
                sNormalizar = sNormalizar + " Estado=""1"""
                sNormalizar = sNormalizar + " NoCuota=""" + CStr(iNoCuota) + """"

                sNormalizar = sNormalizar + " FechaVencimiento=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"


                sNormalizar = sNormalizar + " Capital=""" + CStr(Math.Round((PMT - intereses), Me.oloParametros.Decimales)) + """"
                sNormalizar = sNormalizar + " Interes=""" + CStr(Math.Round(intereses, Me.oloParametros.Decimales)) + """"
                sNormalizar = sNormalizar + " CuotaCorriente=""" + CStr(Math.Round(PMT, Me.oloParametros.Decimales)) + """"
                sNormalizar = sNormalizar + Me.sPagoCuota


                ' Without the cap used in normalizacion, capital can drop below zero after the
                ' subtraction on a short last installment. The balance is then shown as 0, and the
                ' While condition ends the loop.
                If Math.Round(capital - (PMT - intereses), Me.oloParametros.Decimales) < 0 Then
                    sNormalizar = sNormalizar + " Saldo=""" + CStr(0) + """"
                Else

                    sNormalizar = sNormalizar + " Saldo=""" + CStr(Math.Round(capital - (PMT - intereses), Me.oloParametros.Decimales)) + """"
                End If


                sNormalizar = sNormalizar + " FechaPago=""" + Me.FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") + """"
                sNormalizar = sNormalizar + " DiasMoraC= ""0"""
                sNormalizar = sNormalizar + " ValorMoraC= ""0"""
                For Each stri In scaumuladas
                    Dim stri2 As String = stri.ToUpper.Replace("TOTAL", "")
                    stri2 = stri2.Substring(1, stri2.Length - 1)


                    sNormalizar = sNormalizar + " DiasMora" + stri2 + "= """ + CStr(0) + """"
                    sNormalizar = sNormalizar + " ValorMora" + stri2 + "= """ + CStr(0) + """"

                Next

                sNormalizar = sNormalizar + " CuotaTotal=""" + CStr(Math.Round((PMT + sPagoDCuota), Me.oloParametros.Decimales)) + """"
                sNormalizar = sNormalizar + " TVenta= ""Propio"""
                sNormalizar = sNormalizar + " TTitulo= """""

                sNormalizar = sNormalizar + " TotalOtrosCargos= """ + CStr(sPagoDCuota) + """"


                sNormalizar = sNormalizar + "/> "
                capital = capital - Math.Round((PMT - intereses), Me.oloParametros.Decimales)
                intereses = Math.Round(capital * (Me.Interes / 100), Me.oloParametros.Decimales)
            End If
            iNoCuota = iNoCuota + 1

            ' An exception charge applies only to its own installment. The general values are
            ' restored so the next installment starts from them unless its own rules replace them.
            If isMContain Then

                sPagoCuota = Me.getPagosCuota(-1, -1)
                sPagoDCuota = Me.getDPagosCuota(False, -1, -1)
            End If
            isMContain = False
        End While


        sPagoCuota = Me.getPagosCuota(-1, -1)
        sPagoDCuota = Me.getDPagosCuota(False, -1, -1)

        sNormalizar = sNormalizar + "</AmortizacionInicial>"

        xdocumento.LoadXml(sNormalizar)


        Return xdocumento


    End Function

    ''' <summary>
    ''' Chooses the schedule builder by IdTipoPrestamo: "PVAR" uses getAmortizacionInicialV3, and
    ''' any other value, including Nothing, uses getAmortizacionInicialV2. The result is kept in
    ''' gxAmortizacionInicial. The function itself has no Return, so it gives back Nothing.
    ''' </summary>
    Public Function crearAmortizacionInicial()

        Select Case Me.IdTipoPrestamo
            Case "PVAR"
                gxAmortizacionInicial = Me.getAmortizacionInicialV3
            Case Else
                gxAmortizacionInicial = Me.getAmortizacionInicialV2
        End Select

    End Function

#End Region


#Region "Propiedades"


    Property IMora As Double
        Set(value As Double)
            gdIMora = value
        End Set
        Get
            Return gdIMora
        End Get
    End Property
    <DataMember()> _
    <XmlAttribute("IdProductoRetoma")> _
    Property IdProductoRetoma() As Long
        Set(ByVal Value As Long)
            Me.glIdProductoRetoma = Value
        End Set
        Get
            Return Me.glIdProductoRetoma
        End Get
    End Property
    <XmlAttribute("FUPago")> _
    <DataMember()> _
    Property FUPago() As Date
        Set(ByVal Value As Date)
            Me.gdFUpago = Value
        End Set
        Get
            Return Me.gdFUpago
        End Get
    End Property
    <XmlAttribute("IdProyectoVenta")> _
    <DataMember()> _
    Property IdProyectoVenta() As String
        Set(ByVal Value As String)
            Me.gdIdProyectoVenta = Value
        End Set
        Get
            Return Me.gdIdProyectoVenta
        End Get
    End Property
    <XmlAttribute("CodCtivoCompra")> _
    <DataMember()> _
    Property CodCtivoCompra() As String
        Set(ByVal Value As String)
            Me.gsCodCtivoCompra = Value
        End Set
        Get
            Return Me.gsCodCtivoCompra
        End Get
    End Property

    <DataMember()> _
    <XmlAttribute("CtivoCompra")> _
    Public Property CtivoCompra() As String
        Set(ByVal Value As String)
            gsCtivoCompra = Value
        End Set
        Get
            Return gsCtivoCompra
        End Get
    End Property

    Property CrearCuenta() As Decimal
        Set(ByVal Value As Decimal)
            Me.gsCrearCuenta = Value
        End Set
        Get
            Return Me.gsCrearCuenta
        End Get
    End Property

#End Region
    <DataMember()> _
    <XmlAttribute("ValorCuotaTotal")> _
    Property ValorCuotaTotal As Decimal
        Set(value As Decimal)
            gdValorCuotaTotal = value
        End Set
        Get
            Return gdValorCuotaTotal
        End Get
    End Property


    ''' <summary>
    ''' With XmlElement on a list, XmlSerializer writes each item as its own PrestamosCargos element
    ''' directly under the loan, with no wrapping element. The setter replaces the list reference
    ''' held in oPrestamosCargos.
    ''' </summary>
    <DataMember()> _
    <XmlElement("PrestamosCargos")> _
    Property PrestamosCargos() As List(Of PrestamosCargos)
        Set(ByVal Value As List(Of PrestamosCargos))
            oPrestamosCargos = Value
        End Set
        Get
            Return oPrestamosCargos
        End Get
    End Property

    <DataMember()> _
    <XmlElement("PrestamosCargosA")> _
    Property PrestamosCargosA() As List(Of PrestamosCargos)
        Set(ByVal Value As List(Of PrestamosCargos))
            lPrestamosCargosA = Value
        End Set
        Get
            Return lPrestamosCargosA
        End Get
    End Property

    <DataMember()> _
    <XmlElement("PRSTMSCC")> _
    Property PRSTMSCC() As List(Of PrstmsCC)
        Set(ByVal Value As List(Of PrstmsCC))
            lPRSTMSCC = Value
        End Set
        Get
            Return lPRSTMSCC
        End Get
    End Property
    <XmlAttribute("ValorCuotaCorriente")> _
    <DataMember()> _
    Property ValorCuotaCorriente() As Decimal
        Get
            Return Me.gdValorCuotaCorriente
        End Get
        Set(ByVal Value As Decimal)
            Me.gdValorCuotaCorriente = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the stored XmlDocument itself, so changes made by the caller affect
    ''' this object's state. The same holds for Adicionales, ADDinamicos and Venta.
    ''' </summary>
    Property Pagos() As System.Xml.XmlDocument
        Get
            Return Me.gxPagos
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            Me.gxPagos = value
        End Set
    End Property

    Property Adicionales() As System.Xml.XmlDocument
        Get
            Return Me.gxAdicionales
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            Me.gxAdicionales = value
        End Set
    End Property

    Property ADDinamicos() As System.Xml.XmlDocument
        Get
            Return Me.gxADDinamicos
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            Me.gxADDinamicos = value
        End Set
    End Property

    Property Venta() As System.Xml.XmlDocument
        Get
            Return Me.gxVenta
        End Get
        Set(ByVal value As System.Xml.XmlDocument)
            Me.gxVenta = value
        End Set
    End Property

    ''' <summary>
    ''' Field initializers, including the XmlDocuments, the lists and the storage obtained from
    ''' Storage, run before this body. Decimales starts at 0, so every amount in the schedules is
    ''' rounded to whole units unless it is changed afterwards. gsIdLorrinix is the value both
    ''' builders pass to FRNLorrinix.
    ''' </summary>
    Public Sub New(ByVal sIDLorrinix As String)
        oloParametros = New PrisaDex.Parametros
        oloParametros.Decimales = 0
        culture()


        gsIdLorrinix = sIDLorrinix

    End Sub

End Class
