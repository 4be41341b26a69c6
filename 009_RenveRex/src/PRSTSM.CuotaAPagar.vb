' Settles a payment amount against a loan's overdue installments, and separately loads charge
' intervals from XML into a charge object. cuotaAPagar calls TraerCuotasPagar, which calls
' armarAmortizacionInicial to build a <Cuotas> document of installments whose due date is before
' the payment date, then adds late-interest and late-day attributes to the nodes it selects.
' cuotaAPagar takes the amount out of each selected node's charge attributes in a fixed priority
' and writes the leftover, counters and an XML snapshot into the shared PRSTMSSALDOS. It then
' passes the whole instance to prestamos_updSaldosP. All three steps read class state such as
' PRSTMSSALDOS, Plazo, FechaInicial, Interes and iCuota.
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports Trace
Imports Fachada
Imports PrisaDex

Partial Public Class PRSTSM

    ''' <summary>
    ''' Spends dValor across the selected installment nodes, changing their attribute values in
    ''' place, then records the outcome on PRSTMSSALDOS. No Return statement is reached, so the call
    ''' yields Nothing; its effects are the changes to PRSTMSSALDOS and the update call at the end.
    ''' </summary>
    Public Function cuotaAPagar(ByVal ddFecha As DateTime, ByVal dValor As Double) As XmlDocument
        Dim sTipoPago As String = " PAGO ADICIONAL"
        Dim xmlDocYO As New XmlDocument
        Dim iNumeroCuotaAPagar As Integer
        Dim iContCuotas As Integer = 0
        Dim iContC As Integer = 0
        Dim dCapitalVencido As Double = 0
        Dim dSaldoCapital As Double = 0
        Dim sIntervaloCargos As String = String.Empty
        ' Built before any work but used only by the final prestamos_updSaldosP call.
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)

        If PRSTMSSALDOS IsNot Nothing Then
            ' The installment being paid is the next one after those already paid; without
            ' PRSTMSSALDOS the number stays 0 and no Numero compare below will match it.
            iNumeroCuotaAPagar = PRSTMSSALDOS.Cpagadas + 1 ' .siguienteCuota
        End If

        '**** Traer las cuotas pagar y quitarles la mora *****
        xmlDocYO = TraerCuotasPagar(ddFecha)

        ' The branch decides the order in which charges absorb the money; only the upper-cased
        ' sTipoPago is compared with the two literal labels.
        Select Case sTipoPago.ToUpper
            Case "PAGO ADICIONAL"
                sIntervaloCargos = "<Cuotas>"

                ' iContCuotas counts nodes entered, and the loop stops at the start of a node once
                ' dValor is used up. The count is compared with the node total after the loop to
                ' tell a full payment from a partial one.
                For Each xI As XmlNode In xmlDocYO.SelectNodes("/Cuotas")
                    If dValor = 0 Then
                        Exit For
                    End If

                    iContCuotas += 1

                    '**** Traer el interes capital de la cuota a pagar **** 
                    If xI.Attributes("Numero") IsNot Nothing Then
                        ' Takes the Capital of the installment numbered iNumeroCuotaAPagar before
                        ' any deduction. Any other numbered node resets it to 0, so the last node
                        ' carrying a Numero decides what is later taken off SaldoCapital.
                        If xI.Attributes("Numero").Value = iNumeroCuotaAPagar AndAlso xI.Attributes("Capital") IsNot Nothing Then
                            dSaldoCapital = CDbl(xI.Attributes("Capital").Value)
                        Else
                            dSaldoCapital = 0
                        End If
                    End If

                    ' Each charge follows the same rule. If the amount is larger, the charge is
                    ' zeroed and subtracted. Otherwise the charge keeps the shortfall and dValor
                    ' becomes 0, so later charges are skipped. Example: dValor 100, Aporte 30
                    ' gives Aporte 0 and dValor 70. Then Seguro 80 gives Seguro 10 and dValor 0.
                    If xI.Attributes("Aporte") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Aporte").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Aporte").Value)
                            xI.Attributes("Aporte").Value = 0
                        Else
                            xI.Attributes("Aporte").Value -= dValor
                            dValor = 0
                        End If
                    End If


                    If xI.Attributes("Seguro") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Seguro").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Seguro").Value)
                            xI.Attributes("Seguro").Value = 0
                        Else
                            xI.Attributes("Seguro").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    If xI.Attributes("Interes") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Interes").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Interes").Value)
                            xI.Attributes("Interes").Value = 0
                        Else
                            xI.Attributes("Interes").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    If xI.Attributes("Capital") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Capital").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Capital").Value)
                            xI.Attributes("Capital").Value = 0
                        Else
                            xI.Attributes("Capital").Value -= dValor
                            ' Only a partly covered Capital adds its unpaid rest to the overdue
                            ' capital total.
                            dCapitalVencido += CDbl(xI.Attributes("Capital").Value)
                            dValor = 0
                        End If
                    End If

                    ' iContC counts the charges that received money on this node. The node is
                    ' copied into the snapshot only when fewer than all four were touched.
                    If iContC < 4 Then
                        sIntervaloCargos += xI.OuterXml
                    End If

                    iContC = 0

                    ' FechaPago is appended after the OuterXml copy was taken, so the snapshot
                    ' string does not carry it.
                    Dim attrE As XmlAttribute = xmlDocYO.CreateAttribute("FechaPago")
                    attrE.Value = CDate(ddFecha)
                    xI.Attributes.Append(attrE)
                Next

                sIntervaloCargos += "</Cuotas>"
            Case "PAGO ACTUAL"

                sIntervaloCargos = "<Cuotas>"

                For Each xI As XmlNode In xmlDocYO.SelectNodes("/Cuotas")
                    If dValor = 0 Then
                        Exit For
                    End If

                    iContCuotas += 1

                    '**** Traer el interes capital de la cuota a pagar **** 
                    If xI.Attributes("Numero") IsNot Nothing Then
                        If xI.Attributes("Numero").Value = iNumeroCuotaAPagar AndAlso xI.Attributes("Capital") IsNot Nothing Then
                            dSaldoCapital = CDbl(xI.Attributes("Capital").Value)
                        Else
                            dSaldoCapital = 0
                        End If
                    End If

                    'pagamos intereses de mora
                    If xI.Attributes("InteresesMora") IsNot Nothing AndAlso dValor > 0 Then
                        ' The full late interest is added to InteresesCapital before any of it is
                        ' paid, and PRSTMSSALDOS is created if it is missing.
                        If PRSTMSSALDOS IsNot Nothing Then
                            PRSTMSSALDOS.InteresesCapital += CDbl(xI.Attributes("InteresesMora").Value)
                        Else
                            PRSTMSSALDOS = New PrestamosSdos
                            PRSTMSSALDOS.InteresesCapital = CDbl(xI.Attributes("InteresesMora").Value)
                        End If

                        iContC += 1
                        ' In this branch money goes first to late interest, then to contribution,
                        ' insurance, guarantee, current interest and finally capital.
                        If (dValor - CDbl(xI.Attributes("InteresesMora").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("InteresesMora").Value)
                            xI.Attributes("InteresesMora").Value = 0
                        Else
                            xI.Attributes("InteresesMora").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    'pagamos aportes
                    If xI.Attributes("Aporte") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Aporte").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Aporte").Value)
                            xI.Attributes("Aporte").Value = 0
                        Else
                            xI.Attributes("Aporte").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    'pagamos seguros
                    If xI.Attributes("Seguro") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Seguro").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Seguro").Value)
                            xI.Attributes("Seguro").Value = 0
                        Else
                            xI.Attributes("Seguro").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    'pagamos el aval
                    If xI.Attributes("Aval") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Aval").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Aval").Value)
                            xI.Attributes("Aval").Value = 0
                        Else
                            xI.Attributes("Aval").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    'pagamos el interes corriente
                    If xI.Attributes("Interes") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Interes").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Interes").Value)
                            xI.Attributes("Interes").Value = 0
                        Else
                            xI.Attributes("Interes").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    'por ultimo al capital
                    If xI.Attributes("Capital") IsNot Nothing AndAlso dValor > 0 Then
                        iContC += 1
                        If (dValor - CDbl(xI.Attributes("Capital").Value)) > 0 Then
                            dValor = dValor - CDbl(xI.Attributes("Capital").Value)
                            xI.Attributes("Capital").Value = 0
                            dCapitalVencido += CDbl(xI.Attributes("Capital").Value)
                        Else
                            xI.Attributes("Capital").Value -= dValor
                            dValor = 0
                        End If
                    End If

                    ' Six charges can be touched here, so a node is snapshotted whenever at least
                    ' one of them got no money.
                    If iContC < 5 Then
                        sIntervaloCargos += xI.OuterXml
                    End If

                    iContC = 0

                    Dim attrE As XmlAttribute = xmlDocYO.CreateAttribute("FechaPago")
                    attrE.Value = CDate(ddFecha)
                    xI.Attributes.Append(attrE)
                Next

                sIntervaloCargos += "</Cuotas>"
        End Select

        ' Whatever is left of the amount becomes the balance in favour. This also guarantees
        ' PRSTMSSALDOS exists for the lines that follow.
        If PRSTMSSALDOS IsNot Nothing Then
            PRSTMSSALDOS.SaldoAFavor = dValor
        Else
            PRSTMSSALDOS = New PrestamosSdos
            PRSTMSSALDOS.SaldoAFavor = dValor
        End If

        ' Equal counts mean the loop did not stop early: one more installment is counted paid and
        ' caused, and the captured capital is deducted. If no nodes were selected, both counts are
        ' 0 and this branch is taken.
        If iContCuotas = xmlDocYO.SelectNodes("/Cuotas").Count Then
            PRSTMSSALDOS.FechaUltimoPago = ddFecha
            PRSTMSSALDOS.Cpagadas += 1
            PRSTMSSALDOS.Ccausadas += 1
            PRSTMSSALDOS.SaldoCapital -= dSaldoCapital
        Else
            ' On a partial payment, the nodes reached become the overdue count and the unpaid
            ' capital is recorded.
            PRSTMSSALDOS.FechaUltimoPago = ddFecha
            PRSTMSSALDOS.Cvencidas = iContCuotas
            PRSTMSSALDOS.CapitalVencido = dCapitalVencido
        End If

        ' The assembled <Cuotas> string replaces the previous SCActual.
        PRSTMSSALDOS.SCActual = sIntervaloCargos

        ' The whole instance, with its updated PRSTMSSALDOS, is handed to the FRNLorrinix created
        ' for gsIdLorrinix.
        oLorrinix.prestamos_updSaldosP(Me)

    End Function

    ''' <summary>
    ''' Returns the amortization document with late attributes added. If PRSTMSSALDOS or its
    ''' SCActual is missing, or SCActual converts to 0, it returns a new XmlDocument with no root,
    ''' and callers' SelectNodes then finds nothing.
    ''' </summary>
    Private Function TraerCuotasPagar(ByVal ddFecha As DateTime) As XmlDocument
        Dim xmlDocYO As New XmlDocument
        Dim xmlDocAM As New XmlDocument

        If PRSTMSSALDOS IsNot Nothing AndAlso PRSTMSSALDOS.SCActual IsNot Nothing AndAlso CDbl(PRSTMSSALDOS.SCActual) <> 0 Then
            xmlDocAM = armarAmortizacionInicial(ddFecha)

            '**** Traer las cuotas pagar *****
            For Each xI As XmlNode In xmlDocAM.SelectNodes("/Cuotas")
                If xI.Attributes("Fecha") IsNot Nothing AndAlso xI.Attributes("Capital") IsNot Nothing Then
                    Dim attrE As XmlAttribute = xmlDocAM.CreateAttribute("InteresesMora")
                    Dim attrF As XmlAttribute = xmlDocAM.CreateAttribute("DiasMora")
                    Dim dFChVenc As Date = New Date(xI.Attributes("Fecha").Value)
                    Dim dCapitalCuota As Double = xI.Attributes("Capital").Value

                    'medimos la mora de la cuota que se esta leyendo
                    attrF.Value = DateDiff(DateInterval.Day, ddFecha, dFChVenc)
                    xI.Attributes.Append(attrF)
                    ' Late interest is Interes times the installment capital, divided by 30, times
                    ' the day count measured from ddFecha to the due date. Example: Interes 0.02,
                    ' capital 300000 and a count of 15 give 0.02*300000/30*15 = 3000.
                    attrE.Value = Interes * dCapitalCuota / 30 * DateDiff(DateInterval.Day, ddFecha, dFChVenc)
                    xI.Attributes.Append(attrE)
                End If
            Next
        End If

        Return xmlDocAM
    End Function

    ''' <summary>
    ''' Builds the &lt;Cuotas&gt; XML by string concatenation, one &lt;Cuota&gt; per unpaid
    ''' installment already due before ddFecha.
    ''' </summary>
    Private Function armarAmortizacionInicial(ByVal ddFecha As DateTime) As XmlDocument
        Dim xmlDoc As New XmlDocument
        Dim iNumeroCuotaAPagar As Integer
        If PRSTMSSALDOS IsNot Nothing Then
            iNumeroCuotaAPagar = PRSTMSSALDOS.Cpagadas + 1 ' .siguienteCuota
        End If

        Dim sDatosPrstmstmp As String = "<Cuotas>"

        ' Starts at Cpagadas+1 and stops at Plazo-1, and each due date is FechaInicial plus iCnt+1
        ' months. Example: with Cpagadas 2 and Plazo 6, iCnt runs 3 to 5, giving elements Numero 4
        ' to 6 due 4 to 6 months out, each kept only if that date is before ddFecha.
        For iCnt = iNumeroCuotaAPagar To Plazo - 1
            If FechaInicial.AddMonths(iCnt + 1) < ddFecha Then
                sDatosPrstmstmp = sDatosPrstmstmp & "<Cuota"
                ' Chr(34) wraps each value in double quotes. Dates are written as yyyy/MM/dd, and
                ' the charge amounts come from calcularCuota, iCuota and calcularCuotaE.
                sDatosPrstmstmp = sDatosPrstmstmp & " Numero =" & Chr(34) & iCnt + 1 & Chr(34)
                sDatosPrstmstmp = sDatosPrstmstmp & " Fecha =" & Chr(34) & Microsoft.VisualBasic.Format(FechaInicial.AddMonths(iCnt + 1), "yyyy/MM/dd") & Chr(34)
                sDatosPrstmstmp = sDatosPrstmstmp & " Capital =" & Chr(34) & calcularCuota() & Chr(34)
                sDatosPrstmstmp = sDatosPrstmstmp & " Interes =" & Chr(34) & iCuota & Chr(34)
                sDatosPrstmstmp = sDatosPrstmstmp & " Seguro =" & Chr(34) & calcularCuotaE("Seguro", False, -1, -1) & Chr(34)
                sDatosPrstmstmp = sDatosPrstmstmp & " Aporte =" & Chr(34) & calcularCuotaE("Aporte", False, -1, -1) & Chr(34)
                sDatosPrstmstmp = sDatosPrstmstmp & " Aval =" & Chr(34) & calcularCuotaE("Aval", False, -1, -1) & Chr(34)
                sDatosPrstmstmp = sDatosPrstmstmp & "/>"
            End If
        Next

        sDatosPrstmstmp = sDatosPrstmstmp & "</Cuotas>"

        ' When no installment is due, this parses an empty <Cuotas> root.
        xmlDoc.LoadXml(sDatosPrstmstmp)

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Converts an &lt;INTERVALO&gt; node into a List(Of PrstmsCargoIntervalo) and stores it on the
    ''' caller's charge object.
    ''' </summary>
    Public Sub cargarIntervalos(ByRef oPrestamoCargo As PrestamosCargos, ByVal xIntervalo As XmlNode)
        Try
            we7Trace.GetInstance.escribir(1, "cargarIntervalos", "Entro")
            Dim oList As New List(Of PrstmsCargoIntervalo)
            Dim serializerIntervalo As New XmlSerializer(oList.GetType)
            ' XmlSerializer expects a List(Of T) root named ArrayOf plus the type name and
            ' elements named after the type, so the tags are renamed to match. The replacements
            ' are case-sensitive and only match a bare <INTERVALO> tag.
            Dim stringReaderIntervalo As New System.IO.StringReader(xIntervalo.OuterXml.Replace("<INTERVALO>", "<ArrayOfPrstmsCargoIntervalo xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema'>").Replace("</INTERVALO>", "</ArrayOfPrstmsCargoIntervalo>").Replace("PRSTMSCARGOINTERVALO", "PrstmsCargoIntervalo"))
            Dim xmlReaderIntervalo As New XmlTextReader(stringReaderIntervalo)
            oList = serializerIntervalo.Deserialize(xmlReaderIntervalo)
            oPrestamoCargo.IntervalosCargos = oList
            we7Trace.GetInstance.escribir(1, "cargarIntervalos", "Salio")
        Catch ex As Exception
            ' Errors are only traced and not rethrown, so on failure IntervalosCargos is left as
            ' it was.
            we7Trace.GetInstance.escribir(1, "cargarIntervalos", "Error Excepcion: " & ex.Message)
        End Try

    End Sub

End Class
