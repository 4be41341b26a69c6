' Applies an extra loan payment (abono) and undoes two kinds of earlier processing. pagoAbono
' splits the payment one of two ways and writes the split onto the accounting cuota node and its
' grandparent. It then updates the PRSTMSSALDOS balances, adds movements to the oDetalle field and
' calls procesar with "0806". When IdKatios is "SFD" the split is across whole instalments taken
' from the end of the amortization schedule; otherwise it is into capital and the interest saved
' by paying early. reversarTProcesos takes the latest TRAMITE process row of a journal entry and
' passes its states to RNProceso.cambiarEstado. reversarPrstmsCC passes each PRSTMSCC row of a
' journal entry to prestamo_DesembolsoCartera.
Imports System.Xml
Imports System.Xml.XPath
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

#Region "Pago de abonos"

    ''' <summary>
    ''' Changes xCuotaContable and its grandparent node in place. lError is passed on to procesar.
    ''' dValorSF is assigned only in the "SFD" branch. When dValorAbono is zero or negative nothing
    ''' is read, written or posted.
    ''' </summary>
    Public Function pagoAbono(ByVal xParametros As XmlDocument, ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal idDiarioCDPT As String, ByRef xCuotaContable As XmlNode, ByVal dValorAbono As Decimal, ByRef dValorSF As Decimal) As String
        Dim lResultadoEnvio As String

        Dim dValorRestanteOP As Decimal = dValorAbono
        Dim dFechaProgramadoPagar As DateTime
        ' The FPG parameter is the scheduled payment date. It is the date of every posted
        ' movement, and outside "SFD" it is also where the interest day count starts.
        dFechaProgramadoPagar = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

        Dim lsTCorrentes As String

        Dim ofrnkatiosprst As FRNKatios = New FRNKatios(gsIdKatios)
        Dim oGlobales As Globales = Globales.GetInstance()

        If dValorAbono > 0 Then

            ' A new ADetalle is created so that procesar only sees the movements of this payment.
            oDetalle = New ADetalle

            xCuotaContable.Attributes.GetNamedItem("OperacionC").Value = "PAGOABONOC"

            If IdKatios = "SFD" Then

                Dim lrecorriendocartera As Boolean = True
                Dim ltotalCuotas As Integer

                ' The walk starts at the last instalment (Plazo) and moves backward, so the abono
                ' pays off the latest instalments first.
                ltotalCuotas = Plazo

                Dim dCapital As Decimal = 0
                Dim dCapitalacumulado As Decimal = 0
                Dim dInteresacumulado As Decimal = 0
                Dim dVentaAcumulado As Decimal = 0


                ' Example: Plazo 12, instalments 12, 11 and 10 each with capital 100, abono 250.
                ' Instalment 12 leaves 150 and instalment 11 leaves 50. Instalment 10 needs 100,
                ' which is more than 50, so the loop stops with 200 of capital paid and 50 left
                ' over.
                While lrecorriendocartera
                    If dValorAbono > 0 Then
                        Dim xVndNd As XmlNode
                        xVndNd = xAmortizacionRPago.DocumentElement.SelectSingleNode("AmortizacionAlDia/Cuota[@NoCuota='" & ltotalCuotas & "']")

                        dCapital = CDbl(xVndNd.Attributes.GetNamedItem("Capital").Value)

                        ' An instalment is never partly paid. Whatever cannot cover a full
                        ' instalment's capital stays in dValorAbono as the leftover.
                        If dCapital > dValorAbono Then
                            lrecorriendocartera = False
                        Else
                            dCapitalacumulado = dCapitalacumulado + xVndNd.Attributes.GetNamedItem("Capital").Value
                            ' The interest of each covered instalment is recorded, but only its
                            ' capital is taken out of the abono.
                            dInteresacumulado = dInteresacumulado + xVndNd.Attributes.GetNamedItem("Interes").Value

                            ' Only the VND entry of this instalment with TipoF 'F' adds its
                            ' CapitalAlVencimiento to the sale total.
                            If Not xAmortizacionRPago.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & ltotalCuotas & "' and @TipoF='F']") Is Nothing Then
                                Dim xvnd As XmlNode
                                xvnd = xAmortizacionRPago.DocumentElement.SelectSingleNode("VXF/VND[@Cuota='" & ltotalCuotas & "' and @TipoF='F']")
                                dVentaAcumulado = dVentaAcumulado + xvnd.Attributes.GetNamedItem("CapitalAlVencimiento").Value
                            End If

                            dValorAbono = dValorAbono - dCapital
                            ltotalCuotas = ltotalCuotas - 1

                        End If

                    Else
                        lrecorriendocartera = False
                    End If
                End While

                xCuotaContable.Attributes.GetNamedItem("CapitalABC").Value = dCapitalacumulado
                xCuotaContable.Attributes.GetNamedItem("InteresABC").Value = dInteresacumulado
                xCuotaContable.Attributes.GetNamedItem("VentaABC").Value = dVentaAcumulado

                ' On the cuota node both totals count only the covered capital. Interest and sale
                ' stay in their own ABC attributes.
                xCuotaContable.Attributes.GetNamedItem("TotalC").Value = dCapitalacumulado

                xCuotaContable.Attributes.GetNamedItem("TotalCCorriente").Value = dCapitalacumulado

                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("CapitalABC").Value = dCapitalacumulado
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("InteresABC").Value = dInteresacumulado
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("VentaABC").Value = dVentaAcumulado
                ' The leftover that covered no full instalment is recorded as SFavorABC on the
                ' grandparent.
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("SFavorABC").Value = dValorAbono

                ' TotalC on the grandparent grows by capital plus leftover, that is the whole
                ' abono. TotalCCorriente grows by the capital only.
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value = CDbl(xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value) + dCapitalacumulado + dValorAbono
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value = CDbl(xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value) + dCapitalacumulado


                ' In the example SaldoCapital drops and KPAGADO rises by 250, and SaldoAFavor
                ' becomes 50. It is replaced, not added to.
                PRSTMSSALDOS.SaldoCapital -= (dCapitalacumulado + dValorAbono)
                PRSTMSSALDOS.KPAGADO += (dCapitalacumulado + dValorAbono)

                PRSTMSSALDOS.SaldoAFavor = dValorAbono

                ' All movements carry the paid-instalment count Cpagadas and the scheduled date.
                ' They must be added before procesar is called.
                oDetalle.addValor("SaldoCapital", "CR", (dCapitalacumulado + dValorAbono), "", PRSTMSSALDOS.Cpagadas, dFechaProgramadoPagar, "", "", "0", "")
                oDetalle.addValor("SaldoAFavor", "DB", dValorAbono, "", PRSTMSSALDOS.Cpagadas, dFechaProgramadoPagar, "", "", "0", "")
                oDetalle.addValor("KPAGADO", "DB", (dCapitalacumulado + dValorAbono), "", PRSTMSSALDOS.Cpagadas, dFechaProgramadoPagar, "", "", "0", "")

                oDetalle = oDetalle
                procesar("0806", idDiarioCDPT, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                ' The leftover goes back to the caller as the saldo a favor.
                dValorSF = dValorAbono

            Else

                Dim lscuota = PRSTMSSALDOS.Cpagadas
                Dim lint = PRSTMSSALDOS.Cpagadas

                Dim ldt As DateTime

                ' ldt is the due date of the next instalment: FechaInicial moved forward by the
                ' number of paid instalments.
                ldt = FechaInicial.AddMonths(PRSTMSSALDOS.Cpagadas)

                Dim dias As Integer

                ' dias counts the days from the scheduled payment date to ldt. It is positive when
                ' paying early and negative when the date is past ldt.
                dias = DateDiff(DateInterval.Day, dFechaProgramadoPagar, ldt)

                Dim dInteres As Double = 0
                Dim dInteresvalorprogramado As Double = 0

                ' Example: SaldoCapital 1000, Interes 0.02, dias 15, abono 300. That gives
                ' dInteres 1000*0.02/30*15 = 10 and dInteresvalorprogramado 700*0.02/30*15 = 7, a
                ' difference of 3.
                dInteres = PRSTMSSALDOS.SaldoCapital * Interes / 30 * dias
                dInteresvalorprogramado = (PRSTMSSALDOS.SaldoCapital - dValorAbono) * Interes / 30 * dias

                ' The interest difference (3 in the example) is booked as interest and the rest of
                ' the abono (297) as capital. The two parts always add back to the abono.
                xCuotaContable.Attributes.GetNamedItem("CapitalABC").Value = dValorAbono - (dInteres - dInteresvalorprogramado)
                xCuotaContable.Attributes.GetNamedItem("InteresABC").Value = dInteres - dInteresvalorprogramado
                ' Nothing is left over in this branch, because the whole abono is split between
                ' capital and interest.
                xCuotaContable.Attributes.GetNamedItem("SFavorABC").Value = 0

                xCuotaContable.Attributes.GetNamedItem("TotalC").Value = (dValorAbono - (dInteres - dInteresvalorprogramado)) + (dInteres - dInteresvalorprogramado)
                xCuotaContable.Attributes.GetNamedItem("TotalCCorriente").Value = (dValorAbono - (dInteres - dInteresvalorprogramado)) + (dInteres - dInteresvalorprogramado)

                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("CapitalABC").Value = dValorAbono - (dInteres - dInteresvalorprogramado)
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("InteresABC").Value = dInteres - dInteresvalorprogramado

                ' Both grandparent totals grow by the full abono, since capital part plus interest
                ' part equals it.
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value = CDbl(xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value) + (dValorAbono - (dInteres - dInteresvalorprogramado)) + (dInteres - dInteresvalorprogramado)
                xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value = CDbl(xCuotaContable.ParentNode.ParentNode.Attributes.GetNamedItem("TotalCCorriente").Value) + (dValorAbono - (dInteres - dInteresvalorprogramado)) + (dInteres - dInteresvalorprogramado)

                ' Only the capital part reduces SaldoCapital and is added to KPAGADO. No
                ' SaldoAFavor movement is posted.
                PRSTMSSALDOS.SaldoCapital -= dValorAbono - (dInteres - dInteresvalorprogramado)
                PRSTMSSALDOS.KPAGADO += dValorAbono - (dInteres - dInteresvalorprogramado)

                oDetalle.addValor("SaldoCapital", "CR", dValorAbono - (dInteres - dInteresvalorprogramado), "", PRSTMSSALDOS.Cpagadas, dFechaProgramadoPagar, "", "", "0", "")
                oDetalle.addValor("KPAGADO", "DB", dValorAbono - (dInteres - dInteresvalorprogramado), "", PRSTMSSALDOS.Cpagadas, dFechaProgramadoPagar, "", "", "0", "")

                oDetalle = oDetalle
                procesar("0806", idDiarioCDPT, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

            End If


        End If

    End Function

#End Region

#Region "Reversar procesos"

    ''' <summary>
    ''' Restores the process states recorded for a journal entry and tags the change with the
    ''' reversal journal isIdDiarioRV.
    ''' </summary>
    Public Sub reversarTProcesos(ByVal isIdDiarioRV As String, ByVal idDiario As String, insIdTrx As String)

        Dim lsEstado As String
        Dim lsSubEstado As String
        Dim lsPendientePor As String
        Dim xmlAuxRes As New XmlDocument
        Dim ofrnkatios As FRNKatios = New FRNKatios(gsIdKatios)
        ' TOP 1 with FechaHoraIni DESC selects the most recent TRAMITE row of this loan and
        ' journal entry. Single quotes are doubled before being spliced in.
        Dim lsSQL As String = "SELECT TOP 1* FROM TDetalleProcesos TD WHERE IDKatios='" & Replace(IdKatios, "'", "''") & "' AND  " & _
                              "IDProceso='TRAMITE' AND Ctivo='" & Replace(IdPrestamo, "'", "''") & "' and IDDiario='" & Replace(idDiario, "'", "''") & "'  ORDER BY FechaHoraIni DESC FOR xml auto, type"

        xmlAuxRes = ofrnkatios.ejecutarQueryGenerico(lsSQL, "1", "0")

        ' With no row, or a row whose SubEstadoPre is NULL, the attribute is missing and nothing
        ' is changed.
        If Not xmlAuxRes.SelectSingleNode("RESPUESTA/TD/@SubEstadoPre") Is Nothing Then
            Dim lssubEstadoPre As String = xmlAuxRes.SelectSingleNode("RESPUESTA/TD/@SubEstadoPre").InnerText
            Dim lsEstadoPre As String = xmlAuxRes.SelectSingleNode("RESPUESTA/TD/@EstadoPre").InnerText
            Dim lsSubEstadoTD As String = xmlAuxRes.SelectSingleNode("RESPUESTA/TD/@SubEstado").InnerText
            Dim lsEstadoTD As String = xmlAuxRes.SelectSingleNode("RESPUESTA/TD/@Estado").InnerText
            Dim lsPendiente As String = "PROCESO"

            ' For transaction "0015" the previous substate becomes the current one. The previous
            ' state is set to CREADO/MOTOR4 and the current state to CREADO.
            If insIdTrx.Trim.Equals("0015") Then
                lsSubEstadoTD = lssubEstadoPre
                lssubEstadoPre = "MOTOR4"
                lsEstadoPre = "CREADO"
                lsEstadoTD = "CREADO"
            End If

            Dim xmlParametros As New XmlDocument
            Dim xmlRespuesta As New XmlDocument
            Dim oRNProceso As RNProceso
            xmlRespuesta.LoadXml("<RESPUESTA></RESPUESTA>")
            oRNProceso = New RNProceso(IdKatios, loParametros.TipoDocUsuarioActivo, loParametros.UsuarioActivo)
            ' The pending marker is always "PROCESO". The reversal journal isIdDiarioRV is passed,
            ' not the journal that was queried.
            oRNProceso.cambiarEstado(IdKatios, "TRAMITE", IdPrestamo, lsEstadoPre,
                                     lssubEstadoPre, lsEstadoTD,
                                     lsSubEstadoTD, lsPendiente, "", "", isIdDiarioRV, False, True, False, "", "", Nothing, "")

        End If

    End Sub

#End Region

#Region "Reversar Desembolso Cartera"

    ''' <summary>
    ''' Calls the disbursement routine once for each PRSTMSCC row recorded for this journal entry,
    ''' loan and katios.
    ''' </summary>
    Public Sub reversarPrstmsCC(ByVal isIdDiario As String)

        Dim lsSQL As String
        Dim xmlAuxRes As New XmlDocument
        Dim ofrnkatios As FRNKatios = New FRNKatios(gsIdKatios)

        ' ISNULL replaces NULL with the text 'NULL'. FOR XML AUTO leaves NULL columns out, so
        ' without it the attribute lookups below would find no attribute.
        lsSQL = " SELECT Tipo,NoObligacion,ISNULL(NDocEntidad,'NULL')  NDocEntidad,ISNULL(TDocEntidad,'NULL')  TDocEntidad" & _
                " FROM PRSTMSCC WHERE IDDiario='" & Replace(isIdDiario, "'", "''") & "' AND Idkatios='" & Replace(IdKatios, "'", "''") & "' AND IDPRESTAMO='" & Replace(IdPrestamo, "'", "''") & "' FOR xml auto, type"

        xmlAuxRes = ofrnkatios.ejecutarQueryGenerico(lsSQL, "1", "0")

        If Not xmlAuxRes.SelectSingleNode("RESPUESTA/PRSTMSCC") Is Nothing Then
            For Each lxmNodo As XmlNode In xmlAuxRes.SelectNodes("RESPUESTA/PRSTMSCC")
                Dim lsxml As String = "<RESPUESTA>"

                ' The values are concatenated into the XML text as they are, with no escaping.
                lsxml &= "<TIPO>" & lxmNodo.Attributes("Tipo").InnerText & "</TIPO>"
                lsxml &= "<NOOBLIGACION>" & lxmNodo.Attributes("NoObligacion").InnerText & "</NOOBLIGACION>"
                lsxml &= "<NDOCENTIDAD>" & lxmNodo.Attributes("NDocEntidad").InnerText & "</NDOCENTIDAD>"
                lsxml &= "<TDOCENTIDAD>" & lxmNodo.Attributes("TDocEntidad").InnerText & "</TDOCENTIDAD>"
                lsxml &= "<IDPRESTAMO>" & IdPrestamo & "</IDPRESTAMO>"
                ' Every rebuilt request carries IDDIARIO 0, whatever journal entry the row came
                ' from.
                lsxml &= "<IDDIARIO>0</IDDIARIO>"
                lsxml &= "</RESPUESTA>"

                ' The entity document number is passed both as the first argument and inside the
                ' XML.
                ofrnkatios.prestamo_DesembolsoCartera(lxmNodo.Attributes("NDocEntidad").InnerText, Nothing, 0, lsxml)
            Next
        End If

    End Sub

#End Region

End Class
