' Resolves a named placeholder, such as @VCUOTA or @MOMENTO, to a string value for one loan
' payment. The name may carry a single arithmetic operator and a numeric operand. The value is
' looked up in the request parameters in xParametros, in the product payment configuration, in the
' loan held in oPrstm, or through queries run on oCmdEjecutar. The operand is applied at the end.
' Some placeholders also overwrite the VLR attribute of xParametros, so later reads of VLR by the
' caller see the resolved amount.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Security


Partial Public Class ABCuotas
    Implements MetodPago

#Region "variables"
#End Region

    Private Function retomarValor(sNombre As String, ByRef xParametros As XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional bSAF As Boolean = False, Optional bVEspecida As Boolean = False, Optional xNodeC As XmlNode = Nothing) As String Implements MetodPago.retomarValor
        Dim sValor As String = "0", sPostPa As String = "0", sAplicaPT As String = "0", blnMultiplica As Boolean = False, sSigno As String = "", dValSigno As Decimal = 0
        Dim sExedentes As String = "0", blnSigno As Boolean = False
        Dim dtMomento As DateTime, dValPago As Decimal
        Dim sRef As String = ""

        ' Splits off an operator and its number. For "@VPAGO/2", the number is 2 and the name
        ' becomes "@VPAGO". For "100-@PGTO", the number comes first, so blnSigno records that
        ' order, and the subtraction at the end becomes 100 minus the value.
        For Each sOperador As String In sOperadores.Split(",")
            If sNombre.Contains(sOperador) Then
                If IsNumeric(sNombre.Split(sOperador)(0)) Then
                    blnSigno = True
                    dValSigno = sNombre.Split(sOperador)(0)
                Else
                    dValSigno = sNombre.Split(sOperador)(1)
                End If
                sSigno = sOperador
                blnMultiplica = True
                ' The name is stripped, and the loop ends, only if something remains once the
                ' operator and the number are removed. Otherwise the loop tries the next operator,
                ' while blnMultiplica and the captured number stay set.
                If Not sNombre.Replace(sOperador, "").Replace(dValSigno, "").Trim = String.Empty Then
                    sNombre = sNombre.Replace(sOperador, "").Trim
                    sNombre = sNombre.Replace(dValSigno, "").Trim
                    Exit For
                End If
            End If
        Next

        Dim sPost As String = "0"
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']") IsNot Nothing Then sPost = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']").InnerText

        ' VLR must be present and numeric, because CDec runs on its InnerText with no null check.
        ' A gdValorPago other than -1 replaces it as the amount reported by @VPAGO.
        Dim valorTrnx As Decimal = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        If Not gdValorPago = -1 Then valorTrnx = gdValorPago

        Dim sAF As String
        ' When the ASFCUOTA flag applies, its APLICA text is used as given. Otherwise CInt(bSAF)
        ' is used, which in VB gives "-1" for True and "0" for False.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) Then
                sAF = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value
            Else
                sAF = CInt(bSAF)
            End If
        Else
            sAF = CInt(bSAF)
        End If

        ' sPostPa and sAplicaPT stay "0" unless the attribute text converts to True. In that case
        ' the raw text, for example "1" or "True", is what the placeholder returns.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText) Then
                sPostPa = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText
            End If
        End If
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText) Then
                sAplicaPT = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText
            End If
        End If
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes("APLICA").Value) Then
                sExedentes = "1"
            End If
        End If
        Dim oLorrinix As FRNLorrinix = New FRNLorrinix(oPrstm.IdLorrinix)
        Dim coProducto As XmlDocument
        Dim xDPRoductos As XmlDocument
        Dim PagoTotal As XmlDocument
        ' The product definition cached on the loan is preferred over a new database lookup. Its
        ' /RESPUESTA/row must carry an xAPLPago attribute, which holds XML text parsed into
        ' xDPRoductos. The later lookups read xDPRoductos with no null check, so a product
        ' document is required.
        If oPrstm.XProductoO Is Nothing Then
            coProducto = oLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            coProducto = oPrstm.XProductoO
        End If

        If coProducto IsNot Nothing Then
            xDPRoductos = New XmlDocument
            xDPRoductos.LoadXml(coProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            If Not coProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoTotal") Is Nothing Then
                PagoTotal = New XmlDocument
                PagoTotal.LoadXml(coProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoTotal").Value)
            End If
        End If
        ' The product configuration can remap a name. If a PAGOS/VALORES/VALOR node has the
        ' upper-cased name, its VALOR replaces the name before the Select Case. The remap happens
        ' only once, and a literal result falls to Case Else and is returned as-is.
        If Not xDPRoductos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='" & sNombre.Trim.ToUpper & "']") Is Nothing Then
            sNombre = xDPRoductos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='" & sNombre.Trim.ToUpper & "']").Attributes("VALOR").Value
        End If
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then dValPago = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText)
        ' If FPG is absent, dtMomento keeps DateTime.MinValue, so @MOMENTO then resolves to "PRE".
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") Is Nothing Then dtMomento = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then sRef = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText


        Select Case sNombre.ToUpper
            Case "@APAUMENTASF"
                If Not PagoTotal Is Nothing Then
                    ' Returns 1 when any PTOTAL entry of the optional PagoTotal document has
                    ' AUMENTASF='1', and 0 otherwise, including when PagoTotal was never loaded.
                    If PagoTotal.SelectNodes("PGTOTAL/PTOTAL[@AUMENTASF='1']").Count > 0 Then
                        sValor = 1
                    Else
                        sValor = 0
                    End If
                Else
                    sValor = 0
                End If

            Case "@PGTO"
                sValor = dValPago
            Case "@VMINIMO"
                Dim dValMinimo As Decimal = 0
                If Not xDPRoductos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") Is Nothing Then dValMinimo = CDec(xDPRoductos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value)
                sValor = dValMinimo
            ' The net instalment is ValorCuotaTotal minus VMINIMO, less taxes. For example, with
            ' ValorCuotaTotal 100000, VMINIMO 0 and one IMPUESTO of VALOR 19, the result is 100000
            ' - 19000 = 81000.
            Case "@VCUOTA"
                Dim dValMinimo As Decimal = 0
                If Not xDPRoductos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") Is Nothing Then dValMinimo = CDec(xDPRoductos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value)
                sValor = oPrstm.ValorCuotaTotal - dValMinimo
                ' With bVEspecida set, the single TotalImpuestos amount from xNodeC is subtracted.
                ' Otherwise each IMPUESTO percentage is taken from ValorCuotaTotal and the result
                ' is rounded after every tax.
                If bVEspecida Then
                    If Not xNodeC Is Nothing Then
                        If Not xNodeC.Attributes("TotalImpuestos") Is Nothing Then
                            sValor = oPrstm.ValorCuotaTotal - dValMinimo - xNodeC.Attributes("TotalImpuestos").Value
                        End If
                    End If
                Else
                    If Not oPrstm.xImpuestos Is Nothing Then

                        For Each nImpuesto As XmlNode In oPrstm.xImpuestos.SelectNodes("/IMPUESTOS/CARGO")
                            For Each nImp As XmlNode In nImpuesto.SelectNodes("IMPUESTO")
                                sValor = Math.Round(CDec(sValor) - ((CDec(nImp.Attributes("VALOR").Value) / 100) * oPrstm.ValorCuotaTotal), 0)
                            Next

                        Next
                    End If
                End If
            Case "@SOLICITADO"
                sValor = oPrstm.CapitalSolicitado
            Case "@INICIAL"
                sValor = oPrstm.CapitalInicial
            Case "@APLICAPAGOTOTAL"
                sValor = sAplicaPT
            Case "@APLICAEXCEDENTE"
                sValor = sExedentes
            Case "@PLAZO"
                sValor = oPrstm.Plazo
            Case "@CPAGADAS"
                sValor = oPrstm.PRSTMSSALDOS.Cpagadas
            Case "@CCAUSADAS"
                sValor = oPrstm.PRSTMSSALDOS.Ccausadas
            Case "@VPAGO"
                sValor = valorTrnx
            Case "@SUBESTADO"
                If Not oPrstm.SubEstadoPR Is Nothing Then
                    sValor = oPrstm.SubEstadoPR.Trim
                Else
                    sValor = ""
                End If
            Case "@ESTADO"
                If oPrstm.IdEstado Is Nothing Then
                    sValor = ""
                Else
                    sValor = oPrstm.IdEstado.Trim
                End If
            Case "@MOMENTO"
                ' "PRE" means the payment date is on or before the loan start date. "POST" needs
                ' both SaldoCapital and SCActual to round to 0. Any other state is "DURANTE".
                If dtMomento <= oPrstm.FechaInicial Then
                    sValor = "PRE"
                Else
                    If Math.Round(oPrstm.PRSTMSSALDOS.SaldoCapital, 0) = 0 AndAlso Math.Round(Decimal.Parse(oPrstm.PRSTMSSALDOS.SCActual), 0) = 0 Then
                        sValor = "POST"
                    Else
                        sValor = "DURANTE"
                    End If

                End If

            Case "@REFERENCIA"
                sValor = sRef.Trim.ToUpper
            Case "@ASFAVOR"
                sValor = sAF
            Case "@POSTPA"
                sValor = sPostPa
            Case "@POSTFECHA"
                sValor = sPost
            ' Reads the PAGADO amount of the SFTERCEROS concept from the loan's concept totals, or
            ' 0 if that concept is absent. It also writes that amount into VLR.
            Case "@SFTERCEROS"
                Dim xSaldosFondo As New XmlDocument
                xSaldosFondo = DirectCast(oLorrinix.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar), XmlDocument)
                Dim SaldoFondo As XmlNode
                SaldoFondo = xSaldosFondo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SFTERCEROS']")
                If SaldoFondo IsNot Nothing Then
                    sValor = CDec(SaldoFondo.Attributes("PAGADO").Value)
                Else
                    sValor = 0
                End If
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") Is Nothing Then xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValor
            ' Same as @SFTERCEROS, but for the SFREFERENCIAS concept.
            Case "@SFREFERENCIAS"
                Dim xSaldosFondo As New XmlDocument
                xSaldosFondo = DirectCast(oLorrinix.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar), XmlDocument)
                Dim SaldoFondo As XmlNode
                SaldoFondo = xSaldosFondo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SFREFERENCIAS']")
                If SaldoFondo IsNot Nothing Then
                    sValor = CDec(SaldoFondo.Attributes("PAGADO").Value)
                Else
                    sValor = 0
                End If
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") Is Nothing Then xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValor
            Case "@SFAVOR"
                sValor = oPrstm.PRSTMSSALDOS.SaldoAFavor
                ' The credit balance also becomes the transaction amount in VLR, when that node
                ' exists.
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") Is Nothing Then xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValor

            Case "@PCXC"
                sValor = 0
                ' A present PCXC value is copied into VLR without a null check on VLR. VLR was
                ' already required earlier, when valorTrnx was read.
                If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']") Is Nothing Then
                    sValor = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']").InnerText
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValor
                End If
            Case "@IMP"
                sValor = "0"
                ' Taxes come only from xNodeC when bVEspecida is set. Without it, the result stays
                ' "0" and loan tax data is not consulted.
                If bVEspecida Then
                    If Not xNodeC Is Nothing Then
                        If Not xNodeC.Attributes("TotalImpuestos") Is Nothing Then
                            sValor = xNodeC.Attributes("TotalImpuestos").Value
                        End If
                    End If
                End If

            Case "@IMTOTAL"
                sValor = oPrstm.PRSTMSSALDOS.IMTOTAL
            Case "@CUACTUAL"
                ' Gives the number of the current instalment. With Cpagadas 3 and SCActual 0 the
                ' result is 4. With SCActual 500 it falls back to 3, since the instalment still
                ' being paid counts as current.
                sValor = oPrstm.PRSTMSSALDOS.Cpagadas + 1
                If Not oPrstm.PRSTMSSALDOS.SCActual = 0 Then
                    sValor = sValor - 1
                End If
            Case "@FMCUACTUAL"
                sValor = oPrstm.PRSTMSSALDOS.Cpagadas + 1
                If Not oPrstm.PRSTMSSALDOS.SCActual = 0 Then
                    sValor = sValor - 1
                End If
                ' The instalment number from above is used as a month offset from FechaInicial.
                ' For example, a start in month M and an offset of 4 gives month M+4, formatted as
                ' yyyyMM.
                Dim dtCuota As Date
                dtCuota = oPrstm.FechaInicial
                sValor = dtCuota.AddMonths(sValor).ToString("yyyyMM")

            Case "@REFCUACTUAL"
                ' The next instalment number is capped at Plazo, so a fully paid loan asks for its
                ' last instalment. With Plazo 12 and Cpagadas 12, instalment 12 is requested.
                sValor = oPrstm.PRSTMSSALDOS.Cpagadas + 1
                If sValor > oPrstm.Plazo Then sValor = oPrstm.Plazo
                Dim xRef As XmlDocument = oLorrinix.prestamo_getTRXCuotaTrx(sValor, oPrstm.IdPrestamo, oCmdEjecutar, False, False)
                sValor = ""
                ' Every REFERENCIA found on the instalment's transaction headers is joined with
                ' commas. Headers without that attribute are skipped, and the result is an empty
                ' string if none have it.
                For Each xEnc As XmlNode In xRef.DocumentElement.SelectNodes("//RESPUESTA/Diario/PrstmsEnc")
                    If Not xEnc.Attributes("REFERENCIA") Is Nothing Then
                        If sValor.Trim.Length = 0 Then
                            sValor &= xEnc.Attributes("REFERENCIA").Value
                        Else
                            sValor &= "," & xEnc.Attributes("REFERENCIA").Value
                        End If
                    End If
                Next
            Case "@FPMCUACTUAL"
                sValor = oPrstm.PRSTMSSALDOS.Cpagadas + 1
                If sValor > oPrstm.Plazo Then sValor = oPrstm.Plazo
                Dim xRef As XmlDocument = oLorrinix.prestamo_getTRXCuotaTrx(sValor, oPrstm.IdPrestamo, oCmdEjecutar, False, False)
                sValor = ""
                ' Same instalment query as @REFCUACTUAL. Here each FechaEfectiva of the Diario
                ' nodes directly under the document element is collected, formatted as yyyyMM and
                ' joined with commas.
                For Each xEnc As XmlNode In xRef.DocumentElement.SelectNodes("Diario")
                    If Not xEnc.Attributes("FechaEfectiva") Is Nothing Then
                        If sValor.Trim.Length = 0 Then
                            sValor &= CDate(xEnc.Attributes("FechaEfectiva").Value).ToString("yyyyMM")
                        Else
                            sValor &= "," & CDate(xEnc.Attributes("FechaEfectiva").Value).ToString("yyyyMM")
                        End If

                    End If
                Next

            Case "@RELIQUIDACION"
                If Not xDPRoductos.SelectSingleNode("PAGOS") Is Nothing Then
                    If Not xDPRoductos.SelectSingleNode("PAGOS").Attributes("RELIQUIDACION") Is Nothing Then
                        sValor = xDPRoductos.SelectSingleNode("PAGOS").Attributes("RELIQUIDACION").Value
                        ' Only the exact text "APLICA" gives "1". Any other value gives "0", as
                        ' does a missing attribute or a missing PAGOS node.
                        If sValor = "APLICA" Then
                            sValor = "1"
                        Else
                            sValor = "0"
                        End If
                    Else
                        sValor = "0"
                    End If
                Else
                    sValor = "0"
                End If
            Case Else


                sValor = sNombre


        End Select


        ' Applies the operator parsed at the start, so the resolved value must be numeric whenever
        ' an operator was given. For "+" and "*" the order does not matter. For "-" and "/",
        ' blnSigno decides whether the number is on the left: "@VPAGO/2" with 5000 gives 2500, and
        ' "10000-@VPAGO" gives 5000. A zero divisor throws.
        If blnMultiplica Then
            Select Case sSigno
                Case "+"
                    sValor = dValSigno + CDec(sValor)
                Case "-"
                    If blnSigno Then
                        sValor = dValSigno - CDec(sValor)
                    Else
                        sValor = CDec(sValor) - dValSigno
                    End If
                Case "/"
                    If blnSigno Then
                        sValor = dValSigno / CDec(sValor)
                    Else
                        sValor = CDec(sValor) / dValSigno
                    End If
                Case "*"
                    sValor = dValSigno * CDec(sValor)
            End Select

        End If

        ' Decimal results reach the caller as strings, through VB's implicit conversion using the
        ' current culture.
        Return sValor
    End Function

End Class
