' Builds the XML fragment for a single loan installment that is being paid, and adds that
' installment's amounts to running totals the caller passes by reference, so that repeated calls
' can sum several installments. The installment row is read from the amortization document. Flags
' and per-installment overrides come from a parameter document. Overrides are written back onto
' the row before any amount is read. The emitted attributes are then built from the concept and
' late-charge dictionaries, and those dictionaries are replaced with their updated totals for the
' next call.
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Transactions
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the Cuota element as a string, or Nothing if any step throws. lConceptos keys are
    ''' read as a leading character, a name, a dash and a Boolean text. A true Boolean counts the
    ''' concept as current installment, and false counts it as other concepts.
    ''' </summary>
    Public Function armarXMLPago(ByVal xAmortizacion As XmlDocument, ByVal iCuotaPagar As Integer, ByVal prestamo As PRSTSM, ByRef dTotalCuota As Double, ByRef dTotalCuotasMora As Integer,
                                 ByRef dTotalCapital As Double, ByRef dTotalInteres As Double, ByRef dTotalValorMora As Double, ByRef dTotalDiasMora As Double, ByRef lConceptos As Dictionary(Of String, Double),
                                 ByRef lMoraConceptos As Dictionary(Of String, Double), ByVal xParamtro As XmlDocument, Optional ByVal bPendiente As Boolean = False) As String

        Try
            Dim sCuota As String
            sCuota = String.Empty
            Dim xCuota As New XmlDocument
            ' The Cuotas section is optional; without it no flag-driven overrides are applied and
            ' xCuota is passed as Nothing to the tax helpers.
            If xParamtro.DocumentElement.SelectSingleNode("Cuotas") IsNot Nothing Then
                xCuota.LoadXml(xParamtro.DocumentElement.SelectSingleNode("Cuotas").OuterXml)
            Else
                xCuota = Nothing
            End If
            Dim dicFlags As New Dictionary(Of String, Boolean)
            Dim dicCuotas As New Dictionary(Of String, Decimal)
            Dim bPrimero As Boolean = True
            Dim xFlags As New XmlDocument
            ' Flags map a concept name to whether its per-installment override applies; the node
            ' is copied into its own document so the relative paths below start at its root.
            If xParamtro.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") IsNot Nothing Then
                Dim xhijo As XmlNode
                Dim bflg As Boolean = False
                xFlags.LoadXml(xParamtro.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                For Each xhijo In xFlags.SelectNodes("ATRIBUTO/FLAG")
                    Try
                        ' APLICA text is converted to Boolean. A duplicate NOMBRE or a missing
                        ' attribute is ignored here. The SIGLA entry below replaces any earlier
                        ' value with the same key.
                        dicFlags.Add(xhijo.Attributes("NOMBRE").Value, xhijo.Attributes("APLICA").Value)
                    Catch ex As Exception

                    End Try
                    ' SIGLA adds a second key in the late-charge naming, "ValorMora" plus the
                    ' upper-cased letter, with K mapping to the current late charge ValorMoraC;
                    ' this matches the suffixes derived from lMoraConceptos further down.
                    If xhijo.Attributes("SIGLA") IsNot Nothing Then
                        If xhijo.Attributes("SIGLA").Value.ToUpper = "K" Then
                            dicFlags("ValorMoraC") = xhijo.Attributes("APLICA").Value
                        Else
                            dicFlags("ValorMora" + xhijo.Attributes("SIGLA").Value.ToUpper) = xhijo.Attributes("APLICA").Value
                        End If
                    End If
                Next
                ' Only when the flat FLAG layout yields nothing is the nested FLAGS/FLAG layout
                ' tried.
                If dicFlags.Count = 0 Then
                    For Each xhijo In xFlags.SelectNodes("ATRIBUTO/FLAGS/FLAG")
                        Try
                            dicFlags.Add(xhijo.Attributes("NOMBRE").Value, xhijo.Attributes("APLICA").Value)
                        Catch ex As Exception

                        End Try
                        If xhijo.Attributes("SIGLA") IsNot Nothing Then
                            If xhijo.Attributes("SIGLA").Value.ToUpper = "K" Then
                                dicFlags("ValorMoraC") = xhijo.Attributes("APLICA").Value
                            Else
                                dicFlags("ValorMora" + xhijo.Attributes("SIGLA").Value.ToUpper) = xhijo.Attributes("APLICA").Value
                            End If
                        End If
                    Next
                End If
            End If

            '================OBTENER INFORMACION DE LA CUOTA A PAGAR
            Dim xCuotaApagar As XmlNode = xAmortizacion.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "' and (@Estado='3' or @Estado='1' or  @Estado='4' or @Estado='5' )]")
            Dim dDescuentoAplicado As Decimal = -1

            '============================DESCUENTO EN MICRO PAGO==============
            If xCuota IsNot Nothing Then
                '============Agrega o cambia los atributos de la cuota al nodo de la amortizacion
                setXMLOtrosConceptos(xCuota, iCuotaPagar, xParamtro)
                If xCuota.SelectSingleNode("/Cuotas/Cuota[@No='" & iCuotaPagar & "']") IsNot Nothing Then
                    For Each sKey As String In dicFlags.Keys
                        If dicFlags(sKey) Then
                            ' Turns a flag key into an attribute name, e.g. "TotalSeguro" becomes
                            ' "totalseguro", then "seguro", then "Seguro".
                            Dim sAttr As String = sKey.ToLower.Trim
                            sAttr = sAttr.Replace("total", "")
                            ' A key that is empty after removing "total" makes First throw outside
                            ' the inner Try, so the whole function returns Nothing.
                            Dim cfrst As Char = sAttr.First
                            sAttr = cfrst.ToString.ToUpper + sAttr.Substring(1)
                            Try
                                If xCuota.SelectSingleNode("/Cuotas/Cuota[@No='" & iCuotaPagar & "']/@" & sAttr) IsNot Nothing Then
                                    ' xCuotaApagar belongs to the caller's xAmortizacion, so this
                                    ' overwrite changes that document, and every later read of the
                                    ' attribute, including the running totals, sees the override.
                                    xCuotaApagar.Attributes.GetNamedItem(sAttr).Value = xCuota.SelectSingleNode("/Cuotas/Cuota[@No='" & iCuotaPagar & "']/@" & sAttr).Value
                                Else 'Si es un concepto nuevo 
                                    ' Keys whose casing the derivation loses fall back to the raw
                                    ' key, e.g. "ValorMoraC" derives to "Valormorac", which XML
                                    ' attribute matching (case-sensitive) would not find.
                                    sAttr = sKey.Trim
                                    xCuotaApagar.Attributes.GetNamedItem(sAttr).Value = xCuota.SelectSingleNode("/Cuotas/Cuota[@No='" & iCuotaPagar & "']/@" & sAttr).Value
                                End If
                                ' A failed lookup, a non-numeric value or a duplicate name is
                                ' skipped silently, but an overwrite already made above is kept.
                                dicCuotas.Add(sAttr, xCuota.SelectSingleNode("/Cuotas/Cuota[@No='" & iCuotaPagar & "']").Attributes(sAttr).Value)
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
            End If

            sCuota = "<Cuota "
            ' If no row matched the installment number with state 1, 3, 4 or 5, xCuotaApagar is
            ' Nothing and this read throws; TVenta, Estado, DiasMoraC, ValorMoraC, Saldo,
            ' TotalOtrosCargos and TTitulo must all be present for the same reason.
            sCuota &= " Fondeador= """ & xCuotaApagar.Attributes.GetNamedItem("TVenta").Value & """"
            ' Only the loan name is XML-escaped; the other values are inserted as they are.
            sCuota &= " Descripcion= """ & System.Security.SecurityElement.Escape(prestamo.Nombre) & "Cuota " & iCuotaPagar & """"
            sCuota &= " Estado= """ & xCuotaApagar.Attributes.GetNamedItem("Estado").Value & """"
            sCuota &= " NoCuota= """ & iCuotaPagar & """"

            ' Due date is the start date plus the installment number in months, or one month fewer
            ' for a pending build: installment 3 adds three months, or two when bPendiente. In the
            ' format string, "/" is the culture's date separator.
            If bPendiente Then
                sCuota &= " FechaVencimiento= """ & prestamo.FechaInicial.AddMonths(iCuotaPagar - 1).ToString("yyyy/MM/dd") & """"
            Else
                sCuota &= " FechaVencimiento= """ & prestamo.FechaInicial.AddMonths(iCuotaPagar).ToString("yyyy/MM/dd") & """"
            End If

            If xCuotaApagar.Attributes.GetNamedItem("FechaVencimientoHabil") IsNot Nothing Then
                sCuota &= " FechaVencimientoHabil= """ & xCuotaApagar.Attributes.GetNamedItem("FechaVencimientoHabil").Value & """"
            End If
            ' The attribute's presence alone marks the last installment; its value is not read.
            If xCuotaApagar.Attributes.GetNamedItem("ULTCuota") IsNot Nothing Then sCuota &= " ULTCuota= ""TRUE"""

            Dim sAtributos As String = ""
            Dim dTotalCC As Double = 0
            Dim dTotalOC As Double = 0

            Dim dTotalImp As Double = 0


            For Each sKey As String In lConceptos.Keys
                ' Key "xTotalSeguro-True" drops its first character, lower-cases to "totalseguro",
                ' loses "total" and becomes "Seguro"; "Intereses" is mapped to "Interes". A key
                ' without a dash makes Split(...)(1) throw.
                Dim sAttr As String = sKey.Split("-")(0).Substring(1, sKey.Split("-")(0).Length - 1).ToLower.Trim
                sAttr = sAttr.Replace("total", "")
                Dim cfrst As Char = sAttr.First
                sAttr = cfrst.ToString.ToUpper + sAttr.Substring(1)
                Dim sTitulo As String = ""
                If sAttr.ToUpper.Trim = "INTERESES" Then sAttr = "Interes"
                ' A name containing "mad" is also tried with "MAD", e.g. "Xmad" as "XMAD", and the
                ' upper-case form wins when both exist.
                If xCuotaApagar.Attributes.GetNamedItem(sAttr) IsNot Nothing Or xCuotaApagar.Attributes.GetNamedItem(sAttr.Replace("mad", "MAD")) IsNot Nothing Then
                    If xCuotaApagar.Attributes.GetNamedItem(sAttr.Replace("mad", "MAD")) IsNot Nothing Then
                        sAttr = sAttr.Replace("mad", "MAD")
                    End If
                    If dicCuotas.Keys.Contains(sAttr) Then
                        ' Math.Round on a Decimal rounds halves to even, so 2.5 gives 2 and 3.5
                        ' gives 4; the override from dicCuotas is preferred over the row value.
                        sAtributos &= " " & sAttr & "=""" & Math.Round(dicCuotas(sAttr), 0) & """"
                    Else
                        sAtributos &= " " & sAttr & "=""" & Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem(sAttr).Value), 0) & """"
                    End If


                    If xCuotaApagar.Attributes.GetNamedItem(sAttr) IsNot Nothing Then
                        ' The text after the dash converts to Boolean and decides whether the
                        ' rounded amount joins the current installment total or the other-concepts
                        ' total.
                        If sKey.Split("-")(1) Then
                            If Not dicCuotas.Keys.Contains(sAttr) Then
                                dTotalCC += Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem(sAttr).Value), 0)
                            Else
                                dTotalCC += Math.Round(dicCuotas(sAttr), 0)
                            End If
                        Else
                            If Not dicCuotas.Keys.Contains(sAttr) Then
                                dTotalOC += Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem(sAttr).Value), 0)
                            Else
                                dTotalOC += Math.Round(dicCuotas(sAttr), 0)
                            End If
                        End If
                    End If
                End If
            Next

            sCuota &= sAtributos
            sCuota &= " CuotaCorriente= """ & dTotalCC & """"
            sCuota &= " DiasMoraC= """ & xCuotaApagar.Attributes.GetNamedItem("DiasMoraC").Value & """"
            sCuota &= " ValorMoraC= """ & xCuotaApagar.Attributes.GetNamedItem("ValorMoraC").Value & """"

            Dim dTotalMoraC As Decimal = 0
            dTotalMoraC += Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("ValorMoraC").Value), 0)
            sAtributos = ""
            For Each sKey As String In lMoraConceptos.Keys
                ' Mora keys lose "TOTAL" after upper-casing and then their first character, e.g.
                ' "xTotalS" gives "S", so DiasMoraS and ValorMoraS are looked up.
                Dim sAttr As String = sKey.ToUpper.Replace("TOTAL", "")
                sAttr = sAttr.Substring(1, sAttr.Length - 1)
                If xCuotaApagar.Attributes.GetNamedItem("DiasMora" & sAttr) IsNot Nothing Then
                    sAtributos &= " DiasMora" & sAttr & "= """ & Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("DiasMora" & sAttr).Value), 0) & """"
                End If
                If xCuotaApagar.Attributes.GetNamedItem("ValorMora" & sAttr) IsNot Nothing Then
                    sAtributos &= " ValorMora" & sAttr & "= """ & Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("ValorMora" & sAttr).Value), 0) & """"
                    dTotalMoraC += Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("ValorMora" & sAttr).Value), 0)
                End If
            Next
            '===Parametros Sumatoria Impuestos
            dTotalImp = getImpuestos(xCuotaApagar, xCuota, iCuotaPagar)

            sCuota &= sAtributos
            sCuota &= " ValorMoraCA= """ & dTotalMoraC & """"
            sCuota &= " DiasMoraTotal= """ & xCuotaApagar.Attributes.GetNamedItem("DiasMoraC").Value & """"
            sCuota &= " ValorMoraTotal= """ & dTotalMoraC & """"
            ' E.g. current 100000, other concepts 5000, late charges 2000 and taxes 1000 give
            ' CuotaTotal 106000.
            sCuota &= " CuotaTotal= """ & Math.Round(CDec(dTotalCC + dTotalOC + CDbl(dTotalMoraC) - dTotalImp), 0) & """"
            sCuota &= " VPagado= """ & 0 & """"
            sCuota &= " Pagado= """ & 3 & """"
            sCuota &= " OtrosConceptos= """ & dTotalOC & """"
            sCuota &= " Saldo= """ & Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("Saldo").Value), 0) & """"
            sCuota &= " TotalOtrosCargos= """ & Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("TotalOtrosCargos").Value), 0) & """"
            sCuota &= " TotalImpuestos= """ & dTotalImp & """"
            sCuota &= " TTitulo= """ & xCuotaApagar.Attributes.GetNamedItem("TTitulo").Value & """"

            sCuota &= " FecCuota= """ & iCuotaPagar & """ >"
            sCuota &= getImpuestosNodos(xCuotaApagar, xCuota, iCuotaPagar)
            sCuota &= "</Cuota>"

            ' Snapshot of the accumulated gross before this installment is added, so the final
            ' total can add only the difference.
            Dim dBrutoPrevio As Double = dTotalCapital + dTotalInteres + dTotalValorMora
            For Each sKey As String In lConceptos.Keys
                If Not sKey.Split("-")(1) Then dBrutoPrevio += lConceptos(sKey)
            Next
            For Each sKey As String In lMoraConceptos.Keys
                dBrutoPrevio += lMoraConceptos(sKey)
            Next
            iCuotaPagar += 1
            ' Counts installments processed across calls; the caller's iCuotaPagar is unchanged
            ' because it is passed by value.
            dTotalCuotasMora += 1
            dTotalCapital += Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("Capital").Value), 0)
            dTotalInteres += Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("Interes").Value), 0)

            Dim dTotalOtrosConcep As Double = 0
            Dim dTotalMora As Double = 0

            Dim dAuxDic As New Dictionary(Of String, Double)
            For Each sKey As String In lConceptos.Keys
                Dim sAttr As String = sKey.Split("-")(0).Substring(1, sKey.Split("-")(0).Length - 1).ToLower.Trim
                sAttr = sAttr.Replace("total", "")
                Dim cfrst As Char = sAttr.First
                sAttr = cfrst.ToString.ToUpper + sAttr.Substring(1)
                If sAttr.ToUpper.Trim = "INTERESES" Then sAttr = "Interes"
                If xCuotaApagar.Attributes.GetNamedItem(sAttr) IsNot Nothing Or xCuotaApagar.Attributes.GetNamedItem(sAttr.Replace("mad", "MAD")) IsNot Nothing Then
                    If xCuotaApagar.Attributes.GetNamedItem(sAttr.Replace("mad", "MAD")) IsNot Nothing Then
                        sAttr = sAttr.Replace("mad", "MAD")
                    End If
                    sAtributos &= " " & sAttr & "=""" & Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem(sAttr).Value), 0) & """"
                    If (xCuotaApagar.Attributes.GetNamedItem(sAttr) IsNot Nothing) Then
                        ' The new running value is the previous total plus this row's rounded
                        ' amount, which already includes any override written earlier.
                        dAuxDic.Add(sKey, lConceptos(sKey) + Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem(sAttr).Value), 0))
                    End If
                End If
            Next
            '====CAMBIA LA LISTA POR LOS TOTALES
            lConceptos.Clear()


            For Each k As String In dAuxDic.Keys
                lConceptos.Add(k, dAuxDic(k))
            Next
            '======================

            For Each sKey As String In lConceptos.Keys
                ' Only concepts flagged false (other concepts) feed the other-concepts total used
                ' in dTotalCuota.
                If Not CBool(sKey.Split("-")(1)) Then dTotalOtrosConcep += lConceptos(sKey)
            Next


            dAuxDic.Clear()
            For Each sKey As String In lMoraConceptos.Keys
                Dim sAttr As String = sKey.ToUpper.Replace("TOTAL", "")
                sAttr = sAttr.Substring(1, sAttr.Length - 1)
                If (xCuotaApagar.Attributes.GetNamedItem("ValorMora" & sAttr) IsNot Nothing) Then
                    ' Same rebuild for late-charge concepts: an entry is kept only if this row has
                    ' its ValorMora attribute.
                    dAuxDic.Add(sKey, lMoraConceptos(sKey) + Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("ValorMora" & sAttr).Value), 0))
                End If
            Next

            lMoraConceptos.Clear()

            For Each k As String In dAuxDic.Keys
                lMoraConceptos.Add(k, dAuxDic(k))
            Next

            For Each sKey As String In lMoraConceptos.Keys

                dTotalMora += lMoraConceptos(sKey)
            Next
            dTotalValorMora += Math.Round(CDec(xCuotaApagar.Attributes.GetNamedItem("ValorMoraC").Value), 0)
            ' dTotalCuota then grows by the new totals minus the snapshot and taxes. For example,
            ' a snapshot of capital 1000, interest 200 and one other concept of 50 is 1250. After
            ' a row with capital 1000, interest 180, the same concept 50 and current late charge
            ' 10, the totals are 2490, so dTotalCuota grows by 1240.
            dTotalDiasMora += CInt(xCuotaApagar.Attributes.GetNamedItem("DiasMoraC").Value)

            '###Total cuota
            dTotalCuota += dTotalCapital + dTotalInteres + dTotalOtrosConcep + dTotalValorMora + dTotalMora - dBrutoPrevio - dTotalImp

            Return sCuota
        Catch ex As Exception
            ' Totals and dictionaries changed before the failure are not rolled back, so a Nothing
            ' result can leave them partly updated.
            Return Nothing
        End Try
    End Function

End Class
