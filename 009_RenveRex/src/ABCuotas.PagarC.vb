' Applies a payment amount, or the loan's balance in favor, to the installments of a loan in
' order, and records every balance change as accounting movements. Settings come from the ATRIBUTO
' nodes of xParametros and from the product's payment rules. The installment schedule comes from
' get_OPrestamoPagoTrx, or from xAmortizacionT when it is already loaded. Each installment that
' passes validarReglas and validarPolitica is split into concepts by barrerConceptos. Its capital
' is then taken off SaldoCapital, the movements are added to oPrstm.oDetalle and posted through
' oPrstm.procesar, and the header XML is appended to sEncabezado. The method reads and writes
' state held outside it, including oPrstm, idEncabezado, sEncabezado, xAmortizacionT and
' gdValorPago.
Imports System.Data.SqlClient
Imports System.Math
Imports PrisaDex
Imports ElraZo
Imports System.Globalization
Imports Trace

Partial Public Class ABCuotas : Implements MetodPago

    ''' <summary>
    ''' Uses the loan in oPrstm as input and updates it. dValorPago is the money still to apply; it
    ''' is written back to gdValorPago after each installment and again at the end.
    ''' </summary>
    Private Function pagarC(ByRef xParametros As Xml.XmlDocument, ByVal sTipo As String, ByRef dValorPago As Decimal, ByRef bPagaCuotaCompleta As Boolean, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As Xml.XmlDocument Implements MetodPago.pagarC
        ' FRNKatios gets the current loan so its data queries work on the same loan.
        Dim oFRNKatios As New FRNKatios(oPrstm.IdKatios)
        oFRNKatios.OCPrestamo = oPrstm
        ' Every ATRIBUTO read here must exist, or InnerText throws NullReferenceException. FPG is
        ' converted to a Date using the current culture.
        Dim dFPG As Date = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim _NDOCACT As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Dim _TDOCACT As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        Dim sIUEMP As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim sTDOCIUEMP As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sCORIGEN As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim sUrlStor As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='URLSTOR']").InnerText
        ' POSTPA goes through CBool, so it must hold True/False text or a number.
        Dim bPagoPosPago As Boolean = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText)
        Dim xDoc As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='XDOC']").InnerText
        Dim dFIni As Date = oPrstm.FechaInicial
        Dim oeDetalleSeguro As ADetalle = New ADetalle
        Dim oDetalleCPUNitAporte As ADetalle = New ADetalle
        Dim dValorImpuestoTotal As Decimal = 0
        Dim sDetalleToEncabezado As String = ""
        Dim sMetodoPago As String = ""
        Dim sTipoCpte As String = ""
        Dim aplicapago As Boolean = False
        Dim sNoLibranza As String = ""
        Dim oDocInfo As Xml.XmlDocument
        Dim oReglas As Xml.XmlNode
        Dim sFlag As String
        Dim sFechasPlanPagos As String
        Dim oAmort As Xml.XmlDocument
        Dim dtfechaInicial, dtFechaMenor As Date
        Dim dFechaCorteOriginal As Date
        Dim sDiaCorte As String
        Dim oDetalleTmpMora As ADetalle
        Dim dtFechaAux As Date
        Dim sFechaAux As String
        Dim oDetalleG As ADetalle
        Dim lkeyidiario, lkeyConcepto As Long
        Dim oAmortCP As Xml.XmlDocument
        Dim oAmortsinFaltante, oAmortTmp As Xml.XmlDocument
        Dim dValorPagoTotal As Decimal
        Dim bHayFaltanteI, bInfoCorte As Boolean
        Dim iCpagadas, nCpagadas As Integer

        Dim oDetalleConceptos As ADetalle
        Dim lKeyIDCpte As Long

        Dim oDetalleEnc As ADetalle

        Dim nIdEncabezado As Integer
        Dim dFlpa As Date

        Dim dFechaCuota As Date
        Dim sFechaCorteParcial As String
        Dim dFechaCuotaG As Date
        Dim sFechaAuxTmp As String

        Dim xDocRef As Xml.XmlDocument
        Dim dFI As Date
        Dim sErr As String
        Dim xDatosOficina As Xml.XmlNode
        Dim sFech As String

        Dim N_OBLIGATORIAS As Xml.XmlDocument
        Dim NCUOTA_CORTE_INICIAL As Integer

        Dim lIdiario1 As Long

        Dim sTipoPadre As String

        Dim HONOR As Decimal

        Dim sXmlatributos As String
        Dim flag_aplicapagocapital As Xml.XmlDocument

        Dim dSaldoCapital As Decimal

        Dim oGlobales As Globales

        ' The AEX flag's APLICA attribute must be present and convertible to Boolean; it decides
        ' aplicapago, which is passed to barrerConceptos.
        If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes("APLICA").Value) Then
            aplicapago = True
        End If

        'Se saca consulta base de datos y Politicas ABCuotas
        '   *******************************************
        If oPrstm.XProductoO Is Nothing Then
            ' Product rules are queried only when the loan has none cached in XProductoO.
            flag_aplicapagocapital = oFRNKatios.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            flag_aplicapagocapital = oPrstm.XProductoO
        End If
        '   *******************************************

        Dim xProductosMetodos As Xml.XmlDocument = New Xml.XmlDocument
        ' The row's Pagos attribute holds a second XML document made of Regla elements, and it is
        ' parsed on its own.
        xProductosMetodos.LoadXml(flag_aplicapagocapital.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)

        ' MTAMORA and NOCUOTASAFAVOR must both be present. The Valor text is converted implicitly,
        ' so NOCUOTASAFAVOR must be numeric.
        Dim sMetodologiaMora As String = xProductosMetodos.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value

        Dim iNCuotasSFavor As Integer = xProductosMetodos.DocumentElement.SelectSingleNode("Regla[@ID='NOCUOTASAFAVOR']").Attributes.GetNamedItem("Valor").Value

        Dim bAplicaSFCuota As Boolean = False

        'Se agrego condicion por solo cambio en branches en preAntebellum, dado el transcurso del tiempo luego se debe cambiar despues de 02/2020.
        'Valida si realmente existe la nueva regla y la analiza
        If Not xProductosMetodos.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']") Is Nothing Then
            ' The product's APLICASFCUOTA value is read only if the rule exists. The ASFCUOTA flag
            ' below sets bAplicaSFCuota again in both of its branches.
            bAplicaSFCuota = xProductosMetodos.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']").Attributes.GetNamedItem("Valor").Value
        End If

        Dim decValorM As Decimal = 0
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='LimitePagoTotal']") Is Nothing Then
            ' LimitePagoTotal becomes a tolerance around zero for the remaining balance. With no
            ' node it stays 0, so only an exact zero counts as fully paid.
            decValorM = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='LimitePagoTotal']").InnerText
        End If
        Dim dValorMora As Decimal = -1

        Dim sTCtaversion As String = "VENTAS"
        ' The tipo de cuota version falls back to VENTAS when the configuration returns empty
        ' text; it is passed to validarTipoCuotas.
        If oFRNKatios.getConfiguracionCargueTipoCuota <> "" Then
            sTCtaversion = oFRNKatios.getConfiguracionCargueTipoCuota
        End If


        ' The FLAG nodes are rewrapped in one FLAGS element. For example, two FLAG nodes give
        ' "<FLAGS><FLAG .../><FLAG .../></FLAGS>", which is passed on to the schedule query and to
        ' barrerConceptos.
        sFlag = "<FLAGS>"
        For Each flags As Xml.XmlNode In xParametros.DocumentElement.SelectNodes("ATRIBUTO[@ID='FLAGS']/FLAG")
            sFlag &= flags.OuterXml
        Next
        sFlag &= "</FLAGS>"

        oGlobales = Globales.GetInstance()

        '---agregado para los pagos de capital

        If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) = True Then
            ' When ASFCUOTA applies, the incoming amount is discarded and the loan's SaldoAFavor
            ' is used as the payment, so the caller's dValorPago is overwritten through ByRef.
            we7Trace.GetInstance.escribir(we7Trace.Niveles.Fundamental, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            bAplicaSFCuota = True
            dValorPago = oPrstm.PRSTMSSALDOS.SaldoAFavor
        Else
            bAplicaSFCuota = False
        End If
        ' Set to True before anything is applied; barrerConceptos receives it by reference.
        bPagaCuotaCompleta = True

        ' dFI keeps the starting FechaInicial so the FechaInicial update can record the old value
        ' after the PRE/APAGOFUT adjustments.
        dFI = oPrstm.FechaInicial
        iCpagadas = 0
        ' The paid-installment count is passed to barrerConceptos only while SCActual is nonzero;
        ' otherwise 0 is passed.
        If oPrstm.PRSTMSSALDOS.SCActual <> 0 Then
            iCpagadas = oPrstm.PRSTMSSALDOS.Cpagadas
        End If

        ' -------------------------- INICIO: Recorremos aquellas cuotas a pagar -------------------------- 
        If dValorPago > 0 Then
            ' Barrido de cuotas pago futuro
            Dim bPagoFuturoIP As Boolean = False
            ' The REF text is carried as the reference on every header added below.
            Dim sDiaCorteIP As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
            ' Se valida estado de prestamo INCORPORACION o no, para restarlo hacia atras por la fecha inicial
            If gsMomento.Trim.ToUpper() = "PRE" And gsTipo.Trim.ToUpper() = "APAGOFUT" Then
                ' Marks future-payment mode so the schedule query can treat installments
                ' accordingly.
                bPagoFuturoIP = True
                If Not flag_aplicapagocapital.SelectSingleNode("/RESPUESTA/row").Attributes("Corte") Is Nothing Then
                    ' Corte is optional on the product row; without it, sDiaCorte keeps whatever
                    ' it held.
                    sDiaCorte = flag_aplicapagocapital.SelectSingleNode("/RESPUESTA/row").Attributes("Corte").Value
                End If
                If Not sDiaCorte Is Nothing AndAlso Not sDiaCorte.Trim = "" Then
                    Dim oDTmpe As New ADetalle
                    ' The year and month digits of the payment date are joined with the cut day.
                    ' Corte must be two digits for the yyyyMMdd parse to succeed.
                    Dim sFechaTmpe As String = CLng(Format(dFPG, "yyyyMM"))
                    sFechaTmpe &= sDiaCorte
                    Dim dtCorteAuxe As Date = DateTime.ParseExact(sFechaTmpe, "yyyyMMdd", CultureInfo.InvariantCulture)
                    ' Valida que el dia de pago este en el mes de corte despues de la fecha de pago
                    If DateDiff(DateInterval.Day, dFPG, dtCorteAuxe) < 0 Then
                        ' If this month's cut day falls before the payment day, the first cut on
                        ' or after the payment is in the next month.
                        dtCorteAuxe = dtCorteAuxe.AddMonths(1)
                    End If
                    ' le va restando al mes por la fecha de desembolso
                    Do While (DateDiff(DateInterval.Day, oPrstm.FechaDesembolso, dtCorteAuxe) < 0 Or (oPrstm.FechaDesembolso <= dtCorteAuxe And dtCorteAuxe < oPrstm.FechaDesembolso.AddMonths(1)))
                        dtCorteAuxe = dtCorteAuxe.AddMonths(1)
                    Loop
                    ' The step back leaves the period start that precedes the cut found by the
                    ' loop, and this becomes FechaInicial.
                    dtCorteAuxe = dtCorteAuxe.AddMonths(-1)
                    'Asigno la fecha inicial 
                    oPrstm.FechaInicial = dtCorteAuxe
                Else
                    ' Si no tiene dia de corte no afecta la fecha inicial
                    Dim sFechatmp As String = CLng(Format(dFPG, "yyyyMMdd"))
                    Dim oDtmp As New ADetalle
                    ' Without a cut day, the day of the payment date is used as the cut day, so
                    ' dtCorteAux starts on the payment date itself before being moved back one
                    ' month.
                    sDiaCorte = sFechatmp.Substring(sFechatmp.Length - 2)
                    Dim sFechaTmp2 As String = CLng(Format(dFPG, "yyyyMM"))
                    sFechatmp = sFechaTmp2 & sDiaCorte
                    Dim dtCorteAux As Date = DateTime.ParseExact(sFechatmp, "yyyyMMdd", CultureInfo.InvariantCulture)
                    If DateDiff(DateInterval.Day, dFPG, dtCorteAux) < 0 Then dtCorteAux = dtCorteAux.AddMonths(1)
                    dtCorteAux = dtCorteAux.AddMonths(-1)

                End If
            End If

            'Cuando paga por otros productos no es necesario este barrido de cuotas a pago futuro por fecha inicial debido que ya hay una normalizacion de cuotas a pagar por parte de amortizacion
            ' Recorro las cuotas
            Dim xAmort As Xml.XmlDocument = New Xml.XmlDocument

            'En caso de reliquidacion la tabla amortambiotemporal ya estara con datos por consiguiente no se debe consultar el spm_GenerarTablaAmortizacion, lo cual hace la funcion oFRNKatios.PrestamoPagarTrx  
            If xAmortizacionT Is Nothing Then
                ' The schedule is stored in xAmortizacionT so a re-settlement reuses it; it is
                ' cleared after each paid installment.
                xAmort = oFRNKatios.get_OPrestamoPagoTrx(_TDOCACT, _NDOCACT, sUrlStor, xDoc, xParametros.OuterXml, oCmdEjecutar, lError, Nothing, sFlag, bPagoFuturoIP)
                xAmortizacionT = xAmort
            Else
                xAmort = xAmortizacionT
            End If
            ' With no installments under CUOTAAPAGAR, nothing is applied and updEstadoTRX is not
            ' called.
            If xAmort.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then ' POL ABC no actualizar estado ni saldos
                ' Prepares the installments and their concept nodes before the loop reads them.
                validarTipoCuotas(xAmort, lsTipo, lsMetodo, sTCtaversion) 'OBTIENE CUOTAS A PAGAR COMPLETAS Y ARMA NODO DE CONCEPTOS
                lkeyidiario = lIdiario
                oAmortTmp = New Xml.XmlDocument
                ' nCpagadas counts up from the stored value and is written back to Cpagadas after
                ' each paid installment.
                nCpagadas = oPrstm.PRSTMSSALDOS.Cpagadas

                'Llevara el total de saldo a favor que se va generar por pagar capital de cuotas a futuro
                Dim dValorSaldoFavorT As Decimal = 0

                'inicializamos la variable pasa poder pagar la excepción cuando pagar la seguridad social
                bPagaCuotaCompleta = True
                ' Installments are handled in document order, so earlier ones get the money first.
                For Each oCuota As Xml.XmlNode In xAmort.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
                    ' Reset for each installment; it is read after barrerConceptos to choose which
                    ' amount goes on the header.
                    bInteresesMoraIncompletos = False
                    oPrstm.oDetalle = New ADetalle
                    Dim bHayCorte As Boolean = False
                    Dim sDiaCortePrecan As String = ""
                    Dim oDetalleTemporal As New ADetalle
                    Dim bCambioFechaInicial As Boolean = False
                    ' The Estado attribute must be numeric; state 5 skips the capital block below.
                    Dim iEstadoCuota As Integer = CInt(oCuota.Attributes.GetNamedItem("Estado").Value)

                    sMetodologiaMoraTemporal = sMetodologiaMora 'Obtengo la mora de la cuota y la guardo en sMetodologiaMoraTemporal

                    'Agregado el ultimo parametro True para validar que es un pago de tipo pendiente
                    'para el momento de validar politicas
                    If validarReglas(oCuota, bAplicaSFCuota, bPagoPosPago, dValorPago, sTipo, oCmdEjecutar) AndAlso dValorPago > 0 AndAlso validarPolitica(gsMomento, gsTipo, xParametros, oCmdEjecutar, bAplicaSFCuota, True, oCuota) Then
                        ' Keeps the amount as it stood before barrerConceptos, for the header when
                        ' mora interest is left incomplete.
                        Dim valorPagoTemporal As Decimal = dValorPago

                        ' ---------------------------------------------------------------
                        ' INICIO LIQUIDACION DE LA CUOTA
                        oPrstm.PIncorporacion = ((dValorPago / oPrstm.ValorCuotaTotal) * 100)
                        Dim oCPTemp As New Xml.XmlDocument
                        ' The returned CONCEPTOS document feeds the SC sum below and is sent to
                        ' procesar with the header.
                        oCPTemp = barrerConceptos(bAplicaSFCuota, iCpagadas, bPagaCuotaCompleta, oCuota, dValorPago, oCmdEjecutar, False, aplicapago, xParametros, lIdiario, oDetalleCPUNitAporte, dValorImpuestoTotal, sMetodologiaMora, bAplicaSFCuota, sFlag)

                        'Las cuotas futuras no generan capital
                        If Not iEstadoCuota = 5 Then
                            'Obtengo capital de que  voy pagar
                            Dim decCapitalCuota As Decimal
                            ' Capital comes from the installment's Capital attribute, parsed as
                            ' Decimal.
                            decCapitalCuota = CDec(oCuota.Attributes.GetNamedItem("Capital").Value)
                            nCpagadas += 1
                            oPrstm.oDetalle.addValor("CPagadas", "DB", 1, "", 1, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                            'validamos si el valor de saldo capital a pagar es mayor al saldo que posee el crédito y lo almacentamos en una variable para ser aplicado a cuota saldo a favor
                            If oPrstm.PRSTMSSALDOS.SaldoCapital - decCapitalCuota < 0 Then
                                dValorSaldoFavorT = (decCapitalCuota - oPrstm.PRSTMSSALDOS.SaldoCapital)

                                decCapitalCuota = oPrstm.PRSTMSSALDOS.SaldoCapital
                            End If

                            oPrstm.oDetalle.addValor("SaldoCapital", "CR", decCapitalCuota, "", decCapitalCuota, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            oPrstm.PRSTMSSALDOS.SaldoCapital -= decCapitalCuota

                            If dValorSaldoFavorT > 0 Then
                                ' The excess capital is posted as a balance-in-favor receivable
                                ' through GenCXPCXC on the current detail.
                                oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorSaldoFavorT, lIdiario, idEncabezado, sDiaCorteIP, oPrstm.PRSTMSSALDOS.Cpagadas, False, True, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                            End If
                        End If


                        Dim dSCAP As Decimal = 0
                        ' The new current balance is the sum of SCAK, SCAI and the SC of every
                        ' concept other than K and I. For example, SCAK 50, SCAI 20 and one
                        ' concept with SC 10 give 80.
                        dSCAP = (oPrstm.PRSTMSSALDOS.SCAK + oPrstm.PRSTMSSALDOS.SCAI)

                        For Each conceptos As Xml.XmlNode In oCPTemp.SelectNodes("CONCEPTOS/CONCEPTO[@SIGLA != 'K' and @SIGLA != 'I']")
                            dSCAP += conceptos.Attributes("SC").Value
                        Next

                        lkeyidiario = lIdiario
                        Dim sTipoCtivo As String = oFRNKatios.get_CtivoFondo("5001", oCmdEjecutar, lError)
                        ' get_CtivoFondo returns two numbers joined by a dash. The first part goes
                        ' to lCUnaux and the second to lCAporteaux, and both must be numeric for
                        ' the Long conversion.
                        Dim lCUnaux As Long = sTipoCtivo.Split("-")(0)
                        Dim lCAporteaux As Long = sTipoCtivo.Split("-")(1)
                        Dim keyinsert As Long
                        bPago = True

                        ' idEncabezado numbers headers across the whole run. nIdEncabezado keeps
                        ' this installment's number, so the checks for 1 below act only when this
                        ' installment opened the first header.
                        idEncabezado += 1
                        nIdEncabezado = idEncabezado

                        If bInteresesMoraIncompletos Then
                            ' When mora interest was left incomplete, the header total uses the
                            ' amount from before barrerConceptos; otherwise it uses dValorPago as
                            ' barrerConceptos left it. Both add the accumulated taxes.
                            oPrstm.oDetalle.addEValor(idEncabezado, "5001", valorPagoTemporal, valorPagoTemporal + dValorImpuestoTotal + dValorImpuestoParcial, oCuota.Attributes.GetNamedItem("NoCuota").Value, sDiaCorteIP, lkeyidiario, oPrstm.IdPrestamo, lCAporteaux, lCUnaux)
                            ' The tax total grows only once it is already positive.
                            If dValorImpuestoTotal > 0 Then
                                dValorImpuestoTotal = dValorImpuestoTotal + valorPagoTemporal   'IMPUESTO CONSUMO
                            End If
                        Else
                            oPrstm.oDetalle.addEValor(idEncabezado, "5001", valorPagoTemporal, dValorPago + dValorImpuestoTotal + dValorImpuestoParcial, oCuota.Attributes.GetNamedItem("NoCuota").Value, sDiaCorteIP, lkeyidiario, oPrstm.IdPrestamo, lCAporteaux, lCUnaux) 'IMPUESTO CONSUMO
                            If dValorImpuestoTotal > 0 Then
                                dValorImpuestoTotal = dValorImpuestoTotal + dValorPago   'IMPUESTO CONSUMO
                            End If
                        End If


                        'Ajuste fecha inicial en pago
                        If gsMomento.Trim.ToUpper() = "PRE" And gsTipo.Trim.ToUpper() = "APAGOFUT" Then
                            If Not flag_aplicapagocapital.SelectSingleNode("/RESPUESTA/row").Attributes("Corte") Is Nothing Then
                                sDiaCorte = flag_aplicapagocapital.SelectSingleNode("/RESPUESTA/row").Attributes("Corte").Value
                            Else
                                sDiaCorte = ""
                            End If
                            ' FechaVencimiento must parse as a date in the current culture.
                            dFechaCuota = CDate(oCuota.Attributes.GetNamedItem("FechaVencimiento").Value)
                            If Not sDiaCorte.Trim = "" Then
                                bCambioFechaInicial = True
                                sFechaCorteParcial = CLng(Format(dFPG, "yyyyMM"))
                                sFechaCorteParcial &= sDiaCorte
                                ' Repeats the period-start calculation done before the loop, now
                                ' for each paid installment, and records it as an accounting
                                ' change.
                                Dim dtCorteAuxe As Date = DateTime.ParseExact(sFechaCorteParcial, "yyyyMMdd", CultureInfo.InvariantCulture)
                                ' Valida que el dia de pago este en el mes de corte despues de la fecha de pago
                                If DateDiff(DateInterval.Day, dFPG, dtCorteAuxe) < 0 Then
                                    dtCorteAuxe = dtCorteAuxe.AddMonths(1)
                                End If
                                ' le va restando al mes por la fecha de desembolso
                                Do While (DateDiff(DateInterval.Day, oPrstm.FechaDesembolso, dtCorteAuxe) < 0 Or (oPrstm.FechaDesembolso <= dtCorteAuxe And dtCorteAuxe < oPrstm.FechaDesembolso.AddMonths(1)))
                                    dtCorteAuxe = dtCorteAuxe.AddMonths(1)
                                Loop
                                dtCorteAuxe = dtCorteAuxe.AddMonths(-1)
                                ' Asigno la fecha inicial 
                                oPrstm.FechaInicial = dtCorteAuxe
                                ' Genero tx de que no paga interes corriente como lo genero amortizreduc
                                sTipoCtivo = oFRNKatios.get_CtivoFondo("5008", oCmdEjecutar, lError)
                                lCUnaux = sTipoCtivo.Split("-")(0)
                                lCAporteaux = sTipoCtivo.Split("-")(1)
                                idEncabezado += 1
                                ' A zero-value header is added to the temporary detail, not to
                                ' oPrstm.oDetalle, so it is posted only after the main posting of
                                ' this installment.
                                oDetalleTemporal.addEValor(idEncabezado, "5008", "0", CDec("0"), oCuota.Attributes.GetNamedItem("NoCuota").Value, sDiaCorteIP, lkeyidiario, oPrstm.IdPrestamo, lCAporteaux, lCUnaux)
                                oPrstm.FechaInicial = dtCorteAuxe
                                ' Records FechaInicial with dFI as the previous value, so each
                                ' installment reports the change from the starting date, not from
                                ' the last adjustment.
                                oDetalleTemporal.addValor("FechaInicial", "ACTUALIZACION", oPrstm.FechaInicial, dFI, 0, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                sEncabezado &= oDetalleTemporal.getXMLEncabezadoContabilidad().DocumentElement.OuterXml
                            Else
                                bCambioFechaInicial = True
                                ' Without a cut day, the period start is the latest anniversary of
                                ' the due day on or before the payment. Example: due day 25, paid
                                ' day 10 three months later. Three months forward gives day 25 of
                                ' the payment month, which is after day 10, so going back one
                                ' gives day 25 of the prior month. Paid on day 28 instead, the
                                ' count becomes 4 and the result is day 25 of the payment month.
                                Dim iMesesCuota As Integer = CInt(DateDiff(DateInterval.Month, dFechaCuota, dFPG))
                                Dim dtCorteAuxc As Date = dFechaCuota.Date.AddMonths(iMesesCuota)
                                If DateDiff(DateInterval.Day, dFPG, dtCorteAuxc) < 0 Then iMesesCuota += 1
                                dtCorteAuxc = dFechaCuota.Date.AddMonths(iMesesCuota - 1)
                                oPrstm.FechaInicial = dtCorteAuxc
                                sTipoCtivo = oFRNKatios.get_CtivoFondo("5008", oCmdEjecutar, lError)
                                lCUnaux = sTipoCtivo.Split("-")(0)
                                lCAporteaux = sTipoCtivo.Split("-")(1)
                                idEncabezado += 1
                                oDetalleTemporal.addEValor(idEncabezado, "5008", "0", CDec("0"), oCuota.Attributes.GetNamedItem("NoCuota").Value, sDiaCorteIP, lkeyidiario, oPrstm.IdPrestamo, lCAporteaux, lCUnaux)
                                oPrstm.FechaInicial = dtCorteAuxc
                                oDetalleTemporal.addValor("FechaInicial", "ACTUALIZACION", oPrstm.FechaInicial, dFI, 0, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                sEncabezado &= oDetalleTemporal.getXMLEncabezadoContabilidad().DocumentElement.OuterXml
                            End If
                        End If

                        ' A positive balance is always recorded; a zero balance is recorded only
                        ' on the first header of the run.
                        If dSCAP > 0 Then
                            oPrstm.oDetalle.addValor("SCActual", "ACTUALIZACION", dSCAP, oPrstm.PRSTMSSALDOS.SCActual, dSCAP, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        Else
                            If nIdEncabezado = 1 Then
                                oPrstm.oDetalle.addValor("SCActual", "ACTUALIZACION", dSCAP, oPrstm.PRSTMSSALDOS.SCActual, dSCAP, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            End If
                        End If

                        'Actualizar el saldo corriente con el valor del capital cuota
                        oPrstm.PRSTMSSALDOS.SCActual = dSCAP
                        oPrstm.PRSTMSSALDOS.Cpagadas = nCpagadas

                        If nIdEncabezado = 1 Then
                            ' The last payment date is recorded once, on the first header of the
                            ' run.
                            oPrstm.oDetalle.addValor("FechaUltimoPago", "ACTUALIZACION", dFPG, oPrstm.PRSTMSSALDOS.FechaUltimoPago, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            oPrstm.PRSTMSSALDOS.FechaUltimoPago = dFPG
                        End If


                        'INCLUSION DE HONORARIOS
                        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText = "0" AndAlso Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']") Is Nothing _
                            AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim <> "0" AndAlso nIdEncabezado = 1 Then
                            oPrstm.oDetalle.addValor("HONORARIOS", "DB", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, "", xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='HONORARIOS']").InnerText.Trim, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                        End If


                        'Realizar cambio de estado a terminado
                        If oPrstm.PRSTMSSALDOS.IMTOTAL <= 0 AndAlso
                        ((oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK) >= -decValorM) And
                            ((oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK) <= decValorM) Then
                            oPrstm.oDetalle.addValor("IdEstado", "Actualizacion", "TERMINADO", oPrstm.IdEstado, "0", oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            oPrstm.IdEstado = "TERMINADO"

                            ' Money left after closing becomes balance in favor, except when the
                            ' payment came from balance in favor itself. Zeroing dValorPago also
                            ' makes later installments fail the dValorPago > 0 check.
                            If dValorPago > 0 AndAlso Not bAplicaSFCuota Then
                                oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorPago, lIdiario, idEncabezado, sDiaCorteIP, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, True, False), oCmdEjecutar, lError, oPrstm.oDetalle, False, False)
                                dValorPago = 0
                            End If
                        End If

                        sDetalleToEncabezado = sMetodoPago & " " & "CUOTA " & oCuota.Attributes.GetNamedItem("NoCuota").Value & oPrstm.Nombre

                        ' Posts this installment, with its concepts sent alongside the header.
                        oPrstm.procesar("5001", lkeyidiario, oCmdEjecutar, lError, True, True, oCPTemp.OuterXml, "", Nothing, False) 'PARA PROTEGER EL SCD ENVIAMOS LOS CONCEPTOS JUNTO CON EL ENCABEZADO

                        ' Clears the cached schedule so a later run queries it again.
                        xAmortizacionT = Nothing

                        ' When barrerConceptos left update entries in the contribution detail, the
                        ' current header XML is saved first. Then the contribution detail becomes
                        ' oPrstm.oDetalle and is posted under its own header, and the rest of this
                        ' installment works on it.
                        If Not oDetalleCPUNitAporte.isEmpty("ACTUALIZACION") Then 'Aporte
                            Dim sTipoCtivo1 As String = oFRNKatios.get_CtivoFondo("5015", oCmdEjecutar, lError)
                            Dim lCUPagoMinimoaux1 As Long = sTipoCtivo1.Split("-")(0)
                            Dim lCAporteaux1 As Long = sTipoCtivo1.Split("-")(1)
                            sEncabezado &= oPrstm.oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
                            oPrstm.oDetalle = New ADetalle
                            oPrstm.oDetalle = oDetalleCPUNitAporte
                            idEncabezado += 1
                            oPrstm.oDetalle.addEValor(idEncabezado, "5015", dValorImpuestoTotal, dValorPago, oCuota.Attributes.GetNamedItem("NoCuota").Value, "RELIQUIDACION", lIdiario, oPrstm.IdPrestamo, lCAporteaux1, lCUPagoMinimoaux1)
                            oPrstm.procesar("5015", lIdiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                        End If


                        'Se realiza cambio de estado a terminado-pago de excepción
                        Dim sCFB As String = oFRNKatios.get_CtivoFondo("5019", oCmdEjecutar, lError)

                        'Las cuotas del credito se pueden pagar de forma asincrona
                        If oPrstm.PRSTMSSALDOS.IMTOTAL <= 0 AndAlso (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK) <= decValorM AndAlso (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK) > 0 AndAlso sCFB.Split("-")(1) <> "" Then
                            we7Trace.GetInstance.escribir(we7Trace.Niveles.Fundamental, "Libranza " & oPrstm.Ctivo, "Inicia trx condonacion saldos menores")
                            Dim dValor As Double = 0
                            Dim oDetallepto As New ADetalle
                            ' The current detail is set aside so the write-off posts on its own
                            ' and the original is put back afterwards.
                            oDetallepto = oPrstm.oDetalle
                            oPrstm.oDetalle = New ADetalle
                            Dim lCFB As Long = sCFB.Split("-")(0) : Dim lCuFB As Long = sCFB.Split("-")(1)
                            idEncabezado += 1

                            ' Example: SaldoCapital 300 and SCAK 200 give a write-off of 500 added
                            ' to KPAGADO, and SCActual drops by 200.
                            dValor = (oPrstm.PRSTMSSALDOS.SaldoCapital + oPrstm.PRSTMSSALDOS.SCAK)
                            oPrstm.PRSTMSSALDOS.KPAGADO += (dValor)

                            ' SCActual and SCAK are both adjusted before SCAK is zeroed, because
                            ' both use its current value.
                            oPrstm.oDetalle.addValor("SCActual", "ACTUALIZACION", oPrstm.PRSTMSSALDOS.SCActual - oPrstm.PRSTMSSALDOS.SCAK, oPrstm.PRSTMSSALDOS.SCActual, oPrstm.PRSTMSSALDOS.SCActual - oPrstm.PRSTMSSALDOS.SCAK, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "") ' PAGA SCACT
                            oPrstm.PRSTMSSALDOS.SCActual = oPrstm.PRSTMSSALDOS.SCActual - oPrstm.PRSTMSSALDOS.SCAK

                            oPrstm.oDetalle.addValor("SCAK", "CR", (oPrstm.PRSTMSSALDOS.SCAK), "", (oPrstm.PRSTMSSALDOS.SCAK), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                            oPrstm.oDetalle.addValor("KPAGADO", "DB", (dValor), "", (dValor), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

                            If oPrstm.PRSTMSSALDOS.SaldoCapital > 0 Then
                                oPrstm.oDetalle.addValor("SaldoCapital", "CR", oPrstm.PRSTMSSALDOS.SaldoCapital, "", oPrstm.PRSTMSSALDOS.SaldoCapital, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                oPrstm.PRSTMSSALDOS.SaldoCapital = 0
                            End If
                            oPrstm.PRSTMSSALDOS.SCAK = 0

                            oPrstm.oDetalle.addEValor(idEncabezado, "5019", dValor, dValor, oCuota.Attributes.GetNamedItem("NoCuota").Value, "CONDONACION SALDOS MENORES", lIdiario, oPrstm.IdPrestamo, lCuFB, lCFB)
                            oPrstm.procesar("5019", lIdiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                            oPrstm.oDetalle = New ADetalle
                            oPrstm.oDetalle = oDetallepto

                            we7Trace.GetInstance.escribir(we7Trace.Niveles.Fundamental, "Libranza " & oPrstm.Ctivo, "Termina trx condonacion saldos menores")
                        End If

                        ' The remaining amount is published after each installment, so it stays
                        ' current even if a later step fails.
                        gdValorPago = dValorPago
                        ' ----------------------INICIO: Generar Flow Contable por cuota pagada ---------------------------
                        sEncabezado &= oPrstm.oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
                        oPrstm.oDetalle.clear()
                        ' ----------------------FIN: Generar Flow Contable por cuota pagada ---------------------------

                        'COMO SE LE ACTUALIZO LA FECHA INICIAL SE ACTUALIZA DESPUES DE LA CONTABILIZACION PRINCIPAL
                        If bCambioFechaInicial Then
                            ' ----------------------INICIO: Generar Flow Contable por cortes ---------------------------
                            oPrstm.oDetalle = oDetalleTemporal
                            ' Posts the FechaInicial change and its zero-value header after the
                            ' main posting, with the same key and concepts.
                            oPrstm.procesar("5001", lkeyidiario, oCmdEjecutar, lError, True, True, oCPTemp.OuterXml, "", Nothing, False)
                            ' ----------------------FIN: Generar Flow Contable por cortes ---------------------------
                        End If

                    End If
                Next

                'Hace el cambio de estado de la libranza, cuando paga por otros productos
                oFRNKatios.updEstadoTRX(oCmdEjecutar, oPrstm.IdKatios, oPrstm.IdPrestamo, lError, sErr)
            End If

        End If

        ' Runs even when nothing was applied, so gdValorPago always ends up holding the final
        ' remaining amount.
        gdValorPago = dValorPago
    End Function
End Class
