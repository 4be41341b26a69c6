' Resolves formula tokens for a loan, such as "@PLAZO" or "2*@CPAGADAS", into string values. It
' reads loan fields, balance counters, the product's payment settings and the caller's parameter
' XML, and may write results back into that XML. The class also counts whole elapsed months
' between two dates and finds the rate whose period covers a payment date. retomarValor first
' strips one arithmetic operator and its numeric operand, then resolves the bare token, and only
' then applies the operator.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Xml

Imports PrisaDex
Imports ElraZo


Partial Public Class PRSTSM

    ''' <summary>
    ''' Returns the value as a string; numeric results pass through implicit Decimal-to-String
    ''' conversions. Unrecognised tokens come back unchanged, so a plain literal such as "5"
    ''' resolves to itself.
    ''' </summary>
    Private Function retomarValor(ByVal sNombre As String, ByRef xParametros As XmlDocument, ByVal oCmdEjecutar As SqlCommand) As String
        Dim sResp As String = "0"
        ' Operators are tried in this order and the first one found in the name is used, so a
        ' token holds at most one operation.
        Dim sOpr As String = "+,-,*,/"

        Dim postPago As String = "0"
        Dim sPagoTotalAplica As String = "0"
        Dim dFpago As Date = Date.Now
        Dim bOp As Boolean = False
        Dim sValorOp As String
        Dim multiplicador As Decimal = 0
        Dim aFavor As String = "0"
        Dim xPagos As New XmlDocument
        Dim oFrn As New FRNLorrinix(IdLorrinix)
        Dim flagUtilizaValor As Boolean = False
        Dim postFecha As String = "0"
        Dim XCxP As XmlDocument
        Dim oCargo As PrisaDex.PrestamosCargos
        Dim xOpr As XmlDocument
        Dim _matrix As New XmlDocument

        ' cargos a calcular manejo de sIndices
        _matrix = oFrn.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)
        Dim tasaUsuraMora As Double = 0.0232

        If xParametros.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='FPAGO']") IsNot Nothing Then
            dFpago = xParametros.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='FPAGO']").InnerText
        End If


        For Each sIndice As String In sOpr.Split(",")
            If sNombre.Contains(sIndice) Then
                ' A numeric left side means the constant comes first, as in "10-@PLAZO". That
                ' order matters for - and / below; otherwise the constant is taken from the right
                ' side.
                If IsNumeric(sNombre.Split(sIndice)(0)) Then
                    flagUtilizaValor = True
                    multiplicador = CDec(sNombre.Split(sIndice)(0))
                Else
                    multiplicador = CDec(sNombre.Split(sIndice)(1))
                End If
                sValorOp = sIndice
                bOp = True
                ' The name is the part on the other side of the operator, so "2*@PLAZO" leaves
                ' "@PLAZO". The loop stops only if that part is not empty.
                Dim sResto As String = sNombre.Split(sIndice)(If(IsNumeric(sNombre.Split(sIndice)(0)), 1, 0)).Trim
                If sResto <> String.Empty Then
                    sNombre = sResto
                    Exit For
                End If
            End If
        Next


        ' A cached product document on the instance is used when present, which avoids a query per
        ' token.
        If XProductoO Is Nothing Then
            xOpr = oFrn.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xOpr = XProductoO
        End If
        ' The payment settings are an XML string stored in the xAPLPago attribute of the first
        ' row. Without a product document xPagos stays empty and the VMINIMO lookups below yield
        ' 0.
        If xOpr IsNot Nothing Then xPagos.LoadXml(xOpr.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)


        Select Case sNombre.ToUpper
            Case "@VMINIMO"
                Dim vminimo As Decimal = 0
                If xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then
                    vminimo = xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value
                End If
                sResp = vminimo
            Case "@VCUOTA"
                Dim vminimo As Decimal = 0
                If xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then
                    vminimo = xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value
                End If
                ' The instalment value excludes the configured minimum; with ValorCuotaTotal 500
                ' and VMINIMO 50 this gives 450.
                sResp = CDec(ValorCuotaTotal - vminimo)

            Case "@SOLICITADO"
                sResp = CapitalSolicitado
            Case "@INICIAL"
                sResp = CapitalInicial
            Case "@APLICAPAGOTOTAL"
                'Se fija en 0 para que calcule los valores correctamente sin abonar
                sResp = sPagoTotalAplica
            Case "@PLAZO"
                sResp = Plazo
            Case "@CPAGADAS"
                sResp = PRSTMSSALDOS.Cpagadas
            Case "@CCAUSADAS"
                sResp = PRSTMSSALDOS.Ccausadas
            Case "@VCOBRADOMAD"

                sResp = CDec(xParametros.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='VCOBRADOMAD']").InnerText)

            Case "@SUBESTADO"
                If SubEstadoPR IsNot Nothing Then
                    sResp = SubEstadoPR.Trim
                Else
                    sResp = ""
                End If
            Case "@ESTADO"
                If IdEstado Is Nothing Then
                    sResp = ""
                Else
                    sResp = IdEstado.Trim
                End If
            Case "@ASFAVOR"
                sResp = aFavor
            Case "@POSTPA"
                sResp = postPago
            Case "@POSTFECHA"
                sResp = postFecha
            Case "@SFAVOR"
                sResp = PRSTMSSALDOS.SaldoAFavor
                ' xParametros is passed ByRef, so writing the result into the VLR attribute
                ' changes the caller's document as a side effect.
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") IsNot Nothing Then
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sResp
                End If
            Case "@PCXC"
                sResp = 0
                ' The PCXC attribute from the caller is returned and also copied into VLR.
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']") IsNot Nothing Then
                    sResp = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']").InnerText
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sResp
                End If
            Case "@IMTOTAL"
                sResp = PRSTMSSALDOS.IMTOTAL
            Case "@CUACTUAL"
                ' The current instalment is the next unpaid one unless SCActual is nonzero. With
                ' Cpagadas 3 this gives 4 when SCActual is 0 and 3 otherwise.
                sResp = PRSTMSSALDOS.Cpagadas + 1
                If PRSTMSSALDOS.SCActual <> 0 Then
                    sResp = sResp - 1
                End If
            Case "@FMCUACTUAL"
                sResp = PRSTMSSALDOS.Cpagadas + 1
                If PRSTMSSALDOS.SCActual <> 0 Then
                    sResp = sResp - 1
                End If
                ' The same instalment number is used as a month offset from FechaInicial, so
                ' instalment 4 maps to the year and month four months after the start.
                sResp = FechaInicial.AddMonths(sResp).ToString("yyyyMM")
            Case "@REFCUACTUAL"
                Dim xCuotas As XmlDocument
                xCuotas = oFrn.prestamo_getTRXCuotaTrx(PRSTMSSALDOS.Cpagadas, IdPrestamo, oCmdEjecutar, False, False)
                sResp = ""
                ' References of every returned entry are joined with commas, and an empty result
                ' means no entry carried REFERENCIA.
                For Each nCuota As XmlNode In xCuotas.SelectNodes("Diario/PrstmsEnc")
                    If nCuota.Attributes("REFERENCIA") IsNot Nothing Then
                        If sResp.Trim.Length = 0 Then
                            sResp += nCuota.Attributes("REFERENCIA").Value
                        Else
                            sResp = sResp + "," + nCuota.Attributes("REFERENCIA").Value
                        End If
                    End If
                Next
            Case "@COBRADOFIANZA"
                ' DateInterval value 4 is Day, so the difference below is counted in days and
                ' grouped into 30-day periods.
                Dim tipoPeriodo As DateInterval = 4 'meses
                Const numeroPeriodos As Integer = 30 'dias
                Dim cargoXperiodos As Integer

                Dim fPagoActual As Date = DateAdd("m", PRSTMSSALDOS.Cpagadas, FechaInicial)
                Dim fPrestamo As Date = Now

                ' Fix truncates toward zero, so a due date in the future gives a negative count
                ' that rounds up. Twenty days ahead is -0.67, which becomes 0, while 65 days past
                ' gives 2.
                cargoXperiodos = Fix(DateDiff(tipoPeriodo, fPagoActual, fPrestamo.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) / numeroPeriodos)

                oCargo = PrestamosCargos.Find(Function(x) x.IdCargo = "021208")

                If oCargo IsNot Nothing Then
                    ' The charge is spread evenly over the term and multiplied by paid instalments
                    ' minus elapsed periods. With Valor 1200, Plazo 12, Cpagadas 5 and 2 periods
                    ' this is 100 * 3 = 300.
                    sResp = oCargo.Valor / Plazo * (PRSTMSSALDOS.Cpagadas - cargoXperiodos)
                Else
                    sResp = 0
                End If
            Case "@TOTALFIANZA"
                oCargo = PrestamosCargos.Find(Function(x) x.IdCargo = "021208")
                If oCargo IsNot Nothing Then
                    ' This depends only on the charge existing; its own value is ignored. With
                    ' CapitalInicial 1000000 the result is 23200.
                    sResp = tasaUsuraMora * CapitalInicial
                Else
                    sResp = 0
                End If

            Case "@FPMCUACTUAL"
                Dim xCuotas As XmlDocument
                xCuotas = oFrn.prestamo_getTRXCuotaTrx(PRSTMSSALDOS.Cpagadas, IdPrestamo, oCmdEjecutar, False, False)
                sResp = ""
                ' Same joining pattern as the references case, but it reads FechaEfectiva on the
                ' Diario nodes and formats each as yyyyMM.
                For Each nCuota As XmlNode In xCuotas.SelectNodes("Diario")
                    If nCuota.Attributes("FechaEfectiva") IsNot Nothing Then
                        If sResp.Trim.Length = 0 Then
                            sResp = sResp + CDate(nCuota.Attributes("FechaEfectiva").Value).ToString("yyyyMM")
                        Else
                            sResp = sResp + "," + CDate(nCuota.Attributes("FechaEfectiva").Value).ToString("yyyyMM")
                        End If
                    End If
                Next
            Case "@VALORDEUDA"
                sResp = CDec(xParametros.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='VALORDEUDA']").InnerText)
            Case Else
                If sNombre.Contains("@CARGO") Then
                    ' What remains after removing the prefix and operator is the charge id.
                    sResp = getCargo(sNombre.Replace("@CARGO", "").Replace(sValorOp, ""))

                ElseIf sNombre.Contains("@PAGADO") Then

                    ' The concept matrix is fetched again here, so the paid amount reflects the
                    ' database at this call and not the copy loaded at the start.
                    _matrix = oFrn.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)
                    Dim nodoTmp As XmlNode = _matrix.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" + sNombre.Replace("@PAGADO", "").Replace(sValorOp, "") + "']")
                    If nodoTmp IsNot Nothing Then
                        sResp = nodoTmp.Attributes("PAGADO").Value
                    Else
                        sResp = 0
                    End If
                Else
                    sResp = sNombre
                End If
        End Select

        ' Addition and multiplication ignore operand order. For - and / the order follows where
        ' the constant was written: "10-@PLAZO" with Plazo 12 gives -2, and "@PLAZO-2" gives 10.
        If bOp Then
            Select Case sValorOp
                Case "+"
                    sResp = multiplicador + CDec(sResp)
                Case "-"
                    If flagUtilizaValor Then
                        sResp = multiplicador - CDec(sResp)
                    Else
                        sResp = CDec(sResp) - multiplicador
                    End If
                Case "/"
                    If flagUtilizaValor Then
                        sResp = multiplicador / CDec(sResp)
                    Else
                        sResp = CDec(sResp) / multiplicador
                    End If
                Case "*"
                    sResp = multiplicador * CDec(sResp)
            End Select
        End If

        Return sResp

    End Function
    ''' <summary>
    ''' The result is returned through periodos.
    ''' </summary>
    Public Sub getPeriodosCartera(ByRef fInicial As Date, fFinal As Date, ByRef periodos As Integer)
        Dim _Fmes As Date = fFinal.AddMonths(1)
        Dim _Fdia1 As String = _Fmes.Year
        _Fdia1 = _Fdia1 & "/" & _Fmes.Month
        _Fdia1 = _Fdia1 + "/01"
        _Fmes = CDate(_Fdia1).AddDays(-1)

        ' Raw month difference, ignoring days. From day 15 of month 1 to day 15 of month 4 this is
        ' 3.
        periodos = (fFinal.Year - fInicial.Year) * 12 + fFinal.Month - fInicial.Month

        ' A month counts only once the final day passes the initial day, so the example above
        ' gives 2, and a final day of 16 keeps 3.
        If fFinal.Day <= fInicial.Day Then
            periodos = periodos - 1
        End If
        ' A final date before the initial one would give a negative count, which is clamped so
        ' callers always get zero or more.
        If periodos < 0 Then
            periodos = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns the rate whose period contains the payment date, or -1 when the date is unset or no
    ''' period matches.
    ''' </summary>
    Public Function calcularUsura(ByRef xAmortizacion As XmlDocument, ByVal dFechaPago As Date, ByVal oCmdEjecutar As SqlCommand) As Decimal

        Dim nSeleccion As XmlNode
        Dim nTmp As XmlNode
        Dim xUsuraPeriodos As XmlDocument

        ' An unset Date equals Nothing, so a default payment date skips the lookup and falls
        ' through to -1.
        If dFechaPago <> Nothing Then

            Dim bEncontro As Boolean = False
            Dim oFrn As New FRNLorrinix(gsIdLorrinix)
            ' The helper is given this loan instance before getUsura is called.
            oFrn.OCPrestamo = Me


            xUsuraPeriodos = New XmlDocument
            xUsuraPeriodos = oFrn.getUsura
            For Each nDtf As XmlNode In xUsuraPeriodos.SelectNodes("RESPUESTA/dtf")
                ' Both bounds are inclusive and the first matching period wins, so overlapping
                ' periods resolve to whichever the query lists first.
                If CDate(nDtf.Attributes("FechaI").Value) <= dFechaPago AndAlso CDate(nDtf.Attributes("FechaF").Value) >= dFechaPago Then
                    nSeleccion = nDtf
                    Exit For
                End If
            Next
            If nSeleccion Is Nothing Then
                nSeleccion = nTmp
            End If
            If nSeleccion IsNot Nothing Then
                ' The Valor attribute is converted implicitly from string to Decimal for the
                ' return value.
                calcularUsura = nSeleccion.Attributes("Valor").Value
                Exit Function
            End If

        End If

        Return -1
    End Function

End Class
