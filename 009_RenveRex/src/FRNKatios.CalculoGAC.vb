' Computes a late charge named GAC for overdue installments in an amortization XML and adds it to
' each installment's total. The entry Sub reads the flag and the payment date from the parameters
' document, and the rule and calculation mode from the installment node. It measures days from
' each due date to the payment date and passes the balance and day count to the calcularGAC
' Function. That Function looks up a percentage by day range in the product's PagoCuota
' configuration, and putNode_SumCuotaTotal writes the result back. getSiglaByNombreConcepto reads
' the same product configuration, taken from oPrestamo.XProductoO or fetched by product.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports ElraZo

Partial Public Class FRNKatios


#Region "Amortización"

    ''' <summary>
    ''' Changes xAmortizacion in place. nodoCuota supplies only the REGLA and CALCULO attributes;
    ''' the installments that get charged are selected from xAmortizacion itself. Any exception is
    ''' logged and rethrown.
    ''' </summary>
    Public Sub calcularGAC(ByRef xAmortizacion As XmlDocument, xParametros As XmlDocument, oPrestamo As PRSTSM, nodoCuota As XmlNode)
        Try
            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "calcularGAC Entro")
            Dim bAplica As Boolean = False
            Dim saldoCuota As Double = 0
            Dim iDiasMora As Integer = 0
            Dim valorGAC As Double = 0

            Dim Regla As String = ""
            Dim Calculo As String = ""

            Dim difDias As New Days360
            Dim fechaLiquidar As Date

            ' If FPG is absent, fechaLiquidar keeps Date's default value, so every day count comes
            ' out negative and no charge is added.
            If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") Is Nothing Then
                ' Si viene la fecha de pago
                fechaLiquidar = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
            End If

            ' The flag is looked up under either a PARAMETROS or an ATRIBUTOS root. The attribute
            ' text is converted implicitly to Boolean, so "True" and "False" work, while other
            ' text throws into the catch.
            If Not xParametros.DocumentElement.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='GAC']/@APLICA") Is Nothing Then
                bAplica = xParametros.DocumentElement.SelectSingleNode("/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='GAC']/@APLICA").InnerText
            ElseIf Not xParametros.DocumentElement.SelectSingleNode("/ATRIBUTOS/ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='GAC']/@APLICA") Is Nothing Then
                bAplica = xParametros.DocumentElement.SelectSingleNode("/ATRIBUTOS/ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='GAC']/@APLICA").InnerText
            End If


            If Not nodoCuota.Attributes("REGLA") Is Nothing Then
                Regla = nodoCuota.Attributes("REGLA").Value
            End If

            If Not nodoCuota.Attributes("CALCULO") Is Nothing Then
                Calculo = nodoCuota.Attributes("CALCULO").Value
            End If

            ' Both a true flag and a non-empty rule are needed. An unknown rule matches neither
            ' Case, and the method then does nothing.
            If bAplica = True And Regla <> "" Then

                Select Case Regla.ToUpper.Trim
                    Case "CTOTAL"


                        ' Only installments whose Estado is 3 or 5 are charged.
                        For Each Cuota As XmlNode In xAmortizacion.SelectNodes("/PRESTAMO/AmortizacionAlDia/Cuota[@Estado='3' or @Estado='5']")

                            ' Both values are reset for each installment, so a missing attribute
                            ' never carries over a value from the previous one.
                            saldoCuota = 0
                            iDiasMora = 0
                            ' The base is CuotaTotal plus ValorMoraTotal when they are numeric.
                            ' For example, 100000 and 5000 give 105000.
                            If Not Cuota.Attributes("CuotaTotal") Is Nothing AndAlso IsNumeric(Cuota.Attributes("CuotaTotal").Value) Then
                                saldoCuota += CDbl(Cuota.Attributes("CuotaTotal").Value)
                            End If

                            If Not Cuota.Attributes("ValorMoraTotal") Is Nothing AndAlso IsNumeric(Cuota.Attributes("ValorMoraTotal").Value) Then
                                saldoCuota += CDbl(Cuota.Attributes("ValorMoraTotal").Value)
                            End If

                            ' FINANCIERO counts actual calendar days. LINEAL, and any other or
                            ' empty CALCULO value, uses the Days360 helper with True as its third
                            ' argument.
                            Select Case Calculo.Trim.ToUpper
                                Case "FINANCIERO"
                                    If Not Cuota.Attributes("FechaVencimiento") Is Nothing AndAlso IsDate(Cuota.Attributes("FechaVencimiento").Value) Then
                                        iDiasMora = DateDiff(DateInterval.Day, CDate(Cuota.Attributes("FechaVencimiento").Value), fechaLiquidar)
                                    End If
                                Case "LINEAL"
                                    If Not Cuota.Attributes("FechaVencimiento") Is Nothing AndAlso IsDate(Cuota.Attributes("FechaVencimiento").Value) Then
                                        iDiasMora = difDias.Days360(CDate(Cuota.Attributes("FechaVencimiento").Value), fechaLiquidar, True)
                                    End If
                                Case Else
                                    If Not Cuota.Attributes("FechaVencimiento") Is Nothing AndAlso IsDate(Cuota.Attributes("FechaVencimiento").Value) Then
                                        iDiasMora = difDias.Days360(CDate(Cuota.Attributes("FechaVencimiento").Value), fechaLiquidar, True)
                                    End If
                            End Select

                            ' A charge is added only when both the balance and the day count are
                            ' positive. A due date on or after the payment date yields no charge.
                            If saldoCuota > 0 And iDiasMora > 0 Then
                                ' "*" makes the Function return the balance times the configured
                                ' percentage.
                                valorGAC = Me.calcularGAC(saldoCuota, iDiasMora, oPrestamo, "*")
                                putNode_SumCuotaTotal(valorGAC, Cuota, "Gac", xAmortizacion)
                                Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "El valor de GAC es de: " & valorGAC)
                            Else
                                Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "Alerta: El valor de los días de mora es " & iDiasMora & " El valor del saldo para calcular GAC es: " & saldoCuota)
                            End If
                        Next

                    ' MIGR writes a Gac attribute of 0 on the same installments, so each one
                    ' carries the attribute without its total changing in amount.
                    Case "MIGR"
                        For Each Cuota As XmlNode In xAmortizacion.SelectNodes("/PRESTAMO/AmortizacionAlDia/Cuota[@Estado='3' or @Estado='5']")
                            putNode_SumCuotaTotal(0, Cuota, "Gac", xAmortizacion)
                        Next
                End Select

            Else
                Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "No entro al calculo, por favor revisar si aplica y si tiene regla")
            End If
            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "calcularGAC Salio")
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "Error Exception: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the charge for dDiasTotal days, or 0 when no interval applies or any error occurs.
    ''' Unlike the Sub, it never rethrows.
    ''' </summary>
    Public Function calcularGAC(dValorDebe As Double, dDiasTotal As Integer, oPrestamo As PRSTSM, sTipoOperacion As String) As Double
        Try
            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "calcularGAC Entro")


            Dim xDProducto = New XmlDocument
            Dim xNodoProducto As XmlNode
            Dim xPgcuota = New XmlDocument
            Dim xPcuota = New XmlDocument

            Dim dValorImputar As Double = 0
            Dim dPorcImputar As Double = 0

            ' A product document already on the loan is reused. Otherwise it is fetched by product
            ' code.
            If Not oPrestamo.XProductoO Is Nothing Then
                xDProducto = oPrestamo.XProductoO
            Else
                xDProducto = empresa_DProductosxFondo(oPrestamo.Producto)
            End If

            xNodoProducto = xDProducto.SelectSingleNode("/RESPUESTA/row")
            ' The row's PagoCuota attribute holds XML as text and is parsed into its own document.
            ' A missing row or attribute throws, so the method returns 0.
            xPgcuota.LoadXml(xNodoProducto.Attributes("PagoCuota").InnerText)
            If Not xPgcuota.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='GAC']") Is Nothing Then

                ' The GAC entry is copied into a separate document so that the interval paths can
                ' start at /PCUOTA.
                xPcuota.LoadXml(xPgcuota.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='GAC']").OuterXml)

                ' Intervals are checked in document order, and the first one containing dDiasTotal
                ' decides the result. Overlapping ranges therefore favour the earlier entry.
                For Each Intervalo As XmlNode In xPcuota.SelectNodes("/PCUOTA/INTERVALO")
                    If Not Intervalo.Attributes("MINIMO") Is Nothing AndAlso Not Intervalo.Attributes("MAXIMO") Is Nothing AndAlso Not Intervalo.Attributes("VALOR") Is Nothing Then
                        ' Both bounds are inclusive. With MINIMO 1, MAXIMO 30 and 30 days, the
                        ' interval matches.
                        If CDbl(Intervalo.Attributes("MINIMO").Value) <= dDiasTotal And CDbl(Intervalo.Attributes("MAXIMO").Value) >= dDiasTotal Then
                            dPorcImputar = CDbl(Intervalo.Attributes("VALOR").Value)
                            If sTipoOperacion = "*" Then
                                ' Math.Round to 0 decimals uses the default round-half-to-even.
                                ' For example, 105000 × 0.1 gives 10500.
                                dValorImputar = Math.Round(dValorDebe * dPorcImputar, 0)
                            ElseIf sTipoOperacion = "/" Then
                                ' "/" takes the percentage back out of an amount that already
                                ' includes it. For example, 110000 / (0.1 + 1) gives 100000.
                                dValorImputar = Math.Round(dValorDebe / (dPorcImputar + 1), 0)
                            End If
                            ' Any sTipoOperacion other than "*" or "/" leaves dValorImputar at 0,
                            ' so a matching interval then returns 0.
                            Return CDbl(dValorImputar)
                        Else
                            ' A non-matching interval only logs the miss, and the loop goes on to
                            ' the next interval.
                            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "Dias de Mora " & dDiasTotal & " No hay configurado intervalo que coincida.")
                            dValorImputar = 0
                        End If
                    ElseIf Not Intervalo.Attributes("MINIMO") Is Nothing AndAlso Intervalo.Attributes("MAXIMO") Is Nothing AndAlso Not Intervalo.Attributes("VALOR") Is Nothing Then
                        If CDbl(Intervalo.Attributes("MINIMO").Value) <= dDiasTotal Then
                            dPorcImputar = CDbl(Intervalo.Attributes("VALOR").Value)
                            If sTipoOperacion = "*" Then
                                dValorImputar = Math.Round(dValorDebe * dPorcImputar, 0)
                            ElseIf sTipoOperacion = "/" Then
                                dValorImputar = Math.Round(dValorDebe / (dPorcImputar + 1), 0)
                            End If
                            Return CDbl(dValorImputar)
                        Else
                            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "Dias de Mora " & dDiasTotal & " No hay configurado intervalo que coincida.")
                            dValorImputar = 0
                        End If
                    Else
                        ' Intervals without MINIMO or VALOR are skipped.
                        Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "No existen los nodos de configuracion @MINIMO y @MAXIMO.")
                        dValorImputar = 0
                    End If
                Next

                ' The loop returns on the first match, so reaching this point means no interval
                ' applied.
                If dValorImputar = 0 Then
                    Return 0
                End If
            Else
                Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "Alerta: No esta configurado el concepto GAC")
                Return 0
            End If

            xPcuota.SelectSingleNode(xPgcuota.SelectSingleNode("").OuterXml)

            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "calcularGAC Salio")
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "calcularGAC ", "Error Exception: " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the SIGLA attribute of the PCUOTA entry named sConcepto, or "" when that entry is
    ''' not configured or an error occurs. The name is inserted inside quotes in the XPath, so a
    ''' name containing an apostrophe makes the expression fail and the method returns "".
    ''' </summary>
    Public Function getSiglaByNombreConcepto(oPrestamo As PRSTSM, sConcepto As String) As String
        Try
            Trace.we7Trace.GetInstance.escribir(1, "getSiglaByNombreConcepto ", "getSiglaByNombreConcepto Entro")

            Dim xDProducto = New XmlDocument
            Dim xNodoProducto As XmlNode
            Dim xPgcuota = New XmlDocument
            Dim sSigla As String = ""

            If Not oPrestamo.XProductoO Is Nothing Then
                xDProducto = oPrestamo.XProductoO
            Else
                xDProducto = empresa_DProductosxFondo(oPrestamo.Producto)
            End If

            xNodoProducto = xDProducto.SelectSingleNode("/RESPUESTA/row")
            xPgcuota.LoadXml(xNodoProducto.Attributes("PagoCuota").InnerText)
            If Not xPgcuota.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='" & sConcepto & "']/@SIGLA") Is Nothing Then

                sSigla = xPgcuota.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='" & sConcepto & "']/@SIGLA").Value

                Trace.we7Trace.GetInstance.escribir(1, "getSiglaByNombreConcepto ", "Sigla del concepto " & sConcepto & " es: " & xPgcuota.SelectSingleNode("/PGCUOTA/PCUOTA[@NOMBRE='" & sConcepto & "']/@SIGLA").Value)
            Else
                Trace.we7Trace.GetInstance.escribir(1, "getSiglaByNombreConcepto ", "No esta configurado concepto: " & sConcepto)
            End If

            Trace.we7Trace.GetInstance.escribir(1, "getSiglaByNombreConcepto ", "getSiglaByNombreConcepto Salio")
            Return sSigla
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "getSiglaByNombreConcepto ", "Error Exception: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Records a concept amount as its own attribute on the installment and adds it to CuotaTotal.
    ''' Nothing happens when CuotaTotal is absent, and errors are only logged.
    ''' </summary>
    Public Sub putNode_SumCuotaTotal(dValorConcepto As Double, ByRef xNodoCuota As XmlNode, sNombreConcepto As String, xmlAmortizacion As XmlDocument)
        Try
            Trace.we7Trace.GetInstance.escribir(1, "putNode_SumCuotaTotal ", "Entro a putNode_SumCuotaTotal")
            If Not xNodoCuota.Attributes("CuotaTotal") Is Nothing Then
                ' Append replaces an existing attribute with the same name, but CuotaTotal is
                ' still increased. A second call for the same concept therefore adds to the total
                ' twice.
                Dim xAttributeNode As XmlAttribute = xmlAmortizacion.CreateAttribute(sNombreConcepto.Trim)
                xAttributeNode.Value = dValorConcepto
                xNodoCuota.Attributes.Append(xAttributeNode)
                ' For example, CuotaTotal 100000 plus a value of 10500 becomes 110500. The sum is
                ' converted back to text with VB's default Double-to-String conversion.
                xNodoCuota.Attributes("CuotaTotal").Value = CDbl(xNodoCuota.Attributes("CuotaTotal").Value) + dValorConcepto
            Else
                Trace.we7Trace.GetInstance.escribir(1, "putNode_SumCuotaTotal ", "Alerta: No se encontro nodo CuotaTotal")
            End If
            Trace.we7Trace.GetInstance.escribir(1, "putNode_SumCuotaTotal ", "Salio de putNode_SumCuotaTotal")
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "putNode_SumCuotaTotal ", "Error Exception: " & ex.Message)
        End Try
    End Sub
#End Region

End Class
