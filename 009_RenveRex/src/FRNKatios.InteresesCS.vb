' Computes interest-style mora charges for a loan's instalments and writes them into the
' instalment nodes of the amortization XML. The charges run over the days from a start date to a
' cutoff date, and the cutoff and a payment reference come from the parameter document. Product
' configuration, either the loan's own or one loaded by product, supplies the mora rules, the
' payment-application references and the business-day flag. Fund concepts or PagoCuota rules then
' give a dictionary of bases keyed NOMBRE-SIGLA-VALOR. The walk over consecutive instalment
' numbers from iCuotaPagar prices each base with a rate picked by VALOR and a formula picked by
' the configured method. The class fields oFestivos, gsFFestivo and oloParametros are shared with
' the holiday check and the MORAANUAL rounding.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Math
Imports PrisaDex
Imports KTSStore
Imports System.Web
Imports System.Web.Services

Partial Public Class FRNKatios
    ''' <summary>
    ''' The Cuota nodes under PRESTAMO/AmortizacionAlDia in xAmortizacion are read and updated in
    ''' place, and the function assigns no return value. xParametros supplies the FPG, REF and
    ''' optional AMR attributes. oCmdEjecutar, when given, is passed to the concept and usury
    ''' lookups.
    ''' </summary>
    Function calcularInteresesCS(ByRef xAmortizacion As XmlDocument, ByVal xParametros As XmlDocument, ByVal iCuotaPagar As Int32, ByVal dFechaVencimiento As Date, _
                                ByVal oPrestamo As PRSTSM, Optional ByVal oCmdEjecutar As SqlCommand = Nothing)
        Dim Interes As Decimal
        ' Encontro is set once any FechaVencimiento is read and is never reset, so it stays True
        ' for every later instalment in the walk.
        Dim Encontro As Boolean
        ' bIncluirHabiles keeps its default False unless the product's PAGOS element carries a
        ' DHABILES attribute.
        Dim bIncluirHabiles As Boolean
        Dim iValiParam As Integer = 0

        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrestamo.Ctivo, "calcularInteresesCS inicio")
        ' FPG and REF must both exist. If either is missing, iValiParam stays 0 and the function
        ' only writes its start and end trace entries.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") Is Nothing OrElse xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then

        Else
            iValiParam = 1
        End If

        ' iValiParam is an Integer used as a condition, so any nonzero value passes.
        If iValiParam Then
            ' A blank REF skips the whole calculation, and no instalment attribute is touched.
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim <> "" Then ' se envia vacio cuando en el proceso de intereses diarios se calcula y causa
                ' Visual Basic's implicit String-to-Date conversion turns the FPG text into a Date
                ' under the current culture. That date caps every day count below.
                Dim dFechaMaxPagoAplica As Date = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
                Dim sNomreRef As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText

                Dim dFechaUPLPagoRef As Date
                Dim dFechaFinal As Date
                Dim dSeguro As Decimal = oPrestamo.calcularCuotaE("SEGURO", False, -1, -1)
                Dim xIntereses As New XmlDocument
                ' This configuration value picks the formula in every pricing switch below. It is
                ' compared after Trim and ToUpper against LINEAL, FINANCIERO, MORAANUAL or
                ' anything else.
                Dim sMetodoCalculoMPE As String = getConfiguracionCalculoFinanciero()
                Dim PerDiasCalculoAux As String = getConfiguracionCalculoFinanciero()
                ' Holds the bases to charge, keyed NOMBRE-SIGLA-VALOR, where the third part picks
                ' the rate rule. The parts are read back by Split("-") position, so a name or
                ' sigla containing '-' would shift them.
                Dim DCapitales As New Dictionary(Of String, Decimal)
                ' Running sum of the amounts written for one instalment. It feeds ValorMoraTotal
                ' and CuotaTotal, then goes back to 0 before the next instalment.
                Dim dValorAmortPagIntMoraDiasApl As Decimal = 0
                Dim XDValorMora As New XmlDocument
                Dim sMoraTodoCapital As String = ""
                Dim bMoraTodoMora As Boolean = True
                Dim oDiasMora As New Days360

                ' When AMR is present it converts to Boolean. False turns every computed amount
                ' into 0, while the day counts are still written.
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']") Is Nothing Then
                    bMoraTodoMora = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText
                End If

                ' The configuration's first /RESPUESTA/row must carry Pagos, PagoCuota and
                ' xAPLPago attributes holding XML text. Without them, the lookups and LoadXml
                ' calls below raise exceptions.
                If Not oPrestamo.XProductoO Is Nothing Then
                    xIntereses = oPrestamo.XProductoO
                Else
                    xIntereses = empresa_DProductosxFondo(oPrestamo.Producto)
                End If
                XDValorMora.LoadXml(xIntereses.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)

                ' The MTAMORA rule's Valor is kept as text. Only the exact value "1" later adds
                ' the mora total onto CuotaTotal.
                sMoraTodoCapital = XDValorMora.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value

                ' A Date set to Nothing holds Date's default value, and the test below treats that
                ' as no date. If dFechaPFCausarMora holds an earlier date after paraCausar, it
                ' replaces the FPG cutoff, so no charge runs past it.
                Dim dFPCausarMora As Date = Nothing
                oPrestamo.paraCausar(xIntereses, Me, dFPCausarMora)
                If dFPCausarMora <> Nothing AndAlso dFPCausarMora < dFechaMaxPagoAplica Then
                    dFechaMaxPagoAplica = dFPCausarMora
                End If


                Dim dDiasCalculoAux As Integer = 0
                Dim InteresMora As Decimal = 0
                Dim dtFechaMax As Date
                Dim dFechaPagoIni As Date
                Dim dFechaPagoIniAux As Date
                Dim dFechaPagoIniOri As Date
                Dim xPagoR As New XmlDocument
                Dim xfondoLC As XmlDocument
                Dim xPagosL As XmlNode = xIntereses.SelectSingleNode("/RESPUESTA/row")
                ' PagoCuota's PGCUOTA/PCUOTA entries hold the per-concept REGLA, METODOLOGIA,
                ' VALOR and SIGLA used to build the bases.
                xPagoR.LoadXml(xPagosL.Attributes("PagoCuota").InnerText)


                Dim xConceptos As XmlDocument

                Dim xValor As XmlNode

                ' Fund concepts load only when a command is supplied. Without one, xConceptos
                ' stays Nothing, the base-building block is skipped and DCapitales stays empty.
                ' The walk then writes ValorMoraTotal as 0 and leaves CuotaTotal at its own value.
                If oCmdEjecutar IsNot Nothing Then
                    xConceptos = get_VConceptosPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar)
                End If
                Dim sReferenciasAc As String
                sReferenciasAc = ""
                If Not xIntereses Is Nothing Then
                    xfondoLC = New XmlDocument
                    xfondoLC.LoadXml(xIntereses.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
                End If

                ' Builds a comma-joined list of the non-general REFERENCIAS item names,
                ' upper-cased and trimmed, with a leading comma. Split(",") therefore yields an
                ' empty first element, which only a blank value can match.
                For Each xValor In xfondoLC.SelectNodes("PAGOS/VALORES/VALOR[@NOMBRE='REFERENCIAS']/ITEM[@GENERAL='0']")
                    sReferenciasAc = sReferenciasAc & "," & xValor.Attributes("NOMBRE").Value.ToUpper.Trim
                Next

                ' DHABILES is optional. When it is absent, no holiday list is loaded and start
                ' dates are never shifted.
                If xfondoLC Is Nothing OrElse xfondoLC.SelectSingleNode("PAGOS") Is Nothing OrElse xfondoLC.SelectSingleNode("PAGOS").Attributes("DHABILES") Is Nothing Then
                Else
                    bIncluirHabiles = xfondoLC.SelectSingleNode("PAGOS").Attributes("DHABILES").Value
                End If
                If bIncluirHabiles Then
                    ' oFestivos is a class field, and the business-day loops below read it through
                    ' oFestivos.Exists.
                    oFestivos = get_Festivos()
                End If
                Dim xCuotaAP As XmlNode
                Dim nCuotasAP As Int32 = 0

                ' nCuotasAP counts the fund concepts that also have a PCUOTA rule of the same
                ' NOMBRE in PagoCuota.
                Dim iNumPagos As Int32 = 0
                If Not xConceptos Is Nothing AndAlso Not xConceptos.DocumentElement Is Nothing Then
                    For Each xCuotaAP In xConceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                        If Not xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']") Is Nothing Then
                            nCuotasAP += 1
                        End If
                    Next
                End If
                Dim bFSegurosT As Boolean = False
                If Not xConceptos Is Nothing Then
                    ' True when the fund's only concept is SFTERCEROS. That case also routes the
                    ' bases to the PagoCuota branch at 153.
                    If Not xConceptos.DocumentElement Is Nothing AndAlso xConceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO").Count = 1 Then
                        bFSegurosT = Not xConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SFTERCEROS']") Is Nothing
                    End If
                End If


                Trace.we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Traer Saldos Anteriores Inicio")

                If Not xConceptos Is Nothing Then
                    If Not xConceptos.DocumentElement Is Nothing Then
                        ' The fund-concept branch runs only when concepts exist, the fund is not
                        ' the single-SFTERCEROS case, and at least one concept has a PCUOTA rule.
                        ' Otherwise the PagoCuota rules alone define the bases.
                        If xConceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO").Count > 0 And Not bFSegurosT And nCuotasAP > 0 Then
                            For Each xCuotaAP In xConceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                                If Not xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']") Is Nothing Then
                                    If Not xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']").Attributes("REGLA") Is Nothing _
                                       AndAlso Not xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']").Attributes("METODOLOGIA") Is Nothing Then

                                        ' Only PCUOTA rules with REGLA MORA and a trimmed
                                        ' METODOLOGIA of APLICACIONDEREFERENCA become bases. The
                                        ' optional VALOR, trimmed and upper-cased, becomes the
                                        ' key's third part. An empty VALOR matches no rate case
                                        ' and is priced by the zero-day fallback.
                                        If xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']").Attributes("REGLA").Value = "MORA" And _
                                            xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']").Attributes("METODOLOGIA").Value.Trim = "APLICACIONDEREFERENCA" Then

                                            Dim valor As String = ""
                                            If Not xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']").Attributes("VALOR") Is Nothing Then
                                                valor = xPagoR.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & xCuotaAP.Attributes("NOMBRE").Value & "']").Attributes("VALOR").Value.Trim.ToUpper
                                            End If

                                            ' CAPITAL takes the loan's SCAK balance, and other
                                            ' concepts take the fund concept's SC attribute as
                                            ' Decimal. Dictionary.Add throws if two concepts
                                            ' produce the same NOMBRE-SIGLA-VALOR key.
                                            If xCuotaAP.Attributes("NOMBRE").Value.ToUpper.Trim = "CAPITAL" Then
                                                DCapitales.Add(xCuotaAP.Attributes("NOMBRE").Value & "-" & xCuotaAP.Attributes("SIGLA").Value & "-" & valor, _
                                                               oPrestamo.PRSTMSSALDOS.SCAK)
                                            Else
                                                DCapitales.Add(xCuotaAP.Attributes("NOMBRE").Value & "-" & xCuotaAP.Attributes("SIGLA").Value & "-" & valor, _
                                                               CDec(xCuotaAP.Attributes("SC").Value))
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            ' Fallback: the bases come straight from PagoCuota. Every non-CAPITAL
                            ' base starts at 0, so the per-instalment step fills it from the
                            ' instalment's own attribute.
                            For Each xCuotaAP In xPagoR.SelectNodes("PGCUOTA/PCUOTA")
                                If xCuotaAP.Attributes("REGLA") Is Nothing OrElse xCuotaAP.Attributes("METODOLOGIA") Is Nothing Then
                                Else
                                    If xCuotaAP.Attributes("REGLA").Value = "MORA" Then
                                        ' Here METODOLOGIA must match exactly, without trimming,
                                        ' for the rule to become a base.
                                        If xCuotaAP.Attributes("METODOLOGIA").Value = "APLICACIONDEREFERENCA" Then


                                            Dim valor As String = ""
                                            If Not xCuotaAP.Attributes("VALOR") Is Nothing Then
                                                valor = xCuotaAP.Attributes("VALOR").Value.Trim.ToUpper
                                            End If


                                            If xCuotaAP.Attributes("NOMBRE").Value.ToUpper.Trim = "CAPITAL" Then
                                                DCapitales.Add(xCuotaAP.Attributes("NOMBRE").Value & "-" & xCuotaAP.Attributes("SIGLA").Value & "-" & valor, _
                                                               oPrestamo.PRSTMSSALDOS.SCAK)
                                            Else
                                                DCapitales.Add(xCuotaAP.Attributes("NOMBRE").Value & "-" & xCuotaAP.Attributes("SIGLA").Value & "-" & valor, _
                                                               0)
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End If
                    End If
                End If

                Trace.we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Primera validacion moras Inicio")

                'primera parte moras de pagos de este periodo
                Dim xCuotaNode As XmlNode = xAmortizacion.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "']")

                If Not xCuotaNode Is Nothing Then
                    If Not xCuotaNode.Attributes("FechaVencimiento") Is Nothing Then
                        ' The due date is converted from the attribute text. It becomes the
                        ' default start date and the month compared against the cutoff.
                        dFechaUPLPagoRef = xCuotaNode.Attributes("FechaVencimiento").InnerText
                        Encontro = True
                    End If

                    ' sNomreRef, upper-cased and trimmed, must equal one of the non-general
                    ' REFERENCIAS names. Because the list is upper-cased, mixed-case REF values
                    ' still match.
                    If sReferenciasAc.Split(",").Contains(sNomreRef.ToUpper.Trim) Then
                        ' Formatting as yyyyMM and converting to Long orders dates by year, then
                        ' month. For example, a due date early in a month and a cutoff later in
                        ' the same month give equal numbers, so that instalment's per-base mora is
                        ' zeroed.
                        If CLng(Format(dFechaUPLPagoRef, "yyyyMM")) = CLng(Format(dFechaMaxPagoAplica, "yyyyMM")) Then
                            For Each sKey As String In DCapitales.Keys
                                Dim sSiglaMora As String = sKey.Split("-")(1).ToUpper

                                ' CAPITAL always maps to the fixed ValorMoraC and DiasMoraC
                                ' attributes. Every other base uses ValorMora or DiasMora plus its
                                ' upper-cased sigla, so key SEGURO-S-@TASAPORMESES maps to
                                ' ValorMoraS and DiasMoraS. Attributes that are absent are left
                                ' alone.
                                If sKey.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                    If Not xCuotaNode.Attributes("ValorMoraC") Is Nothing Then
                                        xCuotaNode.Attributes("ValorMoraC").Value = 0
                                    End If
                                    If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                        xCuotaNode.Attributes("DiasMoraC").Value = 0
                                    End If

                                Else
                                    If Not xCuotaNode.Attributes("ValorMora" & sSiglaMora) Is Nothing Then
                                        xCuotaNode.Attributes("ValorMora" & sSiglaMora).Value = 0
                                    End If
                                    If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                        xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = 0
                                    End If

                                End If
                            Next

                        End If

                        ' ValorMoraTotal is cleared whenever the reference is listed, whatever the
                        ' due month.
                        If Not xCuotaNode.Attributes("ValorMoraTotal") Is Nothing Then
                            xCuotaNode.Attributes("ValorMoraTotal").Value = 0

                        End If

                        ' The accumulator is still 0 here, so CuotaTotal is rewritten with its own
                        ' value passed through Double.
                        If Not xCuotaNode.Attributes("CuotaTotal") Is Nothing Then
                            If sMoraTodoCapital = "1" Then
                                xCuotaNode.Attributes("CuotaTotal").Value = CDbl(xCuotaNode.Attributes("CuotaTotal").Value) + dValorAmortPagIntMoraDiasApl
                            End If

                        End If
                    End If


                End If

                Trace.we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Primera validacion moras Fin")

                Trace.we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Recorrido pagos Inicio")

                ' Runs Count+1 times, where Count is the number of instalments in state 3 or 5
                ' anywhere in the schedule. Each pass handles instalment number iCuotaPagar and
                ' then advances it, so the walk covers consecutive numbers from the requested one.
                ' A number with no matching node only resets the bases.
                For iNumPagos = 0 To xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[(@Estado='3' or @Estado='5')]").Count

                    Dim DCapitalesAux As New Dictionary(Of String, Decimal)


                    ' Matches the nodes numbered iCuotaPagar whose Estado is 3 or 5. Other states
                    ' are never priced or cleared by the walk.
                    For Each xCuotaNode In xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuotaPagar & "' and (@Estado='3' or @Estado='5')]")
                        Trace.we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Cuota " & iCuotaPagar & " validacion de moras Inicio")

                        DCapitalesAux.Clear()

                        ' Fills zero bases from the instalment. The key's name part is
                        ' lower-cased, then its first letter is upper-cased to form the attribute
                        ' name, so SEGURO becomes Seguro. That attribute's text, converted to
                        ' Decimal, becomes the base. Non-zero bases, such as CAPITAL's SCAK on the
                        ' first pass, are kept.
                        For Each sKey As String In DCapitales.Keys
                            Dim sNameKey As String = sKey.Split("-")(0).ToLower.Trim


                            sNameKey = sNameKey.First.ToString.ToUpper & sNameKey.Substring(1)

                            If DCapitales.Item(sKey) = 0 AndAlso Not xCuotaNode.Attributes(sNameKey) Is Nothing Then
                                DCapitalesAux.Add(sKey, xCuotaNode.Attributes(sNameKey).InnerText)
                            Else
                                DCapitalesAux.Add(sKey, DCapitales(sKey))
                            End If
                        Next

                        ' Copies the filled values back, so DCapitales and DCapitalesAux hold the
                        ' same bases. The listed-reference pricing reads DCapitalesAux and the
                        ' unlisted one reads DCapitales.
                        DCapitales.Clear()
                        For Each sKey As String In DCapitalesAux.Keys
                            DCapitales.Add(sKey, DCapitalesAux.Item(sKey))
                        Next
                        ' When FechaVencimiento is missing, dFechaUPLPagoRef keeps the date from
                        ' the first pass or an earlier instalment.
                        If Not xCuotaNode.Attributes("FechaVencimiento") Is Nothing Then
                            dFechaUPLPagoRef = xCuotaNode.Attributes("FechaVencimiento").InnerText
                            Encontro = True
                        End If

                        Dim bMoraDelRef As Boolean
                        ' True only when a due date was found and its year-month is strictly
                        ' earlier than the cutoff's. For example, a December due date with a
                        ' January cutoff of the next year gives a smaller yyyyMM number, so the
                        ' result is True.
                        bMoraDelRef = Encontro AndAlso CLng(Format(dFechaUPLPagoRef, "yyyyMM")) < CLng(Format(dFechaMaxPagoAplica, "yyyyMM"))

                        ' For a listed reference, mora is computed only for instalments due in an
                        ' earlier month and is cleared otherwise. For an unlisted reference, the
                        ' else branch computes mora for every matched instalment, whatever its due
                        ' month.
                        If sReferenciasAc.Split(",").Contains(sNomreRef.ToUpper.Trim) Then
                            If bMoraDelRef Then


                                ' The start date defaults to the due date. The TRX children are
                                ' then scanned from last to first for a payment date that replaces
                                ' it.
                                Dim xTrxN As XmlNodeList = xCuotaNode.SelectNodes("TRX")
                                dFechaPagoIni = dFechaUPLPagoRef
                                If xCuotaNode.SelectNodes("TRX").Count <> 0 Then
                                    For iTrx As Integer = xCuotaNode.SelectNodes("TRX").Count - 1 To 0 Step -1
                                        If Not xTrxN.Item(iTrx).Attributes("REFERENCIA") Is Nothing Then
                                            ' An unlisted reference can set the start date from
                                            ' its FechaPago when it carries a PrstmsEnc child with
                                            ' IdTrx 5001. References containing SALDOAFAVORA and
                                            ' the three named ones are excluded, and the scan
                                            ' stops at the first qualifying entry from the end.
                                            ' REFERENCIA is trimmed but not upper-cased, so it
                                            ' matches the list only when already upper case. A
                                            ' blank REFERENCIA matches the list's empty first
                                            ' element.
                                            If Not sReferenciasAc.Split(",").Contains(xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim) And _
                                            Not xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim.Contains("SALDOAFAVORA") And _
                                             xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim <> "CANTICIPADAS" And _
                                               xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim <> "GIRO ANTICIPADO" And _
                                               xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim <> "GIRO" Then

                                                If Not xTrxN.Item(iTrx).Attributes("FechaPago") Is Nothing AndAlso Not xTrxN.Item(iTrx).SelectSingleNode("PrstmsEnc[@IdTrx='5001']") Is Nothing Then
                                                    dFechaPagoIni = xTrxN.Item(iTrx).Attributes("FechaPago").InnerText
                                                    Exit For
                                                End If
                                            ElseIf sReferenciasAc.Split(",").Contains(xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim) Then
                                                If Not xTrxN.Item(iTrx).Attributes("FechaPago") Is Nothing AndAlso Not xTrxN.Item(iTrx).SelectSingleNode("PrstmsEnc[@IdTrx='5001']") Is Nothing Then
                                                    If CLng(Format(CDate(xTrxN.Item(iTrx).Attributes("FechaPago").InnerText), "yyyyMM")) > CLng(Format(dFechaPagoIni, "yyyyMM")) Then
                                                        dFechaPagoIni = xTrxN.Item(iTrx).Attributes("FechaPago").InnerText
                                                        Exit For
                                                    End If

                                                End If
                                            End If
                                        End If


                                    Next
                                End If
                                Dim dValorAmortPagInt As Decimal = 0
                                Dim dValorSeg As Decimal = 0

                                ' The business-day shift applies only when DHABILES is set. A
                                ' Sunday moves one day, a Saturday two, and a holiday one,
                                ' repeated until the date is none of these. For example, a
                                ' Saturday before a Monday holiday moves to Monday, then to
                                ' Tuesday. gsFFestivo is updated in step with every move of the
                                ' candidate date.
                                If bIncluirHabiles Then
                                    dFechaPagoIniAux = dFechaPagoIni
                                    gsFFestivo = dFechaPagoIni
                                    Do While dFechaPagoIniAux.DayOfWeek = DayOfWeek.Sunday OrElse _
                                       dFechaPagoIniAux.DayOfWeek = DayOfWeek.Saturday OrElse _
                                       oFestivos.Exists(AddressOf buscaFestivo)
                                        If dFechaPagoIniAux.DayOfWeek = DayOfWeek.Sunday Then
                                            dFechaPagoIniAux = dFechaPagoIniAux.AddDays(1)
                                            gsFFestivo = dFechaPagoIniAux
                                        ElseIf dFechaPagoIniAux.DayOfWeek = DayOfWeek.Saturday Then
                                            ' Adding two days from Saturday lands directly on
                                            ' Monday, which the loop condition then checks against
                                            ' the holiday list.
                                            dFechaPagoIniAux = dFechaPagoIniAux.AddDays(2)
                                            gsFFestivo = dFechaPagoIniAux
                                        Else
                                            If oFestivos.Exists(AddressOf buscaFestivo) Then
                                                dFechaPagoIniAux = dFechaPagoIniAux.AddDays(1)
                                                gsFFestivo = dFechaPagoIniAux
                                            End If

                                        End If

                                    Loop
                                    ' dFechaPagoIniOri keeps the unshifted start, so it can be
                                    ' restored when the shifted date passes the cutoff.
                                    dFechaPagoIniOri = dFechaPagoIni
                                    ' Outcome when the shifted date is compared with the cutoff.
                                    ' If they are equal, the start becomes the cutoff. If the
                                    ' shifted date is later, the check below restores the
                                    ' unshifted start. If it is earlier, the shifted date is used
                                    ' only when IdKatios is FSM, and the unshifted start stays
                                    ' otherwise.
                                    If dFechaPagoIniAux >= dFechaMaxPagoAplica Then
                                        dFechaPagoIni = dFechaMaxPagoAplica
                                    ElseIf oPrestamo.IdKatios.Trim.ToUpper = "FSM" Then
                                        dFechaPagoIni = dFechaPagoIniAux
                                    End If
                                End If

                                ' Restores the unshifted start when the shift carried it past the
                                ' cutoff, overriding the cutoff set just above.
                                If bIncluirHabiles AndAlso dFechaPagoIniAux > dFechaMaxPagoAplica Then
                                    dFechaPagoIni = dFechaPagoIniOri
                                End If

                                ' Prices each base separately. Each pass starts with the rates,
                                ' amount and day count at zero, and the first segment runs from
                                ' the start date to the last day of its month.
                                For Each sKey As String In DCapitalesAux.Keys


                                    dDiasCalculoAux = 0
                                    ' dtFechaMax is the start of the current segment, and only the
                                    ' @TASAPORMESES walk advances it.
                                    dtFechaMax = dFechaPagoIni

                                    ' For example, a start on day 10 of a 30-day month gives a
                                    ' first segment end on day 30 of that month.
                                    dFechaFinal = New Date(dFechaPagoIni.Year, dFechaPagoIni.Month, DateTime.DaysInMonth(dFechaPagoIni.Year, dFechaPagoIni.Month))
                                    Interes = 0
                                    dValorAmortPagInt = 0
                                    InteresMora = 0

                                    ' The third key part picks the rate: @TASAMAXIMA,
                                    ' @TASAORIGINACION, @TASAPORMESES or @MIGR. Any other value,
                                    ' empty included, leaves InteresMora and dDiasCalculoAux at 0,
                                    ' and the zero-day fallback prices it.
                                    Dim sTasa As String = sKey.Split("-")(2)
                                    Interes = oPrestamo.Interes

                                    Select Case sTasa.Trim.ToUpper
                                        Case "@TASAMAXIMA"
                                            Dim dUsura As Decimal
                                            ' calcularUsura is asked for the rate at the cutoff. A
                                            ' return of -1 means no rate, and the loan rate is
                                            ' used instead.
                                            dUsura = oPrestamo.calcularUsura(xAmortizacion, dFechaMaxPagoAplica, oCmdEjecutar)
                                            If dUsura <> -1 Then
                                                InteresMora = dUsura

                                            Else
                                                InteresMora = Interes
                                            End If
                                            Select Case sMetodoCalculoMPE.Trim.ToUpper
                                                ' LINEAL multiplies the base by rate/100/30 and by
                                                ' the calendar days from start to cutoff, rounded to
                                                ' whole units. For example, base 1,000,000 at rate 2
                                                ' over 15 days gives 1,000,000 × 0.02 / 30 × 15 =
                                                ' 10,000. dDiasCalculoAux counts only to the month
                                                ' end and serves the zero-day fallback.
                                                Case "LINEAL"
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                    dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                                ' FINANCIERO compounds the monthly rate twelve times
                                                ' into an annual effective rate. It converts that to
                                                ' a 365-day daily rate rounded to 6 decimals and
                                                ' applies it only over the days to the end of the
                                                ' start month. For example, rate 2 gives da =
                                                ' 1.02^12 − 1 ≈ 0.268242 and db ≈ 0.000651, so base
                                                ' 1,000,000 over 20 days gives 13,020.
                                                Case "FINANCIERO"
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                    Dim da As Double, db As Double
                                                    da = (InteresMora / 100 + 1) ^ 12 - 1
                                                    db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                                    dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * db * dDiasCalculoAux, 0)
                                                ' Other methods charge the same linear amount up to
                                                ' the cutoff. Their day count runs from the start
                                                ' date to the month end.
                                                Case Else
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaFinal)
                                                    dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                            End Select
                                        Case "@TASAORIGINACION"
                                            Dim dUsura As Decimal
                                            dUsura = oPrestamo.calcularUsura(xAmortizacion, dFechaMaxPagoAplica, oCmdEjecutar)
                                            ' @TASAORIGINACION takes the lower of the usury rate
                                            ' and the loan rate. For example, loan 2.1 with usury
                                            ' 1.9 gives 1.9, loan 2.1 with usury 2.5 gives 2.1,
                                            ' and a usury of -1 gives the loan rate.
                                            If CDbl(dUsura) < oPrestamo.Interes AndAlso dUsura <> -1 Then
                                                InteresMora = dUsura
                                            Else
                                                InteresMora = Interes
                                            End If
                                            Select Case sMetodoCalculoMPE.Trim.ToUpper


                                                Case "LINEAL"
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                    dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                                Case "FINANCIERO"
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                    Dim da As Double, db As Double
                                                    da = (InteresMora / 100 + 1) ^ 12 - 1
                                                    db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                                    dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * db * dDiasCalculoAux, 0)
                                                Case Else
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaFinal)
                                                    dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                            End Select
                                        ' @TASAPORMESES splits the span into calendar-month
                                        ' segments. Each segment is priced with the usury rate
                                        ' looked up at its end date.
                                        Case "@TASAPORMESES"

                                            ' When the cutoff falls inside the start month, that
                                            ' month is the only segment and it ends at the cutoff.
                                            If dFechaFinal > dFechaMaxPagoAplica Then
                                                dFechaFinal = dFechaMaxPagoAplica
                                            End If
                                            ' Worked span: start on day 10 of a 31-day month,
                                            ' cutoff on day 12 of the next month. Segment one runs
                                            ' from day 10 to day 31, which is 21 days. Segment two
                                            ' runs from day 31 to the cutoff, which is 12 days.
                                            ' The end after that is clamped back onto the cutoff
                                            ' itself and equals the segment start, so the loop
                                            ' exits after 33 days.
                                            Do While dtFechaMax <= dFechaMaxPagoAplica And dFechaFinal <= dFechaMaxPagoAplica AndAlso dtFechaMax <= dFechaFinal
                                                ' A -1 from calcularUsura falls back to the loan
                                                ' rate for that segment only.
                                                InteresMora = oPrestamo.calcularUsura(xAmortizacion, dFechaFinal, oCmdEjecutar)
                                                If InteresMora = -1 Then
                                                    InteresMora = Interes
                                                End If
                                                Select Case sMetodoCalculoMPE.Trim.ToUpper
                                                    Case "LINEAL"
                                                        ' LINEAL and FINANCIERO count each segment from its
                                                        ' own start. Other methods count from the original
                                                        ' start date, a figure only the zero-day fallback
                                                        ' reads, since their amount uses the segment length.
                                                        ' Only the last segment's count survives the loop.
                                                        dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                    Case "FINANCIERO"
                                                        dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                    Case Else

                                                        dDiasCalculoAux = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaFinal)
                                                End Select
                                                Select Case sMetodoCalculoMPE.Trim.ToUpper
                                                    Case "LINEAL"
                                                        dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * (InteresMora / 100 / 30) * dDiasCalculoAux, 0)
                                                    Case "FINANCIERO"
                                                        Dim da As Double, db As Double
                                                        da = (InteresMora / 100 + 1) ^ 12 - 1
                                                        db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                                        dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * db * dDiasCalculoAux, 0)
                                                    Case "MORAANUAL"
                                                        Dim da As Double, db As Double
                                                        ' MORAANUAL ignores the usury rate. It uses the
                                                        ' daily effective rate from the loan rate, times
                                                        ' 1.5, over the calendar days of this month
                                                        ' segment. It rounds to oloParametros.Decimales when
                                                        ' that object exists, else to whole units.
                                                        da = ((oPrestamo.Interes / 100) + 1) ^ 12 - 1
                                                        db = (((1 + da) ^ (1 / 365)) - 1) * 1.5
                                                        If Not oloParametros Is Nothing Then
                                                            dValorAmortPagInt += Math.Round(db * DCapitalesAux.Item(sKey) * DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal), oloParametros.Decimales)
                                                        Else
                                                            dValorAmortPagInt += Math.Round(db * DCapitalesAux.Item(sKey) * DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal), 0)
                                                        End If
                                                    ' Other methods add a linear charge per segment,
                                                    ' using that segment's usury rate and length.
                                                    Case Else
                                                        dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal), 0)
                                                End Select



                                                dtFechaMax = dFechaFinal
                                                ' The next segment runs from the previous end to the
                                                ' last day of the following month.
                                                dFechaFinal = New Date(dtFechaMax.AddDays(1).Year, dtFechaMax.AddDays(1).Month, DateTime.DaysInMonth(dtFechaMax.AddDays(1).Year, dtFechaMax.AddDays(1).Month))
                                                ' The new month end is clamped to the cutoff only
                                                ' when it lies in the cutoff's own month. A month
                                                ' end past the cutoff in a later month instead fails
                                                ' the loop condition.
                                                If dFechaFinal > dFechaMaxPagoAplica And _
                                                    dFechaFinal.Month = dFechaMaxPagoAplica.Month And dFechaFinal.Year = dFechaMaxPagoAplica.Year Then
                                                    dFechaFinal = dFechaMaxPagoAplica
                                                End If
                                                ' Stops once the segment start has reached a
                                                ' mid-month cutoff, where the next end would clamp
                                                ' back onto the same date.
                                                If dtFechaMax = dFechaFinal Then
                                                    Exit Do
                                                End If
                                            Loop
                                        ' @MIGR sets both rates to 0, so the fallback gives 0 for
                                        ' LINEAL, FINANCIERO and other methods. MORAANUAL still
                                        ' reads the loan rate directly.
                                        Case "@MIGR"
                                            Interes = 0
                                    End Select

                                    ' The zero-day fallback runs when the chosen rule left
                                    ' dDiasCalculoAux at 0: a start on a month's last day, an
                                    ' unmatched rate rule or @MIGR. It replaces the amount with a
                                    ' whole-span charge from start to cutoff. FINANCIERO is the
                                    ' exception: it multiplies by that zero count and leaves the
                                    ' amount unchanged. The default case uses the loan rate
                                    ' Interes rather than InteresMora.
                                    If dDiasCalculoAux = 0 Then
                                        Select Case sMetodoCalculoMPE.Trim.ToUpper
                                            Case "LINEAL"
                                                dValorAmortPagInt = System.Math.Round(DCapitalesAux.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                            Case "FINANCIERO"
                                                Dim da As Double, db As Double
                                                da = (InteresMora / 100 + 1) ^ 12 - 1
                                                db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                                dValorAmortPagInt += Math.Round(DCapitalesAux.Item(sKey) * db * dDiasCalculoAux, 0)

                                            Case "MORAANUAL"
                                                Dim da As Double, db As Double
                                                ' This MORAANUAL daily rate is not rounded to 6
                                                ' decimals. For example, loan rate 2 gives about
                                                ' 0.000651256 × 1.5 ≈ 0.000976884, so base 1,000,000
                                                ' over 20 days gives 19,538 at zero decimals.
                                                da = ((oPrestamo.Interes / 100) + 1) ^ 12 - 1
                                                db = (((1 + da) ^ (1 / 365)) - 1) * 1.5
                                                If Not oloParametros Is Nothing Then
                                                    dValorAmortPagInt = Math.Round(db * DCapitalesAux.Item(sKey) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), oloParametros.Decimales)
                                                Else
                                                    dValorAmortPagInt = Math.Round(db * DCapitalesAux.Item(sKey) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                                End If
                                            Case Else
                                                dValorAmortPagInt = System.Math.Round(DCapitalesAux.Item(sKey) * (Interes / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                        End Select
                                    End If

                                    ' Negative amounts, from a cutoff before the start, and AMR
                                    ' False both give 0. The zeroed amount still feeds the
                                    ' instalment total.
                                    If dValorAmortPagInt < 0 OrElse bMoraTodoMora = False Then

                                        dValorAmortPagInt = 0

                                    End If
                                    dValorAmortPagIntMoraDiasApl += dValorAmortPagInt
                                    Dim sSiglaMora As String = sKey.Split("-")(1).ToUpper
                                    If sKey.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                        If Not xCuotaNode.Attributes("ValorMoraC") Is Nothing Then
                                            ' Overwrites any earlier value, so ValorMoraC always
                                            ' holds the latest computed amount for the CAPITAL
                                            ' base.
                                            xCuotaNode.Attributes("ValorMoraC").Value = dValorAmortPagInt
                                        End If
                                        ' DiasMora holds the calendar days from start to cutoff,
                                        ' or 0 when the cutoff is earlier. On this path, all three
                                        ' method cases write the same DateDiff value.
                                        If DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica) < 0 Then

                                            If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                                xCuotaNode.Attributes("DiasMoraC").Value = 0

                                            End If
                                        Else
                                            Select Case sMetodoCalculoMPE.Trim.ToUpper
                                                Case "LINEAL"
                                                    If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                                        xCuotaNode.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                    End If
                                                Case "FINANCIERO"
                                                    If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                                        xCuotaNode.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                    End If
                                                Case Else
                                                    If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                                        xCuotaNode.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                    End If
                                            End Select

                                        End If

                                    Else
                                        ' Other bases write into the ValorMora attribute named
                                        ' with their upper-cased sigla, and nothing is written
                                        ' when that attribute is absent.
                                        If Not xCuotaNode.Attributes("ValorMora" & sSiglaMora) Is Nothing Then
                                            xCuotaNode.Attributes("ValorMora" & sSiglaMora).Value = dValorAmortPagInt
                                        End If
                                        If DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica) < 0 Then

                                            If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                                xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = 0

                                            End If
                                        Else
                                            Select Case sMetodoCalculoMPE.Trim.ToUpper
                                                Case "LINEAL"
                                                    If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                                        xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                    End If
                                                Case "FINANCIERO"
                                                    If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                                        xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                    End If
                                                Case Else
                                                    If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                                        xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                    End If
                                            End Select

                                        End If
                                    End If
                                    Trace.we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Cuota " & iCuotaPagar & " validacion de moras Fin")

                                Next


                                ' After all bases are priced, ValorMoraTotal gets the instalment's
                                ' sum, and CuotaTotal grows by that sum when MTAMORA is "1". The
                                ' sum then resets, so the next instalment starts from 0.
                                If Not xCuotaNode.Attributes("ValorMoraTotal") Is Nothing Then
                                    xCuotaNode.Attributes("ValorMoraTotal").Value = dValorAmortPagIntMoraDiasApl
                                End If

                                If Not xCuotaNode.Attributes("CuotaTotal") Is Nothing Then
                                    If sMoraTodoCapital = "1" Then
                                        xCuotaNode.Attributes("CuotaTotal").Value = CDbl(xCuotaNode.Attributes("CuotaTotal").Value) + dValorAmortPagIntMoraDiasApl
                                    End If
                                End If
                                dValorAmortPagIntMoraDiasApl = 0
                            Else
                                ' Listed reference, instalment not due before the cutoff month:
                                ' every base's mora attributes are zeroed. ValorMoraTotal and
                                ' CuotaTotal are left as they are.
                                For Each sKey As String In DCapitalesAux.Keys
                                    Dim sSiglaMora As String = sKey.Split("-")(1).ToUpper
                                    If sKey.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                        If Not xCuotaNode.Attributes("ValorMoraC") Is Nothing Then
                                            xCuotaNode.Attributes("ValorMoraC").Value = 0
                                        End If
                                        If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                            xCuotaNode.Attributes("DiasMoraC").Value = 0
                                        End If

                                    Else
                                        If Not xCuotaNode.Attributes("ValorMora" & sSiglaMora) Is Nothing Then
                                            xCuotaNode.Attributes("ValorMora" & sSiglaMora).Value = 0
                                        End If
                                        If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                            xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = 0
                                        End If

                                    End If
                                Next
                            End If
                        Else
                            ' Unlisted reference: the same start-date search and business-day
                            ' shift as above, but mora is computed whatever the due month, and the
                            ' bases are read from DCapitales.
                            Dim xTrxN As XmlNodeList = xCuotaNode.SelectNodes("TRX")
                            dFechaPagoIni = dFechaUPLPagoRef
                            If xCuotaNode.SelectNodes("TRX").Count <> 0 Then
                                For iTrx As Integer = xCuotaNode.SelectNodes("TRX").Count - 1 To 0 Step -1
                                    If Not xTrxN.Item(iTrx).Attributes("REFERENCIA") Is Nothing Then
                                        If Not sReferenciasAc.Split(",").Contains(xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim) And _
                                        Not xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim.Contains("SALDOAFAVORA") And _
                                         xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim <> "CANTICIPADAS" And _
                                           xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim <> "GIRO ANTICIPADO" And _
                                           xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim <> "GIRO" Then

                                            ' As above, a qualifying unlisted payment with a
                                            ' PrstmsEnc IdTrx 5001 child ends the backward scan
                                            ' immediately.
                                            If Not xTrxN.Item(iTrx).Attributes("FechaPago") Is Nothing AndAlso Not xTrxN.Item(iTrx).SelectSingleNode("PrstmsEnc[@IdTrx='5001']") Is Nothing Then
                                                dFechaPagoIni = xTrxN.Item(iTrx).Attributes("FechaPago").InnerText
                                                Exit For
                                            End If
                                        Else
                                            If sReferenciasAc.Split(",").Contains(xTrxN.Item(iTrx).Attributes("REFERENCIA").InnerText.Trim) Then
                                                If Not xTrxN.Item(iTrx).Attributes("FechaPago") Is Nothing AndAlso Not xTrxN.Item(iTrx).SelectSingleNode("PrstmsEnc[@IdTrx='5001']") Is Nothing Then
                                                    ' A listed payment counts only when it falls in a
                                                    ' later month than the current start date.
                                                    If CLng(Format(CDate(xTrxN.Item(iTrx).Attributes("FechaPago").InnerText), "yyyyMM")) > CLng(Format(dFechaPagoIni, "yyyyMM")) Then
                                                        dFechaPagoIni = xTrxN.Item(iTrx).Attributes("FechaPago").InnerText
                                                        Exit For
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If


                                Next
                            End If
                            Dim dValorAmortPagInt As Decimal = 0
                            Dim dValorSeg As Decimal = 0

                            If bIncluirHabiles Then
                                dFechaPagoIniAux = dFechaPagoIni
                                gsFFestivo = dFechaPagoIni
                                Do While dFechaPagoIniAux.DayOfWeek = DayOfWeek.Sunday OrElse _
                                   dFechaPagoIniAux.DayOfWeek = DayOfWeek.Saturday OrElse _
                                   oFestivos.Exists(AddressOf buscaFestivo)
                                    If dFechaPagoIniAux.DayOfWeek = DayOfWeek.Sunday Then
                                        dFechaPagoIniAux = dFechaPagoIniAux.AddDays(1)
                                        gsFFestivo = dFechaPagoIniAux
                                    ElseIf dFechaPagoIniAux.DayOfWeek = DayOfWeek.Saturday Then
                                        dFechaPagoIniAux = dFechaPagoIniAux.AddDays(2)
                                        gsFFestivo = dFechaPagoIniAux
                                    Else
                                        If oFestivos.Exists(AddressOf buscaFestivo) Then
                                            dFechaPagoIniAux = dFechaPagoIniAux.AddDays(1)
                                            gsFFestivo = dFechaPagoIniAux
                                        End If

                                    End If


                                Loop
                                dFechaPagoIniOri = dFechaPagoIni
                                If dFechaPagoIniAux >= dFechaMaxPagoAplica Then
                                    dFechaPagoIni = dFechaMaxPagoAplica
                                ElseIf oPrestamo.IdKatios.Trim.ToUpper = "FSM" Then
                                    dFechaPagoIni = dFechaPagoIniAux
                                End If
                            End If

                            If bIncluirHabiles AndAlso dFechaPagoIniAux > dFechaMaxPagoAplica Then
                                dFechaPagoIni = dFechaPagoIniOri
                            End If
                            ' Priced exactly as in the listed-reference branch. The difference is
                            ' the day count written for FINANCIERO non-CAPITAL bases, shown
                            ' further down.
                            For Each sKey As String In DCapitales.Keys
                                dDiasCalculoAux = 0
                                dtFechaMax = dFechaPagoIni

                                dFechaFinal = New Date(dFechaPagoIni.Year, dFechaPagoIni.Month, DateTime.DaysInMonth(dFechaPagoIni.Year, dFechaPagoIni.Month))
                                Interes = 0
                                dValorAmortPagInt = 0
                                InteresMora = 0

                                Dim sTasa As String = sKey.Split("-")(2)
                                Interes = oPrestamo.Interes

                                Select Case sTasa.Trim.ToUpper
                                    Case "@TASAMAXIMA"
                                        Dim dUsura As Decimal
                                        dUsura = oPrestamo.calcularUsura(xAmortizacion, dFechaMaxPagoAplica, oCmdEjecutar)
                                        If dUsura <> -1 Then
                                            InteresMora = dUsura

                                        Else
                                            InteresMora = Interes
                                        End If
                                        Select Case sMetodoCalculoMPE.Trim.ToUpper
                                            Case "LINEAL"
                                                dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                            Case "FINANCIERO"
                                                dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                Dim da As Double, db As Double
                                                da = (InteresMora / 100 + 1) ^ 12 - 1
                                                db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                                dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * db * dDiasCalculoAux, 0)

                                            Case Else
                                                dDiasCalculoAux = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaFinal)
                                                dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                        End Select
                                    Case "@TASAORIGINACION"
                                        Dim dUsura As Decimal
                                        dUsura = oPrestamo.calcularUsura(xAmortizacion, dFechaMaxPagoAplica, oCmdEjecutar)
                                        If CDbl(dUsura) < oPrestamo.Interes AndAlso dUsura <> -1 Then
                                            InteresMora = dUsura
                                        Else
                                            InteresMora = Interes
                                        End If
                                        Select Case sMetodoCalculoMPE.Trim.ToUpper
                                            Case "LINEAL"
                                                dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                            Case "FINANCIERO"
                                                dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                Dim da As Double, db As Double
                                                da = (InteresMora / 100 + 1) ^ 12 - 1
                                                db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                                dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * db * dDiasCalculoAux, 0)
                                            Case Else
                                                dDiasCalculoAux = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaFinal)
                                                dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                        End Select
                                    Case "@TASAPORMESES"

                                        If dFechaFinal > dFechaMaxPagoAplica Then
                                            dFechaFinal = dFechaMaxPagoAplica
                                        End If
                                        ' The same month-segment walk as the other branch. The
                                        ' third test is written the other way round but is the
                                        ' same condition.
                                        Do While dtFechaMax <= dFechaMaxPagoAplica And dFechaFinal <= dFechaMaxPagoAplica AndAlso dFechaFinal >= dtFechaMax
                                            InteresMora = oPrestamo.calcularUsura(xAmortizacion, dFechaFinal, oCmdEjecutar)
                                            If InteresMora = -1 Then
                                                InteresMora = Interes
                                            End If
                                            Select Case sMetodoCalculoMPE.Trim.ToUpper
                                                Case "LINEAL"
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                Case "FINANCIERO"
                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal)
                                                Case Else

                                                    dDiasCalculoAux = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaFinal)
                                            End Select
                                            Select Case sMetodoCalculoMPE.Trim.ToUpper
                                                Case "LINEAL"
                                                    dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * (InteresMora / 100 / 30) * dDiasCalculoAux, 0)
                                                Case "FINANCIERO"
                                                    Dim da As Double, db As Double
                                                    da = (InteresMora / 100 + 1) ^ 12 - 1
                                                    db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                                    dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * db * dDiasCalculoAux, 0)
                                                Case "MORAANUAL"
                                                    Dim da As Double, db As Double
                                                    da = ((oPrestamo.Interes / 100) + 1) ^ 12 - 1
                                                    db = (((1 + da) ^ (1 / 365)) - 1) * 1.5
                                                    If Not oloParametros Is Nothing Then
                                                        dValorAmortPagInt += Math.Round(db * DCapitales.Item(sKey) * DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal), oloParametros.Decimales)
                                                    Else
                                                        dValorAmortPagInt += Math.Round(db * DCapitales.Item(sKey) * DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal), 0)
                                                    End If
                                                Case Else
                                                    dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dtFechaMax, dFechaFinal), 0)
                                            End Select
                                            dtFechaMax = dFechaFinal
                                            dFechaFinal = New Date(dtFechaMax.AddDays(1).Year, dtFechaMax.AddDays(1).Month, DateTime.DaysInMonth(dtFechaMax.AddDays(1).Year, dtFechaMax.AddDays(1).Month))
                                            If dFechaFinal > dFechaMaxPagoAplica And _
                                                dFechaFinal.Month = dFechaMaxPagoAplica.Month And dFechaFinal.Year = dFechaMaxPagoAplica.Year Then
                                                dFechaFinal = dFechaMaxPagoAplica
                                            End If
                                            If dtFechaMax = dFechaFinal Then
                                                Exit Do
                                            End If
                                        Loop
                                    Case "@MIGR"
                                        Interes = 0
                                End Select

                                ' The same zero-day fallback as in the listed-reference branch,
                                ' with the same FINANCIERO and default-case behaviour.
                                If dDiasCalculoAux = 0 Then
                                    Select Case sMetodoCalculoMPE.Trim.ToUpper
                                        Case "LINEAL"
                                            dValorAmortPagInt = Math.Round(DCapitales.Item(sKey) * (InteresMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                        Case "FINANCIERO"
                                            Dim da As Double, db As Double
                                            da = (InteresMora / 100 + 1) ^ 12 - 1
                                            db = Math.Round((1 + da) ^ (1 / 365) - 1, 6)
                                            dValorAmortPagInt += Math.Round(DCapitales.Item(sKey) * db * dDiasCalculoAux, 0)
                                        Case "MORAANUAL"
                                            Dim da As Double, db As Double
                                            da = ((oPrestamo.Interes / 100) + 1) ^ 12 - 1
                                            db = (((1 + da) ^ (1 / 365)) - 1) * 1.5
                                            If Not oloParametros Is Nothing Then
                                                dValorAmortPagInt = Math.Round(db * DCapitales.Item(sKey) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), oloParametros.Decimales)
                                            Else
                                                dValorAmortPagInt = Math.Round(db * DCapitales.Item(sKey) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                            End If
                                        Case Else
                                            dValorAmortPagInt = Math.Round(DCapitales.Item(sKey) * (Interes / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica), 0)
                                    End Select
                                End If

                                ' The same zeroing rule: a negative amount or AMR False gives 0
                                ' before the amount is added to the total.
                                If dValorAmortPagInt < 0 OrElse Not bMoraTodoMora Then
                                    dValorAmortPagInt = 0
                                End If
                                dValorAmortPagIntMoraDiasApl += dValorAmortPagInt
                                Dim sSiglaMora As String = sKey.Split("-")(1).ToUpper
                                If sKey.Split("-")(0).Trim.ToUpper = "CAPITAL" Then
                                    If Not xCuotaNode.Attributes("ValorMoraC") Is Nothing Then
                                        xCuotaNode.Attributes("ValorMoraC").Value = dValorAmortPagInt
                                    End If
                                    If DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica) < 0 Then

                                        If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                            xCuotaNode.Attributes("DiasMoraC").Value = 0

                                        End If
                                    Else
                                        Select Case sMetodoCalculoMPE.Trim.ToUpper
                                            Case "LINEAL"
                                                If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                                    xCuotaNode.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                End If
                                            Case "FINANCIERO"
                                                If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                                    xCuotaNode.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                End If
                                            Case Else
                                                If Not xCuotaNode.Attributes("DiasMoraC") Is Nothing Then
                                                    xCuotaNode.Attributes("DiasMoraC").Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                End If

                                        End Select
                                    End If
                                Else
                                    If Not xCuotaNode.Attributes("ValorMora" & sSiglaMora) Is Nothing Then
                                        xCuotaNode.Attributes("ValorMora" & sSiglaMora).Value = dValorAmortPagInt
                                    End If
                                    If DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica) < 0 Then

                                        If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                            xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = 0

                                        End If
                                    Else
                                        Select Case sMetodoCalculoMPE.Trim.ToUpper
                                            Case "LINEAL"
                                                If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                                    xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                End If
                                            Case "FINANCIERO"
                                                If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                                    ' FINANCIERO writes the oDiasMora.Days360 result
                                                    ' from start to cutoff here, while the amount itself
                                                    ' was priced with calendar days. CAPITAL's DiasMoraC
                                                    ' keeps the calendar-day count.
                                                    xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = oDiasMora.Days360(dFechaPagoIni, dFechaMaxPagoAplica, True)
                                                End If
                                            Case Else
                                                If Not xCuotaNode.Attributes("DiasMora" & sSiglaMora) Is Nothing Then
                                                    xCuotaNode.Attributes("DiasMora" & sSiglaMora).Value = DateDiff(DateInterval.Day, dFechaPagoIni, dFechaMaxPagoAplica)
                                                End If
                                        End Select

                                    End If
                                End If
                            Next
                            ' ValorMoraTotal receives this instalment's sum. CuotaTotal adds it
                            ' only when MTAMORA is "1".
                            If Not xCuotaNode.Attributes("ValorMoraTotal") Is Nothing Then
                                xCuotaNode.Attributes("ValorMoraTotal").Value = dValorAmortPagIntMoraDiasApl

                            End If

                            If Not xCuotaNode.Attributes("CuotaTotal") Is Nothing Then
                                If sMoraTodoCapital = "1" Then
                                    xCuotaNode.Attributes("CuotaTotal").Value = CDbl(xCuotaNode.Attributes("CuotaTotal").Value) + dValorAmortPagIntMoraDiasApl
                                End If
                            End If
                            ' Resetting the accumulator keeps one instalment's total from leaking
                            ' into the next.
                            dValorAmortPagIntMoraDiasApl = 0
                        End If

                    Next
                    Trace.we7Trace.GetInstance.escribir(2, "Libranza " & oPrestamo.Ctivo, "Recorrido pagos Fin")

                    ' After each pass, every base resets to 0. From the second instalment on,
                    ' every base, CAPITAL included, comes from the instalment's own title-cased
                    ' attribute, such as Capital.
                    DCapitalesAux.Clear()
                    For Each sKey As String In DCapitales.Keys
                        DCapitalesAux.Add(sKey, 0)
                    Next
                    DCapitales.Clear()
                    For Each sKey As String In DCapitalesAux.Keys
                        DCapitales.Add(sKey, DCapitalesAux.Item(sKey))
                    Next
                    ' iCuotaPagar is ByVal, so advancing it does not change the caller's value.
                    iCuotaPagar += 1
                Next
                ' Rebuilds DCapitales with entries named exactly CAPITAL set to 0 and the rest
                ' carried over. The name test here is case-sensitive and untrimmed, and the
                ' earlier reset has already left every value at 0.
                Dim DCapitalesDP As New Dictionary(Of String, Decimal)
                For Each sKey As String In DCapitales.Keys
                    If sKey.Split("-")(0) = "CAPITAL" Then
                        DCapitalesDP.Add(sKey, 0)
                    Else
                        DCapitalesDP.Add(sKey, DCapitales(sKey))
                    End If
                Next
                DCapitales.Clear()
                For Each sKey As String In DCapitalesDP.Keys
                    DCapitales.Add(sKey, DCapitalesDP.Item(sKey))
                Next
            End If
        End If '************ si no trajo referencia no calcula
        ' The end trace entry is written whether or not a calculation ran.
        Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrestamo.Ctivo, "calcularInteresesCS fin")

    End Function

End Class
