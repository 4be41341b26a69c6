' Builds one cuota as an XML string: a Cuota element whose attributes carry amounts paid per
' concept, balances, due and payment dates, mora figures and sale data, followed by the Diario
' entries that touch that cuota. The function first gathers its inputs: the concept list of the
' product, the flags, holidays, a summary from prestamo_getTRXCuotaResumenTrxV2 and the journal
' XML. It then walks each Diario whose TIPOTRX is not 'RV', in document order, and carries running
' balances from one Diario to the next. The ByRef arguments dSaldoAfavor, sUltimoPago,
' dUSaldoAFavor and sUReferencia are both read and written, so values left by one call become
' inputs of the next whenever a caller passes the same variables again. With Option Strict Off,
' attribute text is converted to Boolean and Decimal implicitly throughout.
Option Strict Off

Imports System.Data.SqlClient
Imports System.Xml

Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

    ''' <summary>
    ''' Returns the Cuota element as text. iNoCuota selects the PrstmsEnc nodes, whose cuota
    ''' attribute may be spelled CUOTA or Cuota, and the matching amortization row. With bExtracto
    ''' the capital-balance subtraction is narrower and liquidation XML is added to each Diario.
    ''' Only the flag reading, each Diario pass and one date comparison are wrapped in Try blocks.
    ''' Failures elsewhere propagate to the caller, for example a missing PagoCuota attribute,
    ''' DHABILES text that is not a Boolean, or an empty concept name.
    ''' </summary>
    Public Function prestamo_getTRXCuotaTrxV2(ByVal iNoCuota As Integer, ByVal sPrestamo As String, ByVal oCmdEjecutar As SqlCommand, _
                                         ByVal xCuotasVenta As XmlDocument, ByVal sFlags As String, _
                                         ByVal xAmortizacionInicial As XmlDocument, ByRef dSaldoAfavor As Decimal, ByRef sUltimoPago As String, ByRef dUSaldoAFavor As Decimal, ByRef sUReferencia As String, Optional bExtracto As Boolean = False) As String

        Dim dDiasMoraTotal As Decimal
        Dim dFechaAProyectar As DateTime
        Dim dFAuxConFestivo As DateTime
        Dim sLlaveCapital As String
        Dim DFestivo As DateTime

        Dim bFDH As Boolean
        Dim bAplicaMadurada As Boolean
        Dim bMoraCapital As Boolean
        Dim bDiarioDH As Boolean

        Dim tpSCapital As String
        Dim sTipoCuota As String
        Dim sCapitalMemo As String
        Dim sSaldoCapital As String
        Dim sSaldoCapitalNoVigente As String
        Dim sExtraInfo As String
        Dim sTrx As String

        Dim dTotalValorCuota As Decimal
        Dim xCVender As XmlNode
        Dim PgCuota As XmlNode
        Dim xFN As XmlDocument

        ' TrxKtios serves every lookup in this function: product data, holidays, the journal XML
        ' when no cached copy exists, and liquidation data per Diario.
        Dim TrxKtios As New FRNLorrinix(gsIdLorrinix)
        Dim xTrxCompleta As XmlDocument = New XmlDocument
        Dim sTotalEstatica As String = String.Empty
        ' Running SaldoAFavor balance. It is kept as Double while the Diarios are processed and is
        ' written back to dSaldoAfavor as Decimal before the Diario children are appended.
        Dim dSaldoAFActual As Double = Convert.ToDouble(dSaldoAfavor)
        Dim dValMoraNoCorriente As Double = 0
        Dim dValorPagado As Double = 0

        Dim xResumen As XmlDocument = New XmlDocument
        Dim xLiquidacion As XmlDocument = New XmlDocument
        ' The summary supplies the starting balance per concept from its Resumen/Cuota attributes.
        ' The ByRef variables are passed by reference, so whatever that call writes into them is
        ' what the main loop reads.
        xResumen = prestamo_getTRXCuotaResumenTrxV2(iNoCuota, sPrestamo, oCmdEjecutar, xCuotasVenta, sFlags, xAmortizacionInicial, dSaldoAfavor, sUltimoPago, dUSaldoAFavor, sUReferencia, bExtracto)

        Dim xDPGCuotas As XmlDocument = New XmlDocument
        Dim xProductoDet As XmlDocument = New XmlDocument
        ' oDSaldos holds the balance per concept key, starting from the summary and replaced after
        ' each processed Diario. oDPagos holds what this cuota received per concept key.
        Dim oDSaldos As New Dictionary(Of String, Decimal)
        Dim oDPagos As New Dictionary(Of String, Decimal)

        ' The product XML is cached in XProductoO. When it is already set, it is reused with no
        ' new query and Me.Producto is not consulted.
        If XProductoO Is Nothing Then
            xProductoDet = TrxKtios.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
            XProductoO = xProductoDet
        Else
            xProductoDet = XProductoO
        End If

        ' Only the first /RESPUESTA/row is used. Its PagoCuota attribute must hold the
        ' PGCUOTA/PCUOTA concept list as XML text. If the row or the attribute is missing, the
        ' call fails here, outside any Try.
        PgCuota = xProductoDet.SelectSingleNode("/RESPUESTA/row")
        xDPGCuotas.LoadXml(PgCuota.Attributes("PagoCuota").InnerText)

        xFN = New XmlDocument
        ' xAPLPago is optional. Without it, xFN stays an empty document, PAGOS is not found and
        ' bFDH stays False.
        If Not PgCuota.Attributes("xAPLPago") Is Nothing Then
            xFN.LoadXml(PgCuota.Attributes("xAPLPago").InnerText)
        End If

        bFDH = False
        If Not xFN Is Nothing Then
            If Not xFN.SelectSingleNode("PAGOS") Is Nothing AndAlso Not xFN.SelectSingleNode("PAGOS").Attributes("DHABILES") Is Nothing Then
                ' The DHABILES text is converted implicitly to Boolean, so it must read True or
                ' False. Any other text throws here and is not caught.
                bFDH = xFN.SelectSingleNode("PAGOS").Attributes("DHABILES").Value
            End If
        End If

        ' The holiday list is loaded only when due dates must move to business days. It is read
        ' again in the date-shift loop after the Diarios are processed.
        If bFDH Then
            oFestivos = TrxKtios.get_Festivos()
        End If

        ' Builds the starting balance per concept. The key is 'd' + NOMBRE + '-' + SIGLA. The
        ' summary attribute read is NOMBRE lowercased, with 'total' removed and the first letter
        ' raised. For example, NOMBRE 'CAPITALTOTAL' with SIGLA 'K' gives key 'dCAPITALTOTAL-K'
        ' and reads Resumen/Cuota/@Capital. A NOMBRE that is empty after the removal makes First
        ' throw, and a repeated NOMBRE and SIGLA pair makes Add throw. Neither is caught.
        For Each xPCuota As XmlNode In xDPGCuotas.SelectNodes("PGCUOTA/PCUOTA")
            tpSCapital = xPCuota.Attributes("NOMBRE").Value.ToLower().Trim()
            tpSCapital = tpSCapital.Replace("total", "")
            Dim MyChar As Char = tpSCapital.First
            tpSCapital = MyChar.ToString.ToUpper + tpSCapital.Substring(1)
            oDSaldos.Add("d" & xPCuota.Attributes("NOMBRE").Value & "-" & xPCuota.Attributes("SIGLA").Value, CDec(xResumen.SelectSingleNode("Resumen/Cuota").Attributes(tpSCapital).Value))
        Next

        ' oDPagos uses the same keys, each starting at zero. Later code splits a key on '-',
        ' taking part 0 as the name and part 1 as the SIGLA. That split gives the right parts only
        ' while NOMBRE itself has no hyphen.
        For Each xPCuota As XmlNode In xDPGCuotas.SelectNodes("PGCUOTA/PCUOTA")
            oDPagos.Add("d" & xPCuota.Attributes("NOMBRE").Value & "-" & xPCuota.Attributes("SIGLA").Value, Decimal.Zero)
        Next

        Dim xFlags As XmlDocument = New XmlDocument
        bAplicaMadurada = False
        bMoraCapital = False

        Dim oMoras As New Dictionary(Of String, Boolean)
        Dim oTotalMora As New Dictionary(Of String, Decimal)

        ' Flags are read inside a Try with an empty Catch. Malformed sFlags, APLICA or MORA text
        ' that is not a Boolean, or a duplicate oMoras key stops flag reading at that point.
        ' Whatever was set so far is kept, over the defaults of False and no mora concepts.
        Try
            xFlags.LoadXml(sFlags)
            If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']") Is Nothing Then
                bAplicaMadurada = xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']").Attributes("APLICA").Value
            End If
            If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='CAPITAL' and @TIPO='CUOTA']") Is Nothing Then
                bMoraCapital = xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='CAPITAL' and @TIPO='CUOTA']").Attributes("MORA").Value
            End If

            ' Registers mora concepts. A CUOTA flag qualifies when it is not CAPITAL and its
            ' NOMBRE matches a PCUOTA with REGLA='MORA'. For each, the key 'I' + SIGLA + 'TOTAL'
            ' is the NombreCuenta of that concept's mora Detalle in the Diarios, so SIGLA 'X'
            ' gives 'IXTOTAL'. The value says whether that mora is reported, and a flag without
            ' MORA registers it as False.
            For Each xPFI As XmlNode In xFlags.SelectNodes("FLAGS/FLAG[@TIPO='CUOTA']")
                If Not xPFI.Attributes("NOMBRE").Value = "CAPITAL" Then
                    If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" + xPFI.Attributes("NOMBRE").Value + "' and @REGLA='MORA']") Is Nothing Then
                        PgCuota = xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" + xPFI.Attributes("NOMBRE").Value + "' and @REGLA='MORA']")
                        If Not xPFI.Attributes("MORA") Is Nothing Then
                            oMoras.Add("I" + PgCuota.Attributes("SIGLA").Value + "TOTAL", xPFI.Attributes("MORA").Value)
                        Else
                            oMoras.Add("I" + PgCuota.Attributes("SIGLA").Value + "TOTAL", False)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        ' dCapitalInicial is the amount due for the cuota. It is reduced by each Diario's payment
        ' at the end of that Diario's pass, so ValorSaldoP reflects what was still due when each
        ' Diario was applied.
        Dim dCapitalInicial As Double = 0

        ' Regular cuotas, where iNoCuota is below Plazo and not 0, take CuotaTotal from the
        ' matching amortization row, which must exist. Cuota 0 and any number at or above Plazo
        ' instead sum calcularCuotaE over each FLG child of MADURADAS that has APLICA True, and
        ' stay at 0 when MADURADAS is off. With Plazo 12, cuota 5 reads row 5 and cuota 12 takes
        ' the sum.
        If iNoCuota < Plazo And iNoCuota <> 0 Then
            dCapitalInicial = Convert.ToDouble(Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem("CuotaTotal").Value), oloParametros.Decimales))
        Else
            If bAplicaMadurada Then
                For Each PgCuota In xFlags.SelectNodes("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']/FLG")
                    If PgCuota.Attributes("APLICA").Value Then
                        dCapitalInicial = dCapitalInicial + calcularCuotaE(PgCuota.Attributes("NOMBRE").Value, False, -1, -1)
                    End If
                Next
            End If
        End If

        Dim dValMoraTotal As Decimal = 0
        Dim bCorriente As Boolean = True
        Dim dValorCuota As Decimal = 0
        Dim dDMoraCorriente As Decimal = 0
        Dim dNoCorriente As Decimal = 0
        Dim dCorriente As Decimal = 0
        Dim dTotalNoCorriente As Decimal = 0
        Dim dTotalCorriente As Decimal = 0
        Dim listaNoCap As New List(Of String)

        ' A journal already held in gxTrxCuotaT is used as is. The DiasMora attributes appended
        ' further down are written into that same document object, so they remain on it after this
        ' call.
        If Not gxTrxCuotaT Is Nothing Then
            xTrxCompleta = gxTrxCuotaT
        Else
            xTrxCompleta = TrxKtios.prestamo_getTRXCuotaTrx(iNoCuota, sPrestamo, oCmdEjecutar, bExtracto, False)
        End If

        Dim nCuota As Integer = 1
        ' dCapitalInicialK starts from the loan's initial capital or balance. Every SaldoCapital
        ' Credito of cuotas 0 through iNoCuota is subtracted from it, each rounded to
        ' oloParametros.Decimales. A start of 1000 with credits of 100 on cuotas 1 and 2 gives 800
        ' for iNoCuota 2. The result becomes SaldoCapital and Saldo, and it feeds the
        ' InteresInicial and Interes formulas.
        Dim dCapitalInicialK As Decimal = getCapitalInicialOSaldoInicial(xTrxCompleta)
        For nCuota = 0 To iNoCuota
            ' In extract mode the filter is narrower. TIPOTRX is compared after normalize-space,
            ' PrstmsEnc nodes with IdTrx 5014 or 5015 are left out, and Diarios whose Memo starts
            ' with 'RV' are skipped. In XPath a != test on a missing attribute is false, so
            ' wherever such a test appears, a Diario without TIPOTRX or a PrstmsEnc without IdTrx
            ' is never selected.
            If bExtracto Then
                For Each Lxtrd As XmlNode In xTrxCompleta.SelectNodes("RESPUESTA/Diario[normalize-space(@TIPOTRX)!='RV']/PrstmsEnc[@CUOTA='" & nCuota & "' and @IdTrx!='5014' and @IdTrx!='5015']/Detalle[@NombreCuenta='SaldoCapital']")
                    ' The ParentNode.ParentNode of a Detalle is its Diario, so Memo is read from
                    ' the Diario. A Diario without Memo throws here, outside any Try.
                    If Not Lxtrd.ParentNode.ParentNode.Attributes("Memo").Value.StartsWith("RV") Then
                        dCapitalInicialK = dCapitalInicialK - Math.Round(CDec(Lxtrd.Attributes("Credito").Value), oloParametros.Decimales)
                    End If
                Next
            Else
                For Each Lxtrd As XmlNode In xTrxCompleta.SelectNodes("RESPUESTA/Diario[@TIPOTRX!='RV']/PrstmsEnc[@CUOTA='" & nCuota & "']/Detalle[@NombreCuenta='SaldoCapital']")
                    dCapitalInicialK = dCapitalInicialK - Math.Round(CDec(Lxtrd.Attributes("Credito").Value), oloParametros.Decimales)
                Next
            End If
        Next

        ' Main pass, once per Diario in document order. Per-Diario sums are reset at the top.
        ' dTotalCorriente and dTotalNoCorriente add up after the Try, so a pass that throws
        ' partway still contributes whatever it had summed before the exception.
        For Each Lxtrd As XmlNode In xTrxCompleta.SelectNodes("RESPUESTA/Diario[@TIPOTRX!='RV']")
            dTotalValorCuota = 0
            dNoCorriente = 0
            dCorriente = 0

            oTotalMora.Clear()
            Try
                ' The first two loops only compute dTotalValorCuota, for the check against
                ' dUSaldoAFavor below. Each selection appears twice, once per spelling, because
                ' XPath attribute names are case-sensitive and a Diario may use CUOTA or Cuota.
                ' PrstmsEnc nodes with IdTrx 5014, 5015, 5003 or 5016 are excluded.
                For Each Lxtd As XmlNode In Lxtrd.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "' and @IdTrx!='5014' and @IdTrx!='5015' and @IdTrx!='5003' and @IdTrx!='5016']/Detalle")
                    ' dFAuxConFestivo ends as the FechaEfectiva of the last Diario that holds a
                    ' Detalle in this CUOTA selection, and it becomes FechaPago. If no such Diario
                    ' exists, it keeps DateTime's default value.
                    dFAuxConFestivo = CDate(Lxtrd.Attributes.GetNamedItem("FechaEfectiva").Value)
                    ' A paid Detalle is matched to a concept through its NombreCuenta. 'PAGADO' is
                    ' removed and the rest is compared, ignoring case, with the SIGLA part of each
                    ' oDPagos key. For example, 'KPagado' becomes 'K' and matches
                    ' 'dCAPITALTOTAL-K'. Unmatched Detalles add nothing.
                    If Lxtd.Attributes("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                        sCapitalMemo = Lxtd.Attributes("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                        sSaldoCapital = ""
                        For Each sSaldoCapitalNoVigente In oDPagos.Keys
                            If sSaldoCapitalNoVigente.Split("-"c)(1).Trim.ToUpper = sCapitalMemo.Trim.ToUpper Then
                                sSaldoCapital = sSaldoCapitalNoVigente
                                Exit For
                            End If
                        Next
                        ' Sign rule, repeated in later loops. A Detalle whose PrstmsEnc REFERENCIA
                        ' is 'ABONOACAPITAL' (upper case, spaces removed) adds nothing. With any
                        ' other REFERENCIA, an Impuesto present and not '0' makes the Debito count
                        ' negative. Without a REFERENCIA, the Debito is always added. For example,
                        ' Debito 30 with Impuesto '19' subtracts 30.
                        If sSaldoCapital <> "" Then
                            If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing Then
                                If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" Then
                                    'se reversa el iva
                                    If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                        dTotalValorCuota = dTotalValorCuota - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    Else
                                        dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    End If
                                End If
                            Else
                                dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                            End If
                        End If
                    End If
                Next

                For Each Lxtd As XmlNode In Lxtrd.SelectNodes("PrstmsEnc[@Cuota='" & iNoCuota & "' and @IdTrx!='5014' and @IdTrx!='5015' and @IdTrx!='5003' and @IdTrx!='5016' ]/Detalle")
                    If Lxtd.Attributes("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                        sCapitalMemo = Lxtd.Attributes("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                        sSaldoCapital = ""
                        For Each sSaldoCapitalNoVigente In oDPagos.Keys
                            If sSaldoCapitalNoVigente.Split("-"c)(1).Trim.ToUpper = sCapitalMemo.Trim.ToUpper Then
                                sSaldoCapital = sSaldoCapitalNoVigente
                                Exit For
                            End If
                        Next
                        If sSaldoCapital <> "" Then
                            If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing Then
                                If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" Then
                                    'se reversa el iva
                                    If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                        dTotalValorCuota = dTotalValorCuota - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    Else
                                        dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    End If
                                End If
                            Else
                                dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                            End If
                        End If
                    End If
                Next

                bDiarioDH = False

                ' bDiarioDH marks a Diario dated on the last known payment date whose Dato2 is
                ' 'SALDOAFAVORA'. Such a Diario is left out of the sums, the mora attributes and
                ' the running balances. These CDate calls sit outside the inner Try, so an
                ' sUltimoPago that cannot be parsed ends this Diario's pass through the outer
                ' Catch.
                If sUltimoPago <> "" Then
                    If CDate(sUltimoPago) = CDate(Lxtrd.Attributes.GetNamedItem("FechaEfectiva").Value) AndAlso Lxtrd.Attributes.GetNamedItem("Dato2").Value = "SALDOAFAVORA" Then
                        bDiarioDH = True
                    End If

                    Try
                        ' This Diario repeats the last payment when it has the same date, its
                        ' Dato2 equals sUReferencia, and its paid total equals dUSaldoAFavor. In
                        ' that case that amount is taken off the running balance. A failed
                        ' conversion here is swallowed and the Diario is still processed.
                        If CDate(sUltimoPago) = CDate(Lxtrd.Attributes.GetNamedItem("FechaEfectiva").Value) AndAlso Lxtrd.Attributes.GetNamedItem("Dato2").Value = sUReferencia AndAlso dUSaldoAFavor = dTotalValorCuota Then
                            dSaldoAFActual = dSaldoAFActual - dUSaldoAFavor
                        End If
                    Catch ex As Exception

                    End Try
                End If

                ' From here, each paid Detalle is split into CORRIENTE and non-CORRIENTE parts by
                ' the CORRIENTE attribute of its concept. A concept whose CORRIENTE is True
                ' follows the sign rule into dCorriente. A concept with CORRIENTE False or
                ' missing, or a SIGLA absent from the concept list, always adds its Debito to
                ' dNoCorriente.
                If Not bDiarioDH Then

                    sExtraInfo = ""
                    ' dTotalValorCuota is reset so it now holds this Diario's paid total under the
                    ' sign rule, which becomes dValorPagado.
                    dTotalValorCuota = 0
                    For Each Lxtd As XmlNode In Lxtrd.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "' and @IdTrx!='5014' and @IdTrx!='5015' and @IdTrx!='5003' and @IdTrx!='5016']/Detalle")
                        If Lxtd.Attributes("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                            sCapitalMemo = Lxtd.Attributes("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                            sSaldoCapital = ""
                            For Each sSaldoCapitalNoVigente In oDPagos.Keys
                                If sSaldoCapitalNoVigente.Split("-"c)(1).Trim.ToUpper = sCapitalMemo.Trim.ToUpper Then
                                    sSaldoCapital = sSaldoCapitalNoVigente
                                    Exit For
                                End If
                            Next
                            If sSaldoCapital <> "" Then
                                ' Turns the key into an attribute name. 'dCAPITALTOTAL-K' gives
                                ' 'CAPITALTOTAL', then 'capital', then 'Capital'. 'dINTERESES-I'
                                ' becomes 'Intereses' and is then renamed 'Interes'. The same
                                ' derivation recurs in each loop below and when the Cuota
                                ' attributes are written.
                                tpSCapital = sSaldoCapital.Split("-"c)(0)
                                tpSCapital = tpSCapital.Substring(1, sSaldoCapital.Split("-"c)(0).Length - 1).ToLower.Trim
                                tpSCapital = tpSCapital.Replace("total", "")
                                Dim MyChar As Char = tpSCapital.First
                                tpSCapital = MyChar.ToString.ToUpper + tpSCapital.Substring(1)
                                If tpSCapital.ToUpper.Trim = "INTERESES" Then
                                    tpSCapital = "Interes"
                                End If

                                sExtraInfo = sExtraInfo & " " & tpSCapital & "=""" & CStr(Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)) & """"

                                If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']") Is Nothing Then
                                    If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE") Is Nothing Then
                                        If xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE").Value Then
                                            If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing Then
                                                If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" Then
                                                    If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                                        dCorriente = dCorriente - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                                    Else
                                                        dCorriente = dCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                                    End If
                                                End If
                                            Else
                                                dCorriente = dCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                            End If
                                        Else
                                            dNoCorriente = dNoCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                        End If
                                    Else
                                        dNoCorriente = dNoCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    End If
                                Else
                                    dNoCorriente = dNoCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                End If

                                ' oDPagos accumulates what this cuota received per concept. In
                                ' this CUOTA loop the sign rule applies only when REFERENCIA and
                                ' the Diario's Memo are both present. A Detalle with
                                ' ABONOACAPITAL, a Memo starting with 'RV' or a TIPOTRX of 'RV'
                                ' adds nothing. A missing REFERENCIA or Memo means the Debito is
                                ' added.
                                If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing AndAlso Not Lxtd.ParentNode Is Nothing AndAlso Not Lxtd.ParentNode.ParentNode Is Nothing AndAlso Not Lxtd.ParentNode.ParentNode.Attributes("Memo") Is Nothing Then
                                    If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" And Not Lxtd.ParentNode.ParentNode.Attributes("Memo").Value.StartsWith("RV") And Not Lxtd.ParentNode.ParentNode.Attributes("TIPOTRX").Value.Trim = "RV" Then
                                        If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                            oDPagos(sSaldoCapital) -= Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                        Else
                                            oDPagos(sSaldoCapital) += Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                        End If
                                    End If
                                Else
                                    oDPagos(sSaldoCapital) += Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                End If

                                If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing Then
                                    If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" Then
                                        If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                            dTotalValorCuota = dTotalValorCuota - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                        Else
                                            dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                        End If
                                    End If
                                Else
                                    dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                End If
                            End If
                        End If
                    Next

                    ' Same split for PrstmsEnc nodes spelled Cuota. Here oDPagos follows the plain
                    ' sign rule, without the Memo and TIPOTRX checks.
                    For Each Lxtd As XmlNode In Lxtrd.SelectNodes("PrstmsEnc[@Cuota='" & iNoCuota & "' and @IdTrx!='5014' and @IdTrx!='5015' and @IdTrx!='5003' and @IdTrx!='5016']/Detalle")
                        If Lxtd.Attributes("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                            sCapitalMemo = Lxtd.Attributes("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                            sSaldoCapital = ""
                            For Each sSaldoCapitalNoVigente In oDPagos.Keys
                                If sSaldoCapitalNoVigente.Split("-"c)(1).Trim.ToUpper = sCapitalMemo.Trim.ToUpper Then
                                    sSaldoCapital = sSaldoCapitalNoVigente
                                    Exit For
                                End If
                            Next

                            tpSCapital = sSaldoCapital.Split("-"c)(0)
                            tpSCapital = tpSCapital.Substring(1, sSaldoCapital.Split("-"c)(0).Length - 1).ToLower.Trim
                            tpSCapital = tpSCapital.Replace("total", "")
                            Dim MyChar As Char = tpSCapital.First
                            tpSCapital = MyChar.ToString.ToUpper + tpSCapital.Substring(1)
                            If tpSCapital.ToUpper.Trim = "INTERESES" Then
                                tpSCapital = "Interes"
                            End If

                            sExtraInfo = sExtraInfo & " " & tpSCapital & "=""" & CStr(Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)) & """"

                            If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']") Is Nothing Then
                                If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE") Is Nothing Then
                                    If xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE").Value Then
                                        If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing Then
                                            If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" Then
                                                If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                                    dCorriente = dCorriente - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                                Else
                                                    dCorriente = dCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                                End If
                                            End If
                                        Else
                                            dCorriente = dCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                        End If
                                    Else
                                        dNoCorriente = dNoCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    End If
                                Else
                                    dNoCorriente = dNoCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                End If
                            Else
                                dNoCorriente = dNoCorriente + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                            End If

                            If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing Then
                                If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" Then
                                    If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                        oDPagos(sSaldoCapital) -= Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    Else
                                        oDPagos(sSaldoCapital) += Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    End If
                                End If
                            Else
                                oDPagos(sSaldoCapital) += Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                            End If

                            If Not Lxtd.ParentNode.Attributes("REFERENCIA") Is Nothing Then
                                If Not Lxtd.ParentNode.Attributes("REFERENCIA").Value.ToUpper.Trim.Replace(" ", "") = "ABONOACAPITAL" Then
                                    If Not Lxtd.Attributes("Impuesto") Is Nothing AndAlso Not Lxtd.Attributes("Impuesto").Value = "0" Then
                                        dTotalValorCuota = dTotalValorCuota - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    Else
                                        dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                                    End If
                                End If
                            Else
                                dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                            End If
                        End If
                    Next

                    ' dValorPagado is this Diario's paid total as a Double. It lowers
                    ' dCapitalInicial after the mora section.
                    dValorPagado = Convert.ToDouble(Math.Round(dTotalValorCuota, oloParametros.Decimales))

                    ' sUltimoPago and sUReferencia are rewritten for each Diario that is not
                    ' skipped, so the caller gets back the date and Dato2 of the last one
                    ' processed.
                    dFechaAProyectar = CDate(Lxtrd.Attributes.GetNamedItem("FechaEfectiva").Value)
                    sUltimoPago = Lxtrd.Attributes.GetNamedItem("FechaEfectiva").Value
                    sUReferencia = Lxtrd.Attributes.GetNamedItem("Dato2").Value
                    ' A Diario dated after the nominal due date, FechaInicial plus iNoCuota
                    ' months, counts as late. DFestivo holds that due date. Day counts are
                    ' DateDiff in days from it to the Diario's date, so a payment 10 days after
                    ' the due date gives 10.
                    If Me.FechaInicial.AddMonths(iNoCuota) < dFechaAProyectar Then
                        DFestivo = Me.FechaInicial.AddMonths(iNoCuota)

                        ' Capital mora is read only when the CAPITAL flag has MORA True. A
                        ' positive IMTOTAL Valor sets dValMoraNoCorriente, which later decides
                        ' whether ValorMoraTotal is reported. It is never reset per Diario, so one
                        ' positive value from any late Diario is enough.
                        If bMoraCapital Then
                            If Not Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']") Is Nothing Then
                                If Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales) > 0 Then
                                    dValMoraNoCorriente = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales)
                                End If
                            End If
                            If Not Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='BUsura']") Is Nothing Then
                                dDMoraCorriente = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='BUsura']").Attributes("Valor").Value), oloParametros.Decimales)
                            End If
                            If Not Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='BUsura']") Is Nothing Then
                                dDMoraCorriente = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='BUsura']").Attributes("Valor").Value), oloParametros.Decimales)
                            End If

                            ' For the Cuota spelling, the day count is also stored as a DiasMoraC
                            ' attribute on the PrstmsEnc node, so it travels into the output with
                            ' that node's OuterXml. Appending an attribute with the same name
                            ' replaces the old one, so a cached journal does not collect
                            ' duplicates.
                            If Not Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']") Is Nothing Then
                                If Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales) > 0 Then
                                    dValMoraNoCorriente = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales)
                                    Dim xDD As XmlAttribute = xTrxCompleta.CreateAttribute("DiasMoraC")
                                    xDD.Value = CStr(DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar))
                                    Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']").Attributes.Append(xDD)
                                End If
                            End If
                            If bDiarioDH = False Then
                                sTotalEstatica += " DiasMoraC= """ & CStr(DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar)) & """"
                                sTotalEstatica += " ValorMoraC= """ & CStr(dValMoraNoCorriente) & """"
                            End If
                        Else
                            If bDiarioDH = False Then
                                sTotalEstatica += " DiasMoraC= ""0"""
                                sTotalEstatica += " ValorMoraC= ""0"""
                            End If
                        End If

                        ' For each reported mora concept, the Detalle named by its key gives the
                        ' amount. The suffix comes from the key: 'IXTOTAL' loses 'TOTAL' and its
                        ' first letter, leaving 'X'. When the amount is positive, it is added to
                        ' oTotalMora and the PrstmsEnc node gets a DiasMoraX attribute with the
                        ' day count. Both spellings are checked, and a Diario holding both adds
                        ' the same key twice.
                        For Each oLlave As String In oMoras.Keys
                            If oMoras(oLlave) Then
                                'Recorrer las moras y agregarles los valores
                                If Not Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']") Is Nothing Then
                                    Dim sDM As String = oLlave.ToUpper.Replace("TOTAL", "")
                                    sDM = sDM.Substring(1, sDM.Length - 1)

                                    If Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']").Attributes("Valor").Value), oloParametros.Decimales) > 0 Then
                                        Dim dMoraTotal As Decimal = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']").Attributes("Valor").Value), oloParametros.Decimales)
                                        oTotalMora.Add(oLlave, dMoraTotal)
                                        Dim xDD As XmlAttribute = xTrxCompleta.CreateAttribute("DiasMora" + sDM)
                                        xDD.Value = CStr(DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar))
                                        Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']").Attributes.Append(xDD)

                                        If bDiarioDH = False Then
                                            sTotalEstatica += " DiasMora" + sDM + "= """ & CStr(DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar)) & """"
                                            sTotalEstatica += " ValorMora" + sDM + "= """ & CStr(dMoraTotal) & """"
                                        End If
                                    Else
                                        If bDiarioDH = False Then
                                            sTotalEstatica += " DiasMora" + sDM + "= """ & CStr(0) & """"
                                            sTotalEstatica += " ValorMora" + sDM + "= """ & CStr(0) & """"
                                        End If
                                    End If
                                End If

                                If Not Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']") Is Nothing Then
                                    Dim sDM As String = oLlave.ToUpper.Replace("TOTAL", "")
                                    sDM = sDM.Substring(1, sDM.Length - 1)
                                    If Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']").Attributes("Valor").Value), oloParametros.Decimales) > 0 Then
                                        Dim dMoraTotal As Decimal = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']").Attributes("Valor").Value), oloParametros.Decimales)
                                        oTotalMora.Add(oLlave, dMoraTotal)
                                        Dim xDD As XmlAttribute = xTrxCompleta.CreateAttribute("DiasMora" + sDM)
                                        xDD.Value = CStr(DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar))
                                        Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']").Attributes.Append(xDD)
                                        If bDiarioDH = False Then
                                            sTotalEstatica += " DiasMora" + sDM + "= """ & CStr(DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar)) & """"
                                            sTotalEstatica += " ValorMora" + sDM + "= """ & CStr(dMoraTotal) & """"
                                        End If
                                    Else
                                        If bDiarioDH = False Then
                                            sTotalEstatica += " DiasMora" + sDM + "= """ & CStr(0) & """"
                                            sTotalEstatica += " ValorMora" + sDM + "= """ & CStr(0) & """"
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' On-time Diarios still set DFestivo, and nothing is added to their
                        ' PrstmsEnc nodes. An IMTOTAL Detail on such a Diario therefore yields a
                        ' day count of zero or less for dDiasMoraTotal below.
                        DFestivo = Me.FechaInicial.AddMonths(iNoCuota)
                        If bDiarioDH = False Then
                            sTotalEstatica += " DiasMoraC= ""0"""
                            sTotalEstatica += " ValorMoraC= ""0"""
                            For Each oLlave As String In oMoras.Keys
                                If oMoras(oLlave) Then
                                    'Recorrer las moras y agregarles los valores
                                    If Not Lxtrd.Attributes.GetNamedItem(oLlave) Is Nothing Then
                                        Dim sDM As String = oLlave.ToUpper.Replace("TOTAL", "")
                                        sDM = sDM.Substring(1, sDM.Length - 1)

                                        sTotalEstatica += " DiasMora" + sDM + "= """ & CStr(0) & """"
                                        sTotalEstatica += " ValorMora" + sDM + "= """ & CStr(0) & """"
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' Balances per concept after this Diario: each paid concept's balance from
                    ' oDSaldos minus its Debito, without the sign rule. In the CUOTA loop, a
                    ' concept absent from oDSaldos starts from zero and goes negative by the
                    ' Debito. Non-CORRIENTE concepts also add their new balance to
                    ' dSaldoOtrosConceptos.
                    If bDiarioDH = False Then
                        Dim dSaldoOtrosConceptos As Decimal = 0
                        dTotalValorCuota = 0
                        sExtraInfo = ""

                        Dim oSaldosEstaticos As New Dictionary(Of String, Decimal)

                        For Each Lxtd As XmlNode In Lxtrd.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "' and @IdTrx!='5014' and @IdTrx!='5015' and @IdTrx!='5003' and @IdTrx!='5016']/Detalle")
                            If Lxtd.Attributes("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                                sCapitalMemo = Lxtd.Attributes("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                                sSaldoCapital = ""
                                For Each sSaldoCapitalNoVigente In oDPagos.Keys
                                    If sSaldoCapitalNoVigente.Split("-"c)(1).Trim.ToUpper = sCapitalMemo.Trim.ToUpper Then
                                        sSaldoCapital = sSaldoCapitalNoVigente
                                        Exit For
                                    End If
                                Next

                                tpSCapital = sSaldoCapital.Split("-"c)(0)
                                tpSCapital = tpSCapital.Substring(1, sSaldoCapital.Split("-"c)(0).Length - 1).ToLower.Trim
                                tpSCapital = tpSCapital.Replace("total", "")
                                Dim MyChar As Char = tpSCapital.First
                                tpSCapital = MyChar.ToString.ToUpper + tpSCapital.Substring(1)
                                If tpSCapital.ToUpper.Trim = "INTERESES" Then
                                    tpSCapital = "Interes"
                                End If
                                If oDSaldos.ContainsKey(sSaldoCapital) Then
                                    oSaldosEstaticos.Add(sSaldoCapital, oDSaldos(sSaldoCapital) - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales))
                                Else
                                    oSaldosEstaticos.Add(sSaldoCapital, -Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales))
                                End If

                                sExtraInfo = sExtraInfo & " ValorSaldo" & sSaldoCapital.Split("-"c)(1).Trim.ToUpper & "=""" & CStr(oSaldosEstaticos(sSaldoCapital)) & """"

                                If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']") Is Nothing Then
                                    If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE") Is Nothing Then
                                        If Not CBool(xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE").Value) Then
                                            dSaldoOtrosConceptos = dSaldoOtrosConceptos + oSaldosEstaticos(sSaldoCapital)
                                        End If
                                    End If
                                End If

                                dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                            End If
                        Next

                        For Each Lxtd As XmlNode In Lxtrd.SelectNodes("PrstmsEnc[@Cuota='" & iNoCuota & "' and @IdTrx!='5014' and @IdTrx!='5015' and @IdTrx!='5003' and @IdTrx!='5016']/Detalle")
                            If Lxtd.Attributes("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                                sCapitalMemo = Lxtd.Attributes("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                                sSaldoCapital = ""
                                For Each sSaldoCapitalNoVigente In oDPagos.Keys
                                    If sSaldoCapitalNoVigente.Split("-"c)(1).Trim.ToUpper = sCapitalMemo.Trim.ToUpper Then
                                        sSaldoCapital = sSaldoCapitalNoVigente
                                        Exit For
                                    End If
                                Next

                                tpSCapital = sSaldoCapital.Split("-"c)(0)
                                tpSCapital = tpSCapital.Substring(1, sSaldoCapital.Split("-"c)(0).Length - 1).ToLower.Trim
                                tpSCapital = tpSCapital.Replace("total", "")
                                Dim MyChar As Char = tpSCapital.First
                                tpSCapital = MyChar.ToString.ToUpper + tpSCapital.Substring(1)
                                If tpSCapital.ToUpper.Trim = "INTERESES" Then
                                    tpSCapital = "Interes"
                                End If
                                oSaldosEstaticos.Add(sSaldoCapital, oDSaldos(sSaldoCapital) - Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales))

                                sExtraInfo = sExtraInfo & " ValorSaldo" & sSaldoCapital.Split("-"c)(1).Trim.ToUpper & "=""" & CStr(oSaldosEstaticos(sSaldoCapital)) & """"

                                If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']") Is Nothing Then
                                    If Not xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE") Is Nothing Then
                                        If Not CBool(xDPGCuotas.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & sSaldoCapital.Split("-"c)(1) & "']").Attributes("CORRIENTE").Value) Then
                                            dSaldoOtrosConceptos = dSaldoOtrosConceptos + oSaldosEstaticos(sSaldoCapital)
                                        End If
                                    End If
                                End If

                                dTotalValorCuota = dTotalValorCuota + Math.Round(CDec(Lxtd.Attributes("Debito").Value), oloParametros.Decimales)
                            End If
                        Next

                        ' When the Diario paid anything, oDSaldos is replaced by the new balances,
                        ' and the next Diario subtracts from them. A capital balance of 500 paid
                        ' 100 here becomes 400, and a later Diario paying 50 leaves 350. Concepts
                        ' not paid in this Diario are dropped from oDSaldos at this point.
                        If oSaldosEstaticos.Keys.Count > 0 Then
                            oDSaldos.Clear()
                        End If
                        For Each sLlave As String In oSaldosEstaticos.Keys
                            oDSaldos.Add(sLlave, oSaldosEstaticos(sLlave))
                        Next

                        sTotalEstatica += sExtraInfo
                        sTotalEstatica += " ValorSaldoOtrosConceptos=""" & CStr(dSaldoOtrosConceptos) & """"
                        ' ValorSaldoP is what was still due before this Diario minus what it paid,
                        ' floored at zero. Due 300 and paid 120 gives 180, while paid 350 gives 0.
                        If Math.Round(dCapitalInicial - dValorPagado, oloParametros.Decimales) > 0 Then
                            sTotalEstatica += " ValorSaldoP= """ & CStr(Math.Round(dCapitalInicial - dValorPagado, oloParametros.Decimales)) & """"
                        Else
                            sTotalEstatica += " ValorSaldoP= """ & CStr(0) & """"
                        End If

                        ' Each IMTOTAL Detalle, under either spelling, adds to dValMoraTotal
                        ' across all Diarios. dDiasMoraTotal takes the day count of the last
                        ' Diario that has one. These two feed DiasMoraTotal and ValorMoraTotal on
                        ' the Cuota element.
                        If Not Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']") Is Nothing Then
                            sTotalEstatica += " ValorInteresC= """ & CStr(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales))
                            dValMoraTotal = dValMoraTotal + Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales)
                            dDiasMoraTotal = DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar)
                        End If
                        If Not Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']") Is Nothing Then
                            sTotalEstatica += " ValorInteresC= """ & CStr(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales))
                            dValMoraTotal = dValMoraTotal + Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales)
                            dDiasMoraTotal = DateDiff(DateInterval.Day, DFestivo, dFechaAProyectar)
                        End If

                        ' Reported mora concepts also add their Valor to dValMoraTotal. Only the
                        ' CUOTA spelling is read here.
                        For Each oLlave As String In oMoras.Keys
                            If oMoras(oLlave) Then
                                If Not Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']") Is Nothing Then
                                    Dim sDM As String = oLlave.Replace("TOTAL", "")
                                    sDM = sDM.Substring(1, sDM.Length - 1).ToUpper
                                    sTotalEstatica += " ValorInteres" & sDM & "= """ & CStr(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']").Attributes("Valor").Value), oloParametros.Decimales)) & """"
                                    dValMoraTotal = dValMoraTotal + Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & oLlave & "']").Attributes("Valor").Value), oloParametros.Decimales)
                                End If
                            End If
                        Next
                    End If

                    ' The payment is taken off the amount due, so the next Diario works from the
                    ' remainder. With 300 due and 120 paid here, 180 is left for the next Diario.
                    dCapitalInicial -= dValorPagado
                    ' A Diario whose Dato2 is exactly 'SALDOAFAVOR' resets the running balance to
                    ' zero before its own SaldoAFavor Debito is added below.
                    If Lxtrd.Attributes.GetNamedItem("Dato2").Value = "SALDOAFAVOR" Then
                        dSaldoAFActual = 0
                    End If

                    If Not Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']") Is Nothing Then
                        ' The test uses the amount rounded to the configured decimals, and the
                        ' balance below uses the same rounding.
                        If Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales) > 0 Then
                            If Not bDiarioDH Then
                                sTotalEstatica += " ValorSaldoF= """ & CStr(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)) & """"
                            End If
                            dValorPagado = Convert.ToDouble(-Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales))
                            ' A positive Debito raises the balance, but a result still below zero
                            ' is set to zero. So -30 plus 20 gives 0, while 10 plus 20 gives 30. A
                            ' Debito of zero or less is added with no floor, so the balance can go
                            ' negative.
                            If dSaldoAFActual + Convert.ToDouble(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)) < 0 Then
                                dSaldoAFActual = 0
                            Else
                                dSaldoAFActual += Convert.ToDouble(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales))
                            End If
                        Else
                            If Not bDiarioDH Then
                                sTotalEstatica += " ValorSaldoF= """ & CStr(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)) & """"
                            End If
                            dSaldoAFActual += Convert.ToDouble(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales))
                        End If
                        ' dUSaldoAFavor returns the last SaldoAFavor amount. It is the value the
                        ' repeated-payment check compares with whenever it is passed back in.
                        dUSaldoAFavor = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)
                    End If

                    ' Same handling for the Cuota spelling. A Diario holding both spellings
                    ' applies both amounts.
                    If Not Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']") Is Nothing Then
                        If Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales) > 0 Then
                            If Not bDiarioDH Then
                                sTotalEstatica += " ValorSaldoF= """ & CStr(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)) & """"
                            End If
                            dValorPagado = Convert.ToDouble(-Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales))
                            If dSaldoAFActual + Convert.ToDouble(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)) < 0 Then
                                dSaldoAFActual = 0
                            Else
                                dSaldoAFActual += Convert.ToDouble(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales))
                            End If
                        Else
                            If Not bDiarioDH Then
                                sTotalEstatica += " ValorSaldoF= """ & CStr(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)) & """"
                            End If
                            dSaldoAFActual += Convert.ToDouble(Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales))
                        End If
                        dUSaldoAFavor = Math.Round(CDec(Lxtrd.SelectSingleNode("PrstmsEnc[@Cuota='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Debito").Value), oloParametros.Decimales)
                    End If

                    If Not bDiarioDH Then
                        sTotalEstatica += " CuotaTotal=""" & CStr(dCorriente + dNoCorriente) & """"
                        xCVender = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & iNoCuota & "']")
                        If Not xCVender Is Nothing Then
                            sTotalEstatica += " TVenta= """ & System.Security.SecurityElement.Escape(xCVender.ParentNode.Attributes("Nombre").Value) & """"
                            sTotalEstatica += " TTitulo= """ & System.Security.SecurityElement.Escape(xCVender.Attributes.GetNamedItem("TipoDocumento").Value) & """"
                        Else
                            sTotalEstatica += " TVenta= ""Propio"""
                            sTotalEstatica += " TTitulo= ""CHEQUE"""
                        End If
                        sTotalEstatica += " TotalOtrosCargos= """ & CStr(dNoCorriente) & """"
                        sTotalEstatica += "/> "
                    End If
                End If

            Catch ex As Exception

            End Try
            ' These running sums become CuotaCorriente and TotalOtrosCargos. Outside the special
            ' case below, they also make up CuotaTotal.
            dTotalNoCorriente = dTotalNoCorriente + dNoCorriente
            dTotalCorriente = dTotalCorriente + dCorriente
        Next

        ' The Cuota element is written as text, with Estado fixed at 2 and an empty Referencia.
        ' Values go through CStr, so numbers follow the current culture's format.
        sTrx = "<Cuota "

        sTrx = sTrx + " Estado=""2"""
        sTrx = sTrx + " NoCuota=""" & iNoCuota & """"
        sTrx = sTrx + " Referencia="""""

        ' The nominal due date is FechaInicial moved by iNoCuota months. AddMonths keeps the day
        ' of the month where it exists and otherwise uses that month's last day.
        Dim dFechaVencimiento As DateTime = Me.FechaInicial.AddMonths(iNoCuota)

        ' With business days on, the date moves past weekends and holidays. Saturday moves two
        ' days, while Sunday and a holiday move one, and the test repeats. A Saturday due date
        ' followed by a holiday Monday ends on Tuesday. gsFFestivo is kept equal to the candidate
        ' date before each test, and buscaFestivo receives only list elements.
        If bFDH Then
            Dim dFechaTemporal As DateTime = dFechaVencimiento
            gsFFestivo = dFechaVencimiento
            Do While (dFechaTemporal.DayOfWeek = DayOfWeek.Sunday OrElse dFechaTemporal.DayOfWeek = DayOfWeek.Saturday OrElse oFestivos.Exists(AddressOf buscaFestivo))
                If dFechaTemporal.DayOfWeek = DayOfWeek.Sunday Then
                    dFechaTemporal = dFechaTemporal.AddDays(1)
                    gsFFestivo = dFechaTemporal
                ElseIf dFechaTemporal.DayOfWeek = DayOfWeek.Saturday Then
                    dFechaTemporal = dFechaTemporal.AddDays(2)
                    gsFFestivo = dFechaTemporal
                ElseIf oFestivos.Exists(AddressOf buscaFestivo) Then
                    dFechaTemporal = dFechaTemporal.AddDays(1)
                    gsFFestivo = dFechaTemporal
                End If
            Loop
            ' The moved date is kept only when it is not before the last payment date, which is
            ' DateTime's default when no Diario was processed. Otherwise the nominal date stays
            ' unless IdLorrinix is "FSM".
            Dim dFGuardar As DateTime = dFechaVencimiento
            If dFechaTemporal >= dFechaAProyectar Then
                dFechaVencimiento = dFechaTemporal
            Else
                If IdLorrinix.Trim.ToUpper = "FSM" Then
                    dFechaVencimiento = dFechaTemporal
                End If
            End If
        End If

        ' Dates are written as yyyy/MM/dd. In a custom format, '/' is the culture's date
        ' separator.
        sTrx = sTrx + " FechaVencimiento=""" & dFechaVencimiento.ToString("yyyy/MM/dd") & """"

        ' One attribute is written per concept, named by the same key-to-name derivation. A
        ' concept that derives to 'Capital' also gets InteresInicial and CapitalProyectado.
        For Each oLlave As String In oDPagos.Keys

            sTipoCuota = oLlave.Split("-"c)(0)
            sTipoCuota = sTipoCuota.Substring(1, oLlave.Split("-"c)(0).Length - 1).ToLower.Trim
            sTipoCuota = sTipoCuota.Replace("total", "")
            Dim MyChar As Char = sTipoCuota.First
            sTipoCuota = MyChar.ToString.ToUpper + sTipoCuota.Substring(1)
            If sTipoCuota.ToUpper.Trim = "INTERESES" Then
                sTipoCuota = "Interes"
            End If
            If sTipoCuota.ToUpper.Trim = "CAPITAL" Then
                ' InteresInicial depends on the cuota. At PRSTMSSALDOS.Cpagadas with a nonzero
                ' SCAK, it is dCapitalInicialK, plus the capital paid rounded to a whole number,
                ' plus SCAK, times Interes/100. For example, 800 + 100 + 50 at Interes 2 gives 19.
                ' Math.Round without digits rounds a Decimal half to even, so 100.5 becomes 100.
                ' Otherwise InteresInicial is ValorCuotaCorriente minus the capital paid.
                If iNoCuota = PRSTMSSALDOS.Cpagadas AndAlso PRSTMSSALDOS.SCAK <> 0 Then
                    sTrx = sTrx + " InteresInicial=""" & CStr(Math.Round((Convert.ToDouble(dCapitalInicialK + Math.Round(oDPagos(oLlave))) + PRSTMSSALDOS.SCAK) * (Interes / 100), oloParametros.Decimales)) & """"
                Else
                    sTrx = sTrx + " InteresInicial=""" & CStr(Math.Round(Decimal.Subtract(ValorCuotaCorriente, oDPagos(oLlave)), oloParametros.Decimales)) & """"
                End If

                ' CapitalProyectado is the Capital of the matching amortization row, or 0 when the
                ' row or the attribute is missing.
                If Not xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']") Is Nothing AndAlso Not xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes("Capital") Is Nothing Then
                    sTrx = sTrx + " CapitalProyectado=""" & CStr(Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes("Capital").Value), oloParametros.Decimales)) & """"
                Else
                    sTrx = sTrx + " CapitalProyectado=""" & CStr(0) & """"
                End If
            End If

            ' Special case for the cuota at Cpagadas with a nonzero SCActual, when the
            ' amortization row has an attribute named after this concept. Capital is
            ' ValorCuotaCorriente minus the interest formula. Interes is the interest formula
            ' using the capital key's paid amount. Other concepts take their amortization value.
            ' Each adds to dValorCuota, which then replaces the summed CuotaTotal. Outside this
            ' case, a concept writes its paid total from oDPagos.
            If PRSTMSSALDOS.Cpagadas = iNoCuota AndAlso CDbl(PRSTMSSALDOS.SCActual) <> 0 AndAlso Not xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']") Is Nothing AndAlso Not xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem(sTipoCuota) Is Nothing Then
                If sTipoCuota.ToUpper.Trim = "CAPITAL" Then
                    sTrx = sTrx + " Capital=""" & CStr(Convert.ToDouble(ValorCuotaCorriente) - Math.Round((Convert.ToDouble(dCapitalInicialK + Math.Round(oDPagos(oLlave))) + PRSTMSSALDOS.SCAK) * (Interes / 100), oloParametros.Decimales)) & """"
                    dValorCuota += Convert.ToDouble(ValorCuotaCorriente) - Math.Round((Convert.ToDouble(dCapitalInicialK + Math.Round(oDPagos(oLlave))) + PRSTMSSALDOS.SCAK) * (Interes / 100), oloParametros.Decimales)
                ElseIf sTipoCuota.ToUpper.Trim = "INTERES" Then
                    ' The interest line needs the capital concept's key. sLlaveCapital keeps the
                    ' first key whose derived name is 'Capital'.
                    For Each oKey As String In oDPagos.Keys
                        tpSCapital = oKey.Split("-"c)(0)
                        tpSCapital = tpSCapital.Substring(1, oKey.Split("-"c)(0).Length - 1).ToLower.Trim
                        tpSCapital = tpSCapital.Replace("total", "")
                        Dim MyCharCapital As Char = tpSCapital.First
                        tpSCapital = MyCharCapital.ToString.ToUpper + tpSCapital.Substring(1)
                        If tpSCapital.Trim.ToUpper = "CAPITAL" Then
                            sLlaveCapital = oKey
                            Exit For
                        End If
                    Next
                    sTrx = sTrx + " Interes=""" & CStr(Math.Round((Convert.ToDouble(dCapitalInicialK + Math.Round(oDPagos(sLlaveCapital))) + PRSTMSSALDOS.SCAK) * (Interes / 100), oloParametros.Decimales)) & """"
                    dValorCuota += Math.Round((Convert.ToDouble(dCapitalInicialK + Math.Round(oDPagos(sLlaveCapital))) + PRSTMSSALDOS.SCAK) * (Interes / 100), oloParametros.Decimales)
                Else
                    sTrx = sTrx + " " + sTipoCuota + "=""" & CStr(Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem(sTipoCuota).Value), oloParametros.Decimales)) & """"
                    dValorCuota = dValorCuota + Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem(sTipoCuota).Value), oloParametros.Decimales)
                End If
            Else
                sTrx = sTrx + " " + sTipoCuota + "=""" & CStr(Math.Round(oDPagos(oLlave), oloParametros.Decimales)) & """"
            End If
        Next

        sTrx = sTrx + " CuotaCorriente=""" & CStr(dTotalCorriente) & """"
        ' SaldoAFavor is the running balance after the last processed Diario.
        sTrx = sTrx + " SaldoAFavor=""" & CStr(dSaldoAFActual) & """"

        ' Cuotas at or above Plazo report a capital balance of zero. Earlier cuotas report
        ' dCapitalInicialK for both SaldoCapital and Saldo.
        If iNoCuota < Plazo Then
            sTrx = sTrx + " SaldoCapital=""" & CStr(dCapitalInicialK) & """"
            sTrx = sTrx + " Saldo=""" & CStr(dCapitalInicialK) & """"
        Else
            sTrx = sTrx + " SaldoCapital=""" & CStr(0) & """"
            sTrx = sTrx + " Saldo=""" & CStr(0) & """"
        End If

        sTrx = sTrx + " FechaPago=""" & dFAuxConFestivo.ToString("yyyy/MM/dd") & """"
        ' On the Cuota element, DiasMoraC and every reported DiasMora and ValorMora pair are
        ' written as zero. The day counts of late Diarios are carried by their PrstmsEnc nodes
        ' instead.
        sTrx = sTrx + " DiasMoraC= """ & CStr(0) & """"
        sTrx = sTrx + " ValorMoraC= """ & CStr(0) & """"
        For Each oLlave As String In oMoras.Keys
            If oMoras(oLlave) Then
                'Recorrer las moras y agregarles los valores
                Dim sDM As String = oLlave.ToUpper.Replace("TOTAL", "")
                sDM = sDM.Substring(1, sDM.Length - 1)

                sTrx = sTrx + " DiasMora" + sDM + "= """ & CStr(0) & """"
                sTrx = sTrx + " ValorMora" + sDM + "= """ & CStr(0) & """"
            End If
        Next
        sTrx = sTrx + " DiasMoraTotal= """ & CStr(dDiasMoraTotal) & """"
        ' ValorMoraTotal is reported only when some late Diario had a positive capital mora, which
        ' needs the CAPITAL flag's MORA. Otherwise it is 0, even if dValMoraTotal holds other mora
        ' amounts.
        If dValMoraNoCorriente > 0 Then
            sTrx = sTrx + " ValorMoraTotal= """ & CStr(dValMoraTotal) & """"
        Else
            sTrx = sTrx + " ValorMoraTotal= """ & CStr(0) & """"
        End If

        ' CuotaTotal uses dValorCuota only in the special case above. Otherwise it is CORRIENTE
        ' plus non-CORRIENTE paid, so 250 and 40 give 290.
        If PRSTMSSALDOS.Cpagadas = iNoCuota AndAlso CDbl(PRSTMSSALDOS.SCActual) <> 0 Then
            sTrx = sTrx + " CuotaTotal=""" & CStr(dValorCuota) & """"
        Else
            sTrx = sTrx + " CuotaTotal=""" & CStr(Decimal.Add(dTotalCorriente, dTotalNoCorriente)) & """"
        End If

        ' Sale data comes from the VD node for this cuota. TVenta is its parent FD's Nombre and
        ' TTitulo is its TipoDocumento, both escaped for XML. Without a VD, the defaults 'Propio'
        ' and 'CHEQUE' are written.
        xCVender = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & iNoCuota & "']")
        If Not xCVender Is Nothing Then
            sTrx = sTrx + " TVenta= """ & System.Security.SecurityElement.Escape(xCVender.ParentNode.Attributes("Nombre").Value) & """"
            sTrx = sTrx + " TTitulo= """ & System.Security.SecurityElement.Escape(xCVender.Attributes.GetNamedItem("TipoDocumento").Value) & """"
        Else
            sTrx = sTrx + " TVenta= ""Propio"""
            sTrx = sTrx + " TTitulo= ""CHEQUE"""
        End If

        sTrx = sTrx + " TotalOtrosCargos= """ & CStr(dTotalNoCorriente) & """"

        sTrx = sTrx + "> "

        ' Returns the running balance to the caller, converted back to Decimal.
        dSaldoAfavor = CDec(dSaldoAFActual)

        Dim ss As String = ""
        Dim ss2 As String = ""
        Dim bDB As Boolean = False

        ' Every Diario is visited here, including those with TIPOTRX 'RV' that the main pass
        ' skipped. Only a Diario with at least one PrstmsEnc for this cuota is appended. Its
        ' attributes are rewritten, and its other children are not copied.
        For Each xDiario As XmlNode In xTrxCompleta.SelectNodes("RESPUESTA/Diario")

            bDB = False
            ss = ""
            ss += "<Diario "

            For Each myAttribute As XmlAttribute In xDiario.Attributes
                ' Attribute values are rewritten from their text. The &, < and > characters are
                ' escaped, and double quotes become single quotes so the value fits in a
                ' double-quoted attribute.
                ss += " " + myAttribute.Name + "=""" + myAttribute.InnerText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "'") + """"
            Next
            ss = ss + ">"

            ' PrstmsEnc nodes spelled CUOTA take precedence, and the Cuota spelling is used only
            ' when none exist. OuterXml carries any DiasMoraC or DiasMora attributes appended
            ' during the main pass.
            If xDiario.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "']").Count > 0 Then
                For Each PgCuota In xDiario.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "']")
                    ss += PgCuota.OuterXml
                    bDB = True
                Next
            ElseIf xDiario.SelectNodes("PrstmsEnc[@Cuota='" & iNoCuota & "']").Count > 0 Then
                For Each PgCuota In xDiario.SelectNodes("PrstmsEnc[@Cuota='" & iNoCuota & "']")
                    ss += PgCuota.OuterXml
                    bDB = True
                Next
            End If

            ' In extract mode, the liquidation XML for the Diario's IdDiario is appended after its
            ' PrstmsEnc nodes. The lookup runs for each Diario that has an IdDiario, and its
            ' result is kept only when that Diario is appended.
            If bExtracto And Not xDiario.Attributes("IdDiario") Is Nothing Then
                xLiquidacion = TrxKtios.getPrstmsLiquidacionxDiario(xDiario.Attributes("IdDiario").Value, oCmdEjecutar)
                If Not xLiquidacion Is Nothing Then
                    ss += xLiquidacion.OuterXml
                End If
            End If

            ss = ss + "</Diario>"

            If bDB Then
                ss2 = ss2 + ss
            End If
        Next
        ' Closes the Cuota element after the collected Diario children. The result is a string
        ' holding one XML fragment, not a parsed document.
        sTrx += ss2
        sTrx = sTrx + "</Cuota>"

        Return sTrx
    End Function

End Class
