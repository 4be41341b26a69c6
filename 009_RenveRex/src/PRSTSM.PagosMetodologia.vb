' Computes late-payment (mora) entries for one installment, one per PCUOTA component in the
' product's PagoCuota configuration, and returns them as a string of ` Name= "value"` pairs.
' Product data, loan concepts and company configuration come from instance caches when those are
' set. Otherwise they are loaded through FRNKatios, using the caller's SqlCommand where one is
' passed. The company's XMLConfigPagos switches override the defaults before the loop. In the
' loop, sFlags decides whether a component is registered, and its REGLA picks either a date-based
' interest amount (MORA) or a percentage from calcularPorcentajeMora (%XDIASMORA). %XDIASMORA
' results whose key already appears in the ByRef sAplSaldos are written there instead of into the
' returned string.
Imports System.Xml
Imports PrisaDex
Imports WE7EncCLV

Partial Public Class PRSTSM



    'parametros


    Private Function aplPagosMetodologia(ByVal isVencido As Boolean, ByVal xXMLConfigPagos As XmlDocument, ByVal dFechaPago As Date, ByVal dFechaPagoReal As Date, ByVal iCuotas As Integer, ByVal dDiasMora As Integer, ByVal sFlags As String, ByVal dValorCapitalCuota As Decimal, ByVal dValorInteresCuota As Decimal, ByRef sAplSaldos As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As String
        ' Every fragment appended to sCadenaAplObligaciones starts with a space, so the fragments
        ' can be concatenated directly into an attribute list. sAplSaldos changes only when a
        ' %XDIASMORA component finds its key in it.
        Dim oKatios As New FRNKatios(gsIdKatios)
        Dim XEmpresaDatos As XmlNode
        Dim XProducto As XmlDocument = New XmlDocument
        Dim cns As New Days360
        Dim XMLAplicacionPagos As XmlDocument

        Dim sCadenaAplObligaciones As String = ""
        Dim sCadenaAplSaldosF As String = ""
        Dim XFlagsO As XmlDocument
        Dim XConceptosP As XmlDocument = New XmlDocument
        ' This text picks the interest methodology below. It is compared trimmed and upper-cased,
        ' and any value other than FINANCIERO or MORAANUAL gets the same formula as LINEAL.
        Dim sConfigCalcFin As String = oKatios.getConfiguracionCalculoFinanciero()
        Dim docEmp As XmlDocument
        Dim sVFlagConfigPagosXEmpresa As String
        Dim XFlagPago As XmlNode
        Dim ValComponente As Decimal
        Dim bMoraVencido As Boolean = True
        Dim bMoraVencidoC As Boolean = False
        Dim bRegistra As Boolean
        Dim aplicaMora As Boolean = True
        Dim moraAgregada As Boolean = False
        ' Written as both DiasMora and ValorMora on every path that skips the calculation, so
        ' those components still report explicit zeros.
        Dim forzarCero As Double = 0
        Dim tasaEA As Double
        Dim ValCDef As Decimal
        Dim ComponenteMetodologia As String



        ' The product XML is reused from XProductoO when set. Otherwise it is fetched with the
        ' caller's command. Its /RESPUESTA/row must carry a PagoCuota attribute holding the
        ' PGCUOTA/PCUOTA list.
        If Me.XProductoO Is Nothing Then

            XProducto = oKatios.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            XProducto = Me.XProductoO
        End If

        XEmpresaDatos = XProducto.SelectSingleNode("/RESPUESTA/row")
        XMLAplicacionPagos = New XmlDocument
        XMLAplicacionPagos.LoadXml(XEmpresaDatos.Attributes("PagoCuota").InnerText)

        ' When sFlags is empty, XFlagsO stays Nothing, no component becomes registered, and each
        ' one gets zeroed DiasMora and ValorMora.
        If sFlags <> "" Then
            XFlagsO = New XmlDocument
            XFlagsO.LoadXml(sFlags)

        End If

        ' Loan concepts are cached as XML text in sConceptosC after the first load, so later calls
        ' parse the string instead of querying again.
        If sConceptosC Is Nothing Then
            XConceptosP = oKatios.get_VConceptosPrestamo(Me.IdPrestamo, oCmdEjecutar)
            sConceptosC = XConceptosP.OuterXml
        Else
            XConceptosP.LoadXml(sConceptosC)
        End If

        docEmp = New XmlDocument
        ' These are the defaults before the company overrides: ARMORA on and CMORAT off unless the
        ' company configuration says otherwise.
        bMoraVencidoC = True
        bMoraVencido = True
        aplicaMora = False
        moraAgregada = False


        If xConfEmpresa Is Nothing Then
            docEmp = oKatios.empresa_Configuracionv2()
        Else
            docEmp = xConfEmpresa
        End If

        ' docEmp is read for its katios node first and then reloaded with the XMLConfigPagos text,
        ' prefixed with an iso-8859-1 declaration, so that CONFIG nodes can be found by CODIGO.
        ' Each VALOR goes through CBool, so it must be a Boolean literal or a number.
        XEmpresaDatos = docEmp.SelectSingleNode("/RESPUESTA/katios")
        If Not XEmpresaDatos.Attributes("XMLConfigPagos") Is Nothing Then
            sVFlagConfigPagosXEmpresa = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(XEmpresaDatos.Attributes("XMLConfigPagos").InnerText)
            docEmp.LoadXml(sVFlagConfigPagosXEmpresa)
            If Not docEmp.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") Is Nothing Then
                bMoraVencidoC = CBool(docEmp.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value)
            End If
            If Not docEmp.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']") Is Nothing Then
                bMoraVencido = CBool(docEmp.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']").Attributes.GetNamedItem("VALOR").Value)
            End If
            If Not docEmp.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']") Is Nothing Then
                aplicaMora = CBool(docEmp.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']").Attributes.GetNamedItem("VALOR").Value)
            End If
        End If

        For Each XFlagPago In XMLAplicacionPagos.SelectNodes("PGCUOTA/PCUOTA")
            bRegistra = False


            ' A component counts as registered only when sFlags has a FLAG with the same NOMBRE
            ' and TIPO='CUOTA'. A missing flag leaves bRegistra False.
            If Not XFlagsO Is Nothing Then
                If Not XFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & XFlagPago.Attributes("NOMBRE").Value & "' and @TIPO='CUOTA']") Is Nothing Then
                    bRegistra = CBool(XFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & XFlagPago.Attributes("NOMBRE").Value & "' and @TIPO='CUOTA']").Attributes("APLICA").Value)
                End If
            End If

            ' The component must be both registered and ACTIVO. A component with no REGLA is
            ' zeroed, and a REGLA other than MORA or %XDIASMORA appends nothing at all.
            If bRegistra = True AndAlso CBool(XFlagPago.Attributes("ACTIVO").Value) Then
                If Not XFlagPago.Attributes("REGLA") Is Nothing Then
                    Select Case XFlagPago.Attributes("REGLA").Value
                        Case "MORA"
                            ' MORA needs a non-empty xXMLConfigPagos, a FLAG for this NOMBRE with
                            ' MORA true, and the date checks below. Failing any of these writes
                            ' zeros.
                            If xXMLConfigPagos.OuterXml <> "" Then
                                If Not xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='" & XFlagPago.Attributes("NOMBRE").Value & "']") Is Nothing Then
                                    If (CBool(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='" & XFlagPago.Attributes("NOMBRE").Value & "']").Attributes.GetNamedItem("MORA").Value) = True) Then
                                        ' Mora is calculated only while the payment date is
                                        ' earlier than FechaInicial plus Cpagadas-1 months. For
                                        ' example, with Cpagadas 3 the limit is two months after
                                        ' FechaInicial.
                                        If dFechaPago < Me.FechaInicial.AddMonths(Me.PRSTMSSALDOS.Cpagadas - 1) Then


                                            ' With ARMORA on, a payment in the same calendar month
                                            ' as FechaInicial plus iCuotas months gets zero mora.
                                            ' The yyyyMM text turned into a number compares year
                                            ' and month only.
                                            If Not (bMoraVencido = True AndAlso CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(Me.FechaInicial.AddMonths(iCuotas), "yyyyMM"))) Then
                                                Dim xConc As XmlNode

                                                xConc = XConceptosP.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & XFlagPago.Attributes("NOMBRE").Value & "' and @SIGLA='" & XFlagPago.Attributes("SIGLA").Value & "']")
                                                ' For an overdue installment, the base is the SC
                                                ' balance of the concept that matches both NOMBRE
                                                ' and SIGLA. Otherwise it is the component's value
                                                ' from calcularCuotaE.
                                                If isVencido = True Then
                                                    If Not xConc Is Nothing Then
                                                        ValComponente = CDec(xConc.Attributes("SC").Value)
                                                    End If
                                                Else
                                                    ValComponente = CDec(calcularCuotaE(XFlagPago.Attributes("NOMBRE").Value, False, -1, -1))
                                                End If

                                                '' metodologia de aplicación para el cálculo del Interés Moratorio
                                                Select Case sConfigCalcFin.Trim().ToUpper()
                                                    Case "LINEAL"
                                                        ' The monthly IMora percent is divided by 30 to get
                                                        ' a daily rate, then multiplied by the days from
                                                        ' dFechaPagoReal to dFechaPago, which is negative if
                                                        ' the real date is later. For example, base 1000,
                                                        ' IMora 2 and 15 days give 10. The DiasMora reported
                                                        ' here counts from FechaUltimoPago instead.
                                                        ValCDef = Math.Round(ValComponente * ((Me.IMora / 100) / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago), loParametros.Decimales)
                                                        sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & DateDiff(DateInterval.Day, Me.PRSTMSSALDOS.FechaUltimoPago, dFechaPago) & """"
                                                    Case "FINANCIERO"
                                                        ' The monthly IMora is compounded to an effective
                                                        ' annual rate, and FV grows the base over days/360
                                                        ' years. For example, IMora 2 gives about 0.26824,
                                                        ' and 30 days returns 1000 × 1.02 − 1000 = 20.
                                                        tasaEA = (((Me.IMora / 100) + 1) ^ 12) - 1
                                                        ' This overwrites the ByVal dDiasMora with a
                                                        ' 360-day-basis count. The new value is also what
                                                        ' any later %XDIASMORA component in this loop passes
                                                        ' to calcularPorcentajeMora.
                                                        dDiasMora = cns.Days360(dFechaPagoReal, dFechaPago)
                                                        ValCDef = Math.Round(FV(tasaEA, dDiasMora / 360, 0, -ValComponente) - ValComponente, oloParametros.Decimales)
                                                        sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & dDiasMora & """"
                                                    Case "MORAANUAL"
                                                        ' This branch uses Interes, not IMora. The effective
                                                        ' annual rate is turned into a daily rate over 365
                                                        ' days, scaled by 1.5 and multiplied by calendar
                                                        ' days. For example, Interes 2, base 1000 and 10
                                                        ' days give about 9.77.
                                                        tasaEA = (((Me.Interes / 100) + 1) ^ 12) - 1
                                                        Dim aMoraDD As Double = ((((1 + tasaEA) ^ (1 / 365)) - 1) * 1.5)
                                                        ValCDef = Math.Round(aMoraDD * ValComponente * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago), oloParametros.Decimales)
                                                        sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago) & """"
                                                    Case Else
                                                        ValCDef = Math.Round(ValComponente * ((Me.IMora / 100) / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago), loParametros.Decimales)
                                                        sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & DateDiff(DateInterval.Day, Me.PRSTMSSALDOS.FechaUltimoPago, dFechaPago) & """"
                                                End Select

                                                ' Only the amount is clamped at zero. The DiasMora
                                                ' already appended keeps its sign.
                                                If ValCDef < 0 Then
                                                    sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & 0 & """"
                                                Else
                                                    sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & ValCDef & """"
                                                End If
                                            Else
                                                sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                                sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                            End If
                                        Else
                                            sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                            sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                        End If

                                    Else
                                        sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                        sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                    End If

                                Else
                                    sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                    sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                End If

                            Else
                                sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                                sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                            End If

                        ' %XDIASMORA gets a percentage from calcularPorcentajeMora using dDiasMora
                        ' and a base amount, rather than a money value.
                        Case "%XDIASMORA"

                            Dim PorcentajeMora As Decimal = 0
                            Dim porcentajeMoraMinimo As Decimal = 0
                            Dim ValorSc As Decimal = 0


                            'INICIO Si es la moratorio
                            If Not XFlagPago.Attributes("COBRO") Is Nothing Then

                                Dim sCobro As String = XFlagPago.Attributes("COBRO").Value

                                Select Case sCobro
                                    Case "K+I"
                                        ValorSc = Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales)
                                        PorcentajeMora = calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales), XFlagPago.Attributes("NOMBRE").Value)
                                    Case "K"
                                        ValorSc = Math.Round(dValorCapitalCuota, loParametros.Decimales)
                                        PorcentajeMora = calcularPorcentajeMora(dDiasMora, Math.Round(dValorCapitalCuota, loParametros.Decimales), XFlagPago.Attributes("NOMBRE").Value)
                                    Case "I"
                                        ValorSc = Math.Round(dValorInteresCuota, loParametros.Decimales)
                                        PorcentajeMora = calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota, loParametros.Decimales), XFlagPago.Attributes("NOMBRE").Value)

                                    Case Else
                                        ValorSc = Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales)
                                        PorcentajeMora = calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales), XFlagPago.Attributes("NOMBRE").Value)
                                End Select


                                ' The %MENORVALORCTOTAL exception cancels the percentage when the
                                ' base is below PORCENTAJE percent of ValorCuotaTotal. For
                                ' example, a total of 500 and PORCENTAJE 10 give a threshold of
                                ' 50, so a base of 40 yields 0. Without PORCENTAJE the threshold
                                ' is 0.
                                If Not XFlagPago.SelectSingleNode("EXCEPCIONES") Is Nothing Then
                                    For Each Xnodo As XmlNode In XFlagPago.SelectNodes("EXCEPCIONES/EXCEPCION")
                                        'VALIDAR QUE LA TIPOLOGIA DE COMPONENTE NO TENGA UN VALOR MINIMO PROTEGIDO
                                        Select Case Xnodo.Attributes("NOMBRE").Value.Trim().ToUpper

                                            Case "%MENORVALORCTOTAL"
                                                If Not Xnodo.Attributes("PORCENTAJE") Is Nothing Then
                                                    porcentajeMoraMinimo = CDec(Xnodo.Attributes("PORCENTAJE").Value)
                                                End If

                                                If ValorSc < (ValorCuotaTotal * (porcentajeMoraMinimo / 100)) Then
                                                    PorcentajeMora = 0
                                                End If

                                        End Select
                                    Next
                                End If

                            Else
                                ' Without COBRO, the base is capital plus interest and no
                                ' exceptions are checked.
                                PorcentajeMora = calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales), XFlagPago.Attributes("NOMBRE").Value)

                            End If
                            'FIN Si es la moratorio

                            Dim nmbrflgp As String = XFlagPago.Attributes("NOMBRE").Value.ToLower.Trim
                            ' The name is lower-cased, trimmed and given an upper-case first
                            ' letter, for example " MORATORIO " becomes "Moratorio". This is the
                            ' key matched against sAplSaldos and written to the output.
                            nmbrflgp = nmbrflgp.First.ToString.ToUpper + nmbrflgp.Substring(1)
                            Dim ComponenteSinAplicar As Boolean = False
                            ' sAplSaldos is a space-separated list of key=value tokens and is
                            ' rebuilt token by token. Each pass reads the caller's original text,
                            ' because sAplSaldos is replaced only after the loop.
                            For Each ComponenteMetodologia In sAplSaldos.Split(" "c)

                                If ComponenteMetodologia.Trim.Split("="c)(0).ToUpper = nmbrflgp.Trim.ToUpper Then

                                    ComponenteMetodologia.Trim.Split("="c)(1) = PorcentajeMora
                                    ' A matching token is rewritten with single quotes around the
                                    ' new percentage. Non-matching tokens are copied unchanged,
                                    ' each followed by a space.
                                    sCadenaAplSaldosF &= ComponenteMetodologia.Trim.Split("="c)(0) & "='" & PorcentajeMora & "' "
                                    ComponenteSinAplicar = True
                                Else
                                    sCadenaAplSaldosF &= ComponenteMetodologia & " "
                                End If

                            Next

                            ' When no token in sAplSaldos has this key, the percentage goes into
                            ' the returned obligations string instead.
                            If Not ComponenteSinAplicar Then
                                sCadenaAplObligaciones &= " " & nmbrflgp & "= """ & PorcentajeMora & """"

                            End If

                            If ComponenteSinAplicar = True Then
                                ' This records that sAplSaldos must be replaced by the rebuilt
                                ' text when the loop ends.
                                moraAgregada = True

                            End If

                    End Select

                Else
                    sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                    sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                End If
            Else
                sCadenaAplObligaciones &= " DiasMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
                sCadenaAplObligaciones &= " ValorMora" & XFlagPago.Attributes("SIGLA").Value & "= """ & forzarCero & """"
            End If

        Next
        ' If no %XDIASMORA component matched, the caller's sAplSaldos is left exactly as it was
        ' passed in.
        If moraAgregada = True Then
            sAplSaldos = sCadenaAplSaldosF
        End If

        ' Returns only the obligation fragments. The string is empty when no component was
        ' processed.
        aplPagosMetodologia = sCadenaAplObligaciones

    End Function


End Class
