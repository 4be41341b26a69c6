' Applies part of a payment amount to one concept of a loan installment, such as sanctions,
' contribution, insurance, guarantee, interest or capital, and returns whether the concept was
' recognised. Each call reads the amounts due from the installment node, writes what was covered
' into the accounting node and into the node two levels above it, and reduces the remaining
' payment held in dValorPago by reference. Callers apply concepts one after another, passing the
' same dValorPago and xPagoContabilidad each time. The running PRSTMSSALDOS balances and the
' oDetalle movement list are shared between calls and keep changing across the whole sequence.
' Passing bFirst on the first call of a sequence gives that sequence a fresh detail list.
Imports PrisaDex

Partial Public Class PRSTSM

    ''' <summary>
    ''' sConcepto picks the branch after upper-casing, but it is also used unchanged as an attribute
    ''' name on both nodes, so it must be spelled exactly as those attributes are. The method covers
    ''' as much of the concept as dValorPago allows. When it can only cover part, it posts that
    ''' part, sets dValorPago to 0 and clears bPagaCuotaCompleta, which the caller can read to stop
    ''' applying further concepts.
    ''' </summary>
    Function barrerConcepto(sConcepto As String, bAplicaSF As Boolean, iCuotaPendiente As Integer, ByRef bPagaCuotaCompleta As Boolean, xNodeP As Xml.XmlNode, ByRef dValorPago As Decimal, ByRef xPagoContabilidad As Xml.XmlNode, Optional bFirst As Boolean = False) As Boolean
        ' Each recognised concept sets this to True, so False is returned only when sConcepto
        ' matches none of the cases.
        Dim bContinue As Boolean = False
        ' Replacing oDetalle drops the detail lines from any earlier sequence. Calls made without
        ' bFirst keep appending to whatever list already exists.
        If bFirst Then
            oDetalle = New ADetalle
        End If
        ' ToUpper makes the match case-insensitive. For example, "Aporte" and "APORTES" both reach
        ' the contribution branch.
        Select Case sConcepto.ToUpper
            ' Sanctions are handled only when they can be paid in full. If dValorPago is smaller
            ' than TotalSanciones, nothing is posted and dValorPago is left as it was. No detail
            ' lines or paid totals are recorded for this concept.
            Case "TOTALSANCIONES"
                ' The attribute text is converted with CDec on every read, so a missing attribute
                ' or a non-numeric value raises an error instead of being treated as zero.
                If CDec(xNodeP.Attributes.GetNamedItem("TotalSanciones").Value) > 0 Then
                    If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("TotalSanciones").Value) Then
                        ' The full amount due for this concept is copied into the accounting
                        ' node's attribute of the same name.
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        ' ParentNode.ParentNode is the grandparent of the accounting node and
                        ' collects totals across the payment. The += on attribute text adds the
                        ' amount as a number and writes the sum back as text.
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalSanciones").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        ' The amount due is consumed from the payment, and the remainder is passed
                        ' on to the next concept. For example, a payment of 500 with 120 in
                        ' sanctions leaves 380.
                        dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("TotalSanciones").Value)
                        ' When the payment is being funded from a credit balance, that balance is
                        ' reduced by the same amount, with 0 as the lowest value. For example, a
                        ' credit balance of 80 against sanctions of 120 becomes 0, not -40.
                        If bAplicaSF Then
                            If PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("TotalSanciones").Value) Then
                                PRSTMSSALDOS.SaldoAFavor -= CDec(xNodeP.Attributes.GetNamedItem("TotalSanciones").Value)
                            Else
                                PRSTMSSALDOS.SaldoAFavor = 0
                            End If
                        End If
                    End If
                End If
                ' The case counts as handled even when the amount due was zero or could not be
                ' paid in full.
                bContinue = True
            ' A zero or negative Aporte skips all posting, but the concept is still reported as
            ' handled.
            Case "APORTE", "APORTES"
                If CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value) > 0 Then
                    ' In the full-payment branch, with Aporte 100 and dValorPago 250, the
                    ' remaining payment becomes 150, APAGADO grows by 100, and a "APAGADO" DB line
                    ' of 100 is added for this installment number and due date.
                    If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value) Then
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Aporte").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value)
                        If bAplicaSF Then
                            If PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value) Then
                                PRSTMSSALDOS.SaldoAFavor -= CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value)
                            Else
                                PRSTMSSALDOS.SaldoAFavor = 0
                            End If
                        End If
                        ' APAGADO accumulates every contribution amount paid across calls, in both
                        ' the full-payment and the partial-payment branch.
                        PRSTMSSALDOS.APAGADO += CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value)
                        ' Each detail line carries the balance name, a DB or CR side, the amount,
                        ' the installment number and the due date taken from the installment node.
                        ' The other arguments are passed as fixed empty strings or "0" in every
                        ' call in this method.
                        oDetalle.addValor("APAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        ' The SCAA balance is credited with the full contribution only while it is
                        ' positive. Because the whole amount is subtracted, the balance can end up
                        ' below zero.
                        If PRSTMSSALDOS.SCAA > 0 Then
                            PRSTMSSALDOS.SCAA -= CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value)
                            oDetalle.addValor("SCAA", "CR", CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                    Else
                        ' The partial-payment branch treats the installment passed as
                        ' iCuotaPendiente differently from any other installment.
                        If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                            ' For an installment other than the pending one, the unpaid shortfall
                            ' is added to SCAA. For example, with Aporte 100, dValorPago 40,
                            ' NoCuota 3 and iCuotaPendiente 5, SCAA grows by 60 and a DB line of
                            ' 60 is written.
                            PRSTMSSALDOS.SCAA += (CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value) - dValorPago)
                            oDetalle.addValor("SCAA", "DB", CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value) - dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        Else
                            ' For the pending installment, SCAA is reduced by what was actually
                            ' paid instead. With the same figures and NoCuota 5, SCAA drops by 40
                            ' and a CR line of 40 is written.
                            PRSTMSSALDOS.SCAA -= dValorPago
                            oDetalle.addValor("SCAA", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                        ' The accounting node records only the amount actually paid, which here is
                        ' the whole remaining payment, and not the amount due.
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = dValorPago
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Aporte").Value += CDec(dValorPago)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        PRSTMSSALDOS.APAGADO += dValorPago
                        oDetalle.addValor("APAGADO", "DB", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        ' The whole remaining payment has been used up, so any concept applied
                        ' after this call sees zero. If it is called with zero, the non-pending
                        ' path adds its full amount to its balance and writes zero-value paid
                        ' lines.
                        dValorPago = 0
                        ' In the partial-payment case the credit balance is emptied outright
                        ' rather than reduced by the amount paid.
                        If bAplicaSF Then
                            PRSTMSSALDOS.SaldoAFavor = 0
                        End If
                        ' This flag is only ever cleared here, never set to True. Its starting
                        ' value therefore comes from the caller and must be reset by the caller.
                        bPagaCuotaCompleta = False
                    End If
                End If
                bContinue = True
            ' Insurance follows the same full-payment and partial-payment pattern as the
            ' contribution, using SPAGADO as the paid total and SCAS as the balance.
            Case "SEGURO", "SEGUROS"
                If CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value) > 0 Then
                    If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value) Then
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Seguro").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value)
                        If bAplicaSF Then
                            If PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value) Then
                                PRSTMSSALDOS.SaldoAFavor -= CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value)
                            Else
                                PRSTMSSALDOS.SaldoAFavor = 0
                            End If
                        End If
                        ' When the installment has no interest, contribution or capital, the
                        ' amount left after insurance is logged as a "SaldoAFavor" CR line. The
                        ' line is written even if that leftover is zero.
                        If CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) = 0 AndAlso CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value) = 0 AndAlso CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) = 0 Then
                            oDetalle.addValor("SaldoAFavor", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If

                        PRSTMSSALDOS.SPAGADO += CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value)
                        oDetalle.addValor("SPAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        ' As with SCAA, SCAS is credited only while it is positive, and the full
                        ' insurance amount is subtracted even if that takes it below zero.
                        If PRSTMSSALDOS.SCAS > 0 Then
                            PRSTMSSALDOS.SCAS -= CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value)
                            oDetalle.addValor("SCAS", "CR", CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                    Else
                        ' For a non-pending installment, the unpaid insurance shortfall is added
                        ' to SCAS. For the pending installment, SCAS is reduced by the amount
                        ' paid.
                        If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                            PRSTMSSALDOS.SCAS += (CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value) - dValorPago)
                            oDetalle.addValor("SCAS", "DB", CDec(xNodeP.Attributes.GetNamedItem("Seguro").Value) - dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        Else
                            PRSTMSSALDOS.SCAS -= dValorPago
                            oDetalle.addValor("SCAS", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = dValorPago
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Seguro").Value += CDec(dValorPago)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        PRSTMSSALDOS.SPAGADO += dValorPago
                        oDetalle.addValor("SPAGADO", "DB", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        dValorPago = 0
                        If bAplicaSF Then
                            PRSTMSSALDOS.SaldoAFavor = 0
                        End If
                        bPagaCuotaCompleta = False
                    End If
                End If
                bContinue = True
            ' The guarantee concept uses AVPAGADO as the paid total and SCAAV as the balance, with
            ' the same branching as insurance.
            Case "AVAL"
                If CDec(xNodeP.Attributes.GetNamedItem("Aval").Value) > 0 Then
                    If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Aval").Value) Then
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Aval").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("Aval").Value)
                        If bAplicaSF Then
                            If PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("Aval").Value) Then
                                PRSTMSSALDOS.SaldoAFavor -= CDec(xNodeP.Attributes.GetNamedItem("Aval").Value)
                            Else
                                PRSTMSSALDOS.SaldoAFavor = 0
                            End If
                        End If
                        ' This is the same leftover rule as for insurance. With no interest,
                        ' contribution or capital due, what remains of the payment after the
                        ' guarantee is logged as a "SaldoAFavor" credit.
                        If CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) = 0 AndAlso CDec(xNodeP.Attributes.GetNamedItem("Aporte").Value) = 0 AndAlso CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) = 0 Then
                            oDetalle.addValor("SaldoAFavor", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                        PRSTMSSALDOS.AVPAGADO += CDec(xNodeP.Attributes.GetNamedItem("Aval").Value)
                        oDetalle.addValor("AVPAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem("Aval").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        ' SCAAV is reduced by the full guarantee amount only when it is currently
                        ' positive.
                        If PRSTMSSALDOS.SCAAV > 0 Then
                            PRSTMSSALDOS.SCAAV -= CDec(xNodeP.Attributes.GetNamedItem("Aval").Value)
                            oDetalle.addValor("SCAAV", "CR", CDec(xNodeP.Attributes.GetNamedItem("Aval").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                    Else
                        ' For a non-pending installment, SCAAV grows by the part of the guarantee
                        ' left unpaid. For the pending one, it is reduced by the amount paid.
                        If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                            PRSTMSSALDOS.SCAAV += (CDec(xNodeP.Attributes.GetNamedItem("Aval").Value) - dValorPago)
                            oDetalle.addValor("SCAAV", "DB", CDec(xNodeP.Attributes.GetNamedItem("Aval").Value) - dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        Else
                            PRSTMSSALDOS.SCAAV -= dValorPago
                            oDetalle.addValor("SCAAV", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = dValorPago
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Aval").Value += CDec(dValorPago)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        PRSTMSSALDOS.AVPAGADO += dValorPago
                        oDetalle.addValor("AVPAGADO", "DB", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        dValorPago = 0
                        If bAplicaSF Then
                            PRSTMSSALDOS.SaldoAFavor = 0
                        End If
                        bPagaCuotaCompleta = False
                    End If
                End If
                bContinue = True
            ' Interest uses IPAGADO and SCAI in the same way as the contribution. The accounting
            ' totals it updates differ between its two branches.
            Case "INTERESES", "INTERES"
                If CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) > 0 Then
                    If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) Then
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        ' When interest is paid in full, the amount is added to TotalC and
                        ' TotalCCorriente on the accounting node and on its grandparent. The
                        ' grandparent's "Interes" attribute is not changed in this branch.
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalCCorriente").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                        If bAplicaSF Then
                            If PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) Then
                                PRSTMSSALDOS.SaldoAFavor -= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                            Else
                                PRSTMSSALDOS.SaldoAFavor = 0
                            End If
                        End If
                        PRSTMSSALDOS.IPAGADO += CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                        oDetalle.addValor("IPAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        If PRSTMSSALDOS.SCAI > 0 Then
                            PRSTMSSALDOS.SCAI -= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                            oDetalle.addValor("SCAI", "CR", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                    Else
                        ' For a non-pending installment, SCAI grows by the unpaid interest. For
                        ' the pending installment, SCAI is reduced by what was paid.
                        If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                            PRSTMSSALDOS.SCAI += (CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dValorPago)
                            oDetalle.addValor("SCAI", "DB", CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) - dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        Else
                            PRSTMSSALDOS.SCAI -= dValorPago
                            oDetalle.addValor("SCAI", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                        ' In the partial-payment branch, the paid interest goes to TotalC and to
                        ' the grandparent's "Interes" attribute, and TotalCCorriente is not
                        ' touched.
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = dValorPago
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Interes").Value += CDec(dValorPago)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        PRSTMSSALDOS.IPAGADO += dValorPago
                        oDetalle.addValor("IPAGADO", "DB", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        dValorPago = 0
                        If bAplicaSF Then
                            PRSTMSSALDOS.SaldoAFavor = 0
                        End If
                        bPagaCuotaCompleta = False
                    End If
                End If
                bContinue = True
            ' Capital uses KPAGADO and SCAK in the same way as the contribution.
            Case "CAPITAL"
                ' The Decimal is converted to a Boolean here, so the branch runs for any nonzero
                ' Capital, including a negative one. The other concepts require the amount to be
                ' greater than zero.
                If CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) Then
                    If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) Then
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalCCorriente").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value += CDec(xNodeP.Attributes.GetNamedItem(sConcepto).Value)
                        dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                        If bAplicaSF Then
                            If PRSTMSSALDOS.SaldoAFavor >= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) Then
                                PRSTMSSALDOS.SaldoAFavor -= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                            Else
                                PRSTMSSALDOS.SaldoAFavor = 0
                            End If
                        End If
                        ' After capital is paid in full, the leftover payment is always logged as
                        ' a "SaldoAFavor" credit, even when it is zero. For example, Capital 300
                        ' against a payment of 350 logs a credit of 50.
                        oDetalle.addValor("SaldoAFavor", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        PRSTMSSALDOS.KPAGADO += CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                        oDetalle.addValor("KPAGADO", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        ' SCAK is credited with the full capital amount only while it is positive,
                        ' and it can end up below zero.
                        If PRSTMSSALDOS.SCAK > 0 Then
                            PRSTMSSALDOS.SCAK -= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                            oDetalle.addValor("SCAK", "CR", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value), "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                    Else
                        ' For a non-pending installment, the unpaid capital is added to SCAK as a
                        ' debit. For the pending one, SCAK is reduced by the partial payment as a
                        ' credit.
                        If CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value) <> iCuotaPendiente Then
                            PRSTMSSALDOS.SCAK += (CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago)
                            oDetalle.addValor("SCAK", "DB", CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) - dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        Else
                            PRSTMSSALDOS.SCAK -= dValorPago
                            oDetalle.addValor("SCAK", "CR", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        End If
                        ' Only the partial capital payment is recorded on the accounting node. The
                        ' grandparent's TotalC and "Capital" attributes both grow by the same
                        ' amount.
                        xPagoContabilidad.Attributes.GetNamedItem(sConcepto).Value = dValorPago
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("Capital").Value += CDec(dValorPago)
                        xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value += CDec(dValorPago)
                        PRSTMSSALDOS.KPAGADO += dValorPago
                        oDetalle.addValor("KPAGADO", "DB", dValorPago, "", CInt(xNodeP.Attributes.GetNamedItem("NoCuota").Value), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                        ' The payment is exhausted here, so later concepts in the same sequence
                        ' find nothing left to apply.
                        dValorPago = 0
                        If bAplicaSF Then
                            PRSTMSSALDOS.SaldoAFavor = 0
                        End If
                        bPagaCuotaCompleta = False
                    End If
                End If
                bContinue = True
        End Select
        ' The caller gets True for any recognised concept, whether it was paid in full, paid in
        ' part or not due at all. Whether the payment ran out has to be read from dValorPago and
        ' bPagaCuotaCompleta.
        Return bContinue
    End Function

End Class
