' Builds a one-element XML summary (Resumen/Cuota) for a single loan installment, with the amount
' paid per charge concept, the current and other-charges totals, zeroed mora fields and the sale
' type. The charge concepts come from the PagoCuota XML of the product row, and the mora settings
' come from the flags string. The expected installment total comes from the amortization table or
' from calcularCuotaE. Payments come from the PR journal entries of the transaction document,
' which is fetched once and kept in gxTrxCuotaT, so later calls reuse it. Exceptions in the flag
' block and in each journal entry are swallowed, leaving defaults or skipping that entry.
Imports System.Xml

Partial Public Class PRSTSM

#Region "Old Code"
    ''' <summary>
    ''' Returns a new document shaped as Resumen/Cuota. sUltimoPago, sUReferencia and dUSaldoAFavor
    ''' are passed by value, so the loop below uses them as working state across the journal entries
    ''' without the caller seeing the changes.
    ''' </summary>
    Public Function prestamo_getTRXCuotaResumenTrxV2(ByVal iNoCuota As Integer, ByVal sPrestamo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal xCuotasVenta As XmlDocument, ByVal sFlags As String, ByVal xAmortizacionInicial As XmlDocument, ByVal dSaldoAfavor As Decimal, ByVal sUltimoPago As String, ByVal dUSaldoAFavor As Decimal, ByVal sUReferencia As String, Optional bExtracto As Boolean = False) As XmlDocument
        Dim lFRNK As New FRNLorrinix(gsIdLorrinix)
        Dim xResumen As String
        Dim xCuotaE As XmlDocument
        Dim xProducto As XmlDocument
        Dim xInfoI As XmlDocument
        Dim oNodoT As XmlNode
        Dim xTitulo As String = String.Empty
        xProducto = New XmlDocument
        xInfoI = New XmlDocument
        Dim xTrxCuota As XmlDocument = New XmlDocument
        Dim oNodoJTrx As XmlNode
        Dim dictListJSON As Dictionary(Of String, Decimal) = New Dictionary(Of String, Decimal)

        ' When XProductoO is already set it is used as is; otherwise the product row is queried
        ' through the passed command. Only the first /RESPUESTA/row is read, and its PagoCuota
        ' attribute must hold XML with PGCUOTA/PCUOTA nodes.
        If IsNothing(XProductoO) Then
            xInfoI = lFRNK.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xInfoI = XProductoO
        End If
        oNodoJTrx = xInfoI.SelectSingleNode("/RESPUESTA/row")

        'es llenar el xDocument xProducto
        xProducto.LoadXml(oNodoJTrx.Attributes("PagoCuota").InnerText)
        Dim nodoCSJSO As XmlNode
        For Each nodoCSJSO In xProducto.SelectNodes("PGCUOTA/PCUOTA")
            ' Each concept is keyed "d" + NOMBRE + "-" + SIGLA, so NOMBRE CapitalTotal with SIGLA
            ' K gives dCapitalTotal-K. Payment accounts are matched against the SIGLA after the
            ' dash, and the part before it becomes the attribute name in the summary. A repeated
            ' pair throws here, outside any handler.
            dictListJSON.Add("d" & nodoCSJSO.Attributes("NOMBRE").Value & "-" & nodoCSJSO.Attributes("SIGLA").Value, New Decimal(loParametros.Decimales))
        Next

        ' Working copy of the credit balance, which is reduced or reset as the journal entries
        ' show it being consumed.
        Dim dSaldoAfavorA As Double = Convert.ToDouble(dSaldoAfavor)


        Dim dCuotaTotal, dCValorCuota, dCuotaTotalE As Double
        Dim dSaldoCapital As Decimal
        dCuotaTotal = 0.0
        dCuotaTotalE = 0.0
        dCValorCuota = 0.0

        ' Si es la cuota 0 debemos calcular cuanto es el valor atrasado para con eso entregarlo en los valores de la 
        Dim xFFlags As XmlDocument = New XmlDocument
        Dim lTieneMadurada As Boolean = False
        Dim lvsMoraParaMadurada As Boolean = False
        Dim oListMoraC As New Dictionary(Of String, Boolean)
        Dim lstdicCCCTemp As New Dictionary(Of String, Decimal)

        Try

            ' Any failure in this block, such as malformed flag XML or an APLICA or MORA value
            ' that is not a Boolean, is caught below. The flags then stay False and the mora list
            ' keeps what was added before the failure.
            xFFlags.LoadXml(sFlags)
            ' Validar si tiene madurada
            If Not xFFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']") Is Nothing Then
                lTieneMadurada = xFFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']").Attributes("APLICA").Value
            End If

            If Not xFFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='CAPITAL' and @TIPO='CUOTA']") Is Nothing Then
                ' Si aplica mora para capital hay que colocar cuadno inicia. Para amortiguar parte capital
                lvsMoraParaMadurada = xFFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='CAPITAL' and @TIPO='CUOTA']").Attributes("MORA").Value
            End If

            Dim oNodoFlag As XmlNode
            ' Builds the mora list from each installment flag other than CAPITAL whose NOMBRE
            ' matches a product concept with REGLA MORA. The key is "I" + SIGLA + "TOTAL" (SIGLA M
            ' gives IMTOTAL), and the value is the flag's MORA attribute, or False when that
            ' attribute is absent.
            For Each oNodoFlag In xFFlags.SelectNodes("FLAGS/FLAG[@TIPO='CUOTA']")

                If Not oNodoFlag.Attributes("NOMBRE").Value = "CAPITAL" Then
                    If Not xProducto.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNodoFlag.Attributes("NOMBRE").Value & "' and @REGLA='MORA']") Is Nothing Then
                        Dim oConceptoMoraF As XmlNode = xProducto.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & oNodoFlag.Attributes("NOMBRE").Value & "' and @REGLA='MORA']")
                        ' en caso que no soliciten la mora para el item en Créditos
                        If Not oNodoFlag.Attributes("MORA") Is Nothing Then
                            oListMoraC.Add("I" & oConceptoMoraF.Attributes("SIGLA").Value & "TOTAL", oNodoFlag.Attributes("MORA").Value)
                        Else
                            oListMoraC.Add("I" & oConceptoMoraF.Attributes("SIGLA").Value & "TOTAL", False)
                        End If
                    End If
                End If

            Next

        Catch ex As Exception

        End Try


        ' For installments other than 0 and below Plazo, the expected total comes from the
        ' amortization row with the same NoCuota, and that row must exist. For installment 0 or
        ' from Plazo onward, it is the sum of calcularCuotaE over the MADURADAS sub-flags with
        ' APLICA true, or it stays 0.
        If iNoCuota < Plazo And iNoCuota <> 0 Then
            If xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']") Is Nothing Then
                Throw New Exception("El credito posee problemas en su estructura")
            End If
            dCuotaTotalE = Math.Round(CDec(xAmortizacionInicial.DocumentElement.SelectSingleNode("Cuota[@NoCuota='" & iNoCuota & "']").Attributes.GetNamedItem("CuotaTotal").Value), oloParametros.Decimales)
        Else
            If lTieneMadurada = True Then
                For Each oNodoAtrasada As XmlNode In xFFlags.SelectNodes("FLAGS/FLAG[@NOMBRE='MADURADAS' and @TIPO='CUOTA']/FLG")
                    If oNodoAtrasada.Attributes("APLICA").Value = True Then
                        dCuotaTotalE += calcularCuotaE(oNodoAtrasada.Attributes("NOMBRE").Value, False, -1, -1)
                    End If
                Next
            End If
        End If

        Dim vsPrimeraVez As Boolean = True
        Dim FechaHastaP As Date
        Dim dFechaDevengado As Date
        Dim dFechaVencimiento As Date
        ' The transaction document is fetched only while gxTrxCuotaT is empty and is then cached,
        ' so later calls reuse it whatever iNoCuota or sPrestamo they pass.
        If gxTrxCuotaT Is Nothing Then
            xTrxCuota = lFRNK.prestamo_getTRXCuotaTrx(iNoCuota, sPrestamo, oCmdEjecutar, bExtracto, False)
            gxTrxCuotaT = xTrxCuota
        Else
            xTrxCuota = gxTrxCuotaT
        End If

        ' Walks the PR journal entries in document order. Each entry is handled inside its own
        ' Try, so an exception ends the processing of that entry only and the loop goes on with
        ' the next one.
        For Each oNodoTC As XmlNode In xTrxCuota.SelectNodes("RESPUESTA/Diario[@TIPOTRX='PR']")

            Try
                'Obtener el ultimo pago para determinar si hubo dia de gracia dentro del ultimo pago que se aplico como este debito se cargo en el abono generado por la ultima ejecución de 
                'pago se debe manejar la misma variable para suarlo en el sigueinte abono 
                ' Evaluar si hay datos por pagos
                Dim bTieneMovimientoP As Boolean = False
                Dim iTotalPagado As Decimal = 0
                ' Payments are summed only when a last-payment date is known. If sUltimoPago
                ' starts empty, the first entry adds nothing, but the assignment further down sets
                ' it, so later entries are summed.
                If Not sUltimoPago = "" Then
                    ' Antes de validar la cuota es bueno validar que haya algun pago a favor 
                    For Each vFPagosC As XmlNode In oNodoTC.SelectNodes("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle")
                        ' A PAGADO detail is mapped to a concept by stripping PAGADO and comparing
                        ' the rest with each key's SIGLA, ignoring case. For example, KPAGADO with
                        ' Debito 150.456 and two decimals adds 150.46 to dCapitalTotal-K and to
                        ' iTotalPagado. If no key matches, the lookup of the empty key throws and
                        ' the rest of this entry is skipped.
                        If vFPagosC.Attributes("NombreCuenta").Value.ToUpper.Contains("PAGADO") Then
                            Dim sCCuentaPause As String = vFPagosC.Attributes("NombreCuenta").Value.ToUpper.Replace("PAGADO", "")
                            Dim CuentaOKey As String = ""

                            For Each vCuentaOKey In dictListJSON.Keys
                                If vCuentaOKey.Split("-")(1).Trim.ToUpper = sCCuentaPause.Trim.ToUpper Then
                                    CuentaOKey = vCuentaOKey
                                    Exit For
                                End If
                            Next
                            dictListJSON(CuentaOKey) += Math.Round(CDec(vFPagosC.Attributes("Debito").Value), oloParametros.Decimales)
                            iTotalPagado += Math.Round(CDec(vFPagosC.Attributes("Debito").Value), oloParametros.Decimales)
                        End If
                    Next

                    ' An entry dated on the last payment whose Dato2 is SALDOAFAVORA is marked as
                    ' already applied, so nothing further is done with it.
                    If CDate(sUltimoPago) = CDate(oNodoTC.Attributes.GetNamedItem("FechaEfectiva").Value) AndAlso oNodoTC.Attributes.GetNamedItem("Dato2").Value = "SALDOAFAVORA" Then
                        bTieneMovimientoP = True
                    End If

                    Try
                        ' Comparar si el saldo a favor fue ya usado en esta cuota
                        If CDate(sUltimoPago) = CDate(oNodoTC.Attributes.GetNamedItem("FechaEfectiva").Value) AndAlso oNodoTC.Attributes.GetNamedItem("Dato2").Value = sUReferencia AndAlso dUSaldoAFavor = iTotalPagado Then
                            dSaldoAfavorA = dSaldoAfavorA - dUSaldoAFavor
                        End If
                    Catch ex As Exception
                    End Try
                End If
                'Si no ha hubo pago lo que se generó en la cuota  ya que dice 1 es un pago 
                If bTieneMovimientoP = False Then
                    dCuotaTotal = Math.Round(iTotalPagado, oloParametros.Decimales)
                    FechaHastaP = CDate(oNodoTC.Attributes.GetNamedItem("FechaEfectiva").Value)
                    sUltimoPago = oNodoTC.Attributes.GetNamedItem("FechaEfectiva").Value
                    sUReferencia = oNodoTC.Attributes.GetNamedItem("Dato2").Value

                    ' Only payments made after the due date (FechaInicial plus iNoCuota months)
                    ' build accrual intervals. With payments at the due date plus 10 and plus 25
                    ' days, the intervals are due to +10, then +10 to +25, each one starting where
                    ' the previous one ended.
                    If FechaInicial.AddMonths(iNoCuota) < FechaHastaP Then
                        If vsPrimeraVez = True Then
                            dFechaDevengado = FechaInicial.AddMonths(iNoCuota)
                            dFechaVencimiento = FechaHastaP
                            vsPrimeraVez = False
                        Else
                            dFechaDevengado = dFechaVencimiento
                        End If
                        dFechaVencimiento = FechaHastaP
                        ' Verificamos si la cuenta pagada es mora
                        If lvsMoraParaMadurada Then
                            If Not oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']") Is Nothing Then
                                If Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales) > 0 Then
                                    dCValorCuota = Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='IMTOTAL']").Attributes("Valor").Value), oloParametros.Decimales)
                                End If
                            End If
                        End If

                        ' Es parte de mora lo que se va a ir acumulando y se va a descargando de acuerdo con el saldo
                        For Each vCCorrienteC In oListMoraC.Keys
                            ' For each mora-enabled concept with a detail row, its positive
                            ' rounded value is recorded; otherwise New Decimal of the decimals
                            ' setting is recorded. Add rejects a repeated key, so a second late
                            ' entry carrying the same concept throws and skips the credit handling
                            ' for that entry.
                            If oListMoraC(vCCorrienteC) = True Then
                                If Not oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & vCCorrienteC & "']") Is Nothing Then
                                    If Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & vCCorrienteC & "']").Attributes("Valor").Value), oloParametros.Decimales) > 0 Then
                                        lstdicCCCTemp.Add(vCCorrienteC, Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='" & vCCorrienteC & "']").Attributes("Valor").Value), oloParametros.Decimales))
                                    Else
                                        lstdicCCCTemp.Add(vCCorrienteC, New Decimal(loParametros.Decimales))
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' El de saldo a favor se debe llevar por medio de cuotas porque es el resultado del vencimiento
                    If bTieneMovimientoP = False Then
                        ' Each processed payment is subtracted from the expected installment
                        ' total.
                        dCuotaTotalE = dCuotaTotalE - dCuotaTotal
                        ' A SALDOAFAVOR entry clears the working credit before its own SaldoAFavor
                        ' detail is applied.
                        If oNodoTC.Attributes.GetNamedItem("Dato2").Value = "SALDOAFAVOR" Then
                            dSaldoAfavorA = 0.0
                        End If
                        If Not oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']") Is Nothing Then
                            ' A negative SaldoAFavor value means the credit covered part of the
                            ' installment, so dCuotaTotal takes the negated value of the nested
                            ' Detalle/Detalle node. When both nodes hold -80, a credit of 50 drops
                            ' to 0 and a credit of 100 leaves 20. If the nested node is missing,
                            ' this throws and the rest of the entry is skipped.
                            If Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Valor").Value), oloParametros.Decimales) < 0 Then
                                ' Quiere decir que el saldo a favor genero una suspension parcial
                                dCuotaTotal = -Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Valor").Value), oloParametros.Decimales)
                                If dSaldoAfavorA + Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Valor").Value), oloParametros.Decimales) < 0 Then
                                    dSaldoAfavorA = 0.0
                                Else
                                    dSaldoAfavorA += Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Valor").Value), oloParametros.Decimales)
                                End If
                            Else
                                dSaldoAfavorA += Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Valor").Value), oloParametros.Decimales)
                            End If
                            ' Recorded so that a later entry with the same date and reference is
                            ' recognised by the same-payment check above.
                            dUSaldoAFavor = Math.Round(CDec(oNodoTC.SelectSingleNode("PrstmsEnc[@CUOTA='" & iNoCuota & "']/Detalle[@NombreCuenta='SaldoAFavor']").Attributes("Valor").Value), oloParametros.Decimales)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

        Next


        ' Attribute names come from configuration. Two concepts that reduce to the same name, or a
        ' mora SIGLA of C (which repeats DiasMoraC), produce a duplicate attribute and make
        ' LoadXml throw.
        xResumen = "<Resumen>"

        xResumen += "<Cuota "
        xResumen += " Estado=""2"""
        xResumen += " NoCuota=""" & iNoCuota & """"
        xResumen += " Referencia="""""
        xResumen += " FechaVencimiento=""" & FechaInicial.AddMonths(iNoCuota).ToString("yyyy/MM/dd") & """"
        Dim dListJSON_Sum, dListJSON_Otros As Decimal
        dListJSON_Sum = 0.0
        dListJSON_Otros = 0.0
        ' Each attribute name drops the leading d, is lower-cased, loses "total" and gets its
        ' first letter capitalised: dCapitalTotal-K gives Capital, and dInteresesTotal-I gives
        ' Interes. A NOMBRE that reduces to nothing makes First throw.
        For Each oConceptoC In dictListJSON.Keys
            Dim sConCon As String = oConceptoC.Split("-")(0)
            Dim sConcepto As String = sConCon.Substring(1, oConceptoC.Split("-")(0).Length - 1).ToLower.Trim
            sConcepto = sConcepto.Replace("total", "")
            sConcepto = sConcepto.First.ToString.ToUpper & sConcepto.Substring(1)
            If sConcepto.ToUpper.Trim = "INTERESES" Then
                sConcepto = "Interes"
            End If
            xResumen += " " & sConcepto & "=""" & Math.Round(dictListJSON(oConceptoC), oloParametros.Decimales) & """"

            ' Concepts whose product entry has CORRIENTE true go to CuotaCorriente. Concepts with
            ' CORRIENTE false or absent, or with no entry for their SIGLA, go to TotalOtrosCargos.
            ' CuotaTotal is the sum of both.
            If Not xProducto.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & oConceptoC.Split("-")(1) & "']") Is Nothing Then
                If Not xProducto.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & oConceptoC.Split("-")(1) & "']").Attributes("CORRIENTE") Is Nothing Then
                    If xProducto.SelectSingleNode("PGCUOTA/PCUOTA[@SIGLA='" & oConceptoC.Split("-")(1) & "']").Attributes("CORRIENTE").Value = True Then
                        dListJSON_Sum += Math.Round(dictListJSON(oConceptoC), oloParametros.Decimales)
                    Else
                        dListJSON_Otros += Math.Round(dictListJSON(oConceptoC), oloParametros.Decimales)
                    End If
                Else
                    dListJSON_Otros += Math.Round(dictListJSON(oConceptoC), oloParametros.Decimales)
                End If
            Else
                dListJSON_Otros += Math.Round(dictListJSON(oConceptoC), oloParametros.Decimales)
            End If

        Next
        xResumen += " CuotaCorriente=""" & dListJSON_Sum & """"

        xResumen += " SaldoAFavor="""""


        ' SaldoCapital is written as 0 from installment Plazo onward.
        If iNoCuota < Plazo Then
            xResumen += " SaldoCapital=""" & dSaldoCapital & """"
        Else
            xResumen += " SaldoCapital=""" & 0 & """"
        End If

        xResumen += " Saldo=""" & 0 & """"
        xResumen += " DiasMoraC= ""0"""
        xResumen += " ValorMoraC= ""0"""

        ' Zero mora fields are written for each mora-enabled concept: IMTOTAL loses TOTAL and its
        ' leading I, giving DiasMoraM and ValorMoraM.
        For Each vCuenta In oListMoraC.Keys
            If oListMoraC(vCuenta) = True Then
                Dim sCuenta As String = vCuenta.ToUpper.Replace("TOTAL", "")
                sCuenta = sCuenta.Substring(1, sCuenta.Length - 1)
                xResumen += " DiasMora" & sCuenta & "= """ & 0 & """"
                xResumen += " ValorMora" & sCuenta & "= """ & 0 & """"
            End If
        Next

        xResumen += " CuotaTotal=""" & dListJSON_Sum + dListJSON_Otros & """"

        ' When the sales document lists this installment under an FD node, the FD Nombre gives the
        ' sale type and the VD TipoDocumento gives the title. Otherwise the defaults Propio and
        ' CHEQUE are used. The title is appended after TotalOtrosCargos.
        oNodoT = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & iNoCuota & "']")
        If Not oNodoT Is Nothing Then
            xResumen += " TVenta= """ & oNodoT.ParentNode.Attributes.GetNamedItem("Nombre").Value & """"
            xTitulo += " TTitulo= """ & oNodoT.Attributes.GetNamedItem("TipoDocumento").Value & """"
        Else
            xResumen += " TVenta= ""Propio"""
            xTitulo += " TTitulo= ""CHEQUE"""
        End If

        xResumen += " TotalOtrosCargos= """ & dListJSON_Otros & """"

        xResumen += xTitulo

        xResumen += "> "
        dSaldoAfavor = dSaldoAfavorA



        xResumen += "</Cuota>"
        xResumen += "</Resumen>"
        xCuotaE = New XmlDocument
        xCuotaE.LoadXml(xResumen)

        Return xCuotaE

    End Function

#End Region

End Class
