' Simulates a loan payment and builds the transaction XML that is handed to simulacion. It reads
' the company payment configuration and the request flags in sParametros, then gets the
' amortization to date for the payment date. From that schedule it picks the installments due by
' that date and appends them to a PRESTAMO document. Each installment goes through armarXMLPago,
' which shares running totals with the CUOTAAPAGAR header. The steps also set instance fields
' (xCuotaVentaPago, xXMLConfigPagos, xAmortizacionRPago, XProductoO) and read loan state such as
' PRSTMSSALDOS, FechaInicial and IdPrestamo.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml.XPath
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

#Region "Funciones Privadas"
    Private Sub simPago(ByVal xDoc As String, ByVal sParametros As String, ByVal lIdDiario As Long, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long)
        Dim oFrnKatios As New FRNKatios(gsIdKatios)
        Dim bValoresPorDefecto As Boolean = True
        Dim existeCuentaGasto As Boolean = False
        Dim xRes As System.Xml.XmlNode
        Dim dDoc As New XmlDocument
        Dim xVentaDoc As New XmlDocument
        Dim gSQL As New GSQL(oFrnKatios.Conexion)
        Dim sCadena As String = "<CXC "
        Dim valor As Decimal
        Dim oGlb As Globales = Globales.GetInstance
        Dim xCpt2 As New SqlParameter
        Dim xRes3 As New XmlDocument
        Dim sXMLConfigPagos As String = String.Empty
        Dim xConfigPago As New XmlDocument
        Dim sFlags As String = "<FLAGS>"
        Dim sFlagsPago As String
        Dim xFinal As String

        Dim xmlFlags As XmlDocument = New XmlDocument

        ' Company settings come from the RESPUESTA/katios node; if that node is missing, xRes is
        ' Nothing and the attribute check below throws before the Try block.
        xRes3 = oFrnKatios.empresa_Configuracionv2()
        xRes = xRes3.SelectSingleNode("/RESPUESTA/" & "katios")

        ' sParametros must be XML whose root holds ATRIBUTO elements keyed by @ID; every flag
        ' lookup below reads from this document.
        xmlFlags.LoadXml(sParametros)

        For Each xTrx As XmlNode In xmlFlags.DocumentElement.SelectNodes("ATRIBUTO[@ID='FLAGS']/FLAG")
            sFlags = sFlags & xTrx.OuterXml
        Next
        sFlags = sFlags & "</FLAGS>"

        If Not xRes.Attributes("XMLConfigPagos") Is Nothing Then
            ' The configuration text is stored without a declaration, so one with iso-8859-1
            ' encoding is prepended and surrounding spaces are trimmed before parsing.
            sXMLConfigPagos = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(xRes.Attributes("XMLConfigPagos").InnerText)
            xConfigPago.LoadXml(sXMLConfigPagos)

            If Not xConfigPago.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") Is Nothing Then
                ' MCVENC defaults to True when absent; its VALOR text is converted implicitly to
                ' Boolean, so text other than a Boolean or a number throws.
                bValoresPorDefecto = xConfigPago.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value
            End If

        End If

        ' Steps before this point (company config and MCVENC) throw to the caller. From here on,
        ' an exception ends the build and is rethrown to the caller.
        Try


            Dim bExtracto As Boolean = False

            If Not xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']") Is Nothing Then
                ' EXTRACTO, MANUAL and PGTO are optional and default to False; when present, their
                ' text is converted implicitly to Boolean.
                bExtracto = xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']").InnerText
            End If

            Dim Manual As Boolean = False
            If Not xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then Manual = xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText



            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Inicio")

            ' FPG, AMR, ARET and AMRS are required: a missing node throws NullReferenceException,
            ' which the Catch rethrows.
            Dim FechaPago As Date = xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

            'la amortizacion se calculara en cada cuota a pagar por ello no se puede consultar ahora


            xVentaDoc = oFrnKatios.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)



            Dim sPuntoControl As String
            If FechaPago = "2015/03/05" Then
                sPuntoControl = ""
            End If

            Dim oArpoximarAmrNeg As Boolean = xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText
            Dim oArpoximarAcelRet As Boolean = xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ARET']").InnerText
            Dim oAmortizacionAmrSindical As Boolean = xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText
            Dim iNSCuota As Integer = -1
            ' SCUOTA is optional; -1 means no extra installment range, and non-numeric text is
            ' ignored rather than failing.
            If Not (xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") Is Nothing) AndAlso IsNumeric(xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText) Then
                iNSCuota = CInt(xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText)
            End If
            Dim bflagSindicales As Boolean = True
            Dim xRespuestaMod As New XmlDocument

            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Armar Flags Inicio")
            ' sFlagsPago is still Nothing here, and VB string comparison treats Nothing as equal
            ' to "", so the Else branch runs.
            If sFlagsPago <> "" Then
                xRespuestaMod.LoadXml(sFlagsPago)
            Else
                If Not xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                    Dim flag As Boolean = False
                    xRespuestaMod.LoadXml(xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                    ' The SANCIONES flag may sit directly under ATRIBUTO or inside a nested FLAGS
                    ' element; when both exist, the nested one is read last and wins.
                    Dim xNode As XmlNode = xRespuestaMod.SelectSingleNode("ATRIBUTO/FLAG[@NOMBRE='SANCIONES']")
                    If Not xNode Is Nothing Then
                        flag = True
                        bflagSindicales = xNode.Attributes("APLICA").Value
                    End If
                    xNode = xRespuestaMod.SelectSingleNode("ATRIBUTO/FLAGS/FLAG[@NOMBRE='SANCIONES']")
                    If Not xNode Is Nothing Then

                        flag = True
                        bflagSindicales = xNode.Attributes("APLICA").Value

                    End If
                End If
            End If

            Dim bPagoTotal As Boolean = False
            If Not xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
                bPagoTotal = xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText
            End If


            Dim xRta As New XmlDocument
            ' In manual mode the sales are not loaded, so xRta stays an empty document and
            ' xCuotaVentaPago keeps its previous value.
            If Manual = False Then
                xRta = oFrnKatios.prestamo_getVentas(IdPrestamo)
                Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx getVentas Fin")

                xCuotaVentaPago = New XmlDocument
                xCuotaVentaPago.LoadXml(xRta.OuterXml)
            End If

            xXMLConfigPagos = New XmlDocument

            ' If the company config has no XMLConfigPagos, xConfigPago is empty and so is the copy.
            If xConfigPago.DocumentElement IsNot Nothing Then xXMLConfigPagos.LoadXml(xConfigPago.OuterXml)

            Dim oAmortizacionAlDia As New XmlDocument
            Dim xRespuestaMod2 As New XmlDocument

            If Not sFlagsPago Is Nothing Then
                If sFlagsPago <> "" Then
                    xRespuestaMod2.LoadXml(sFlagsPago)
                Else
                    If Not xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                        Dim flagValor As Boolean = False
                        Dim xRespuestaMod3 As New XmlDocument
                        xRespuestaMod3.LoadXml(xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                        Dim sFlags2 As String = ""
                        For Each xTrx1 As XmlNode In xRespuestaMod3.SelectNodes("ATRIBUTO/FLAG")
                            sFlags2 = sFlags2 & xTrx1.OuterXml
                        Next
                        If flagValor = False Then
                            For Each xTrx1 As XmlNode In xRespuestaMod3.SelectNodes("ATRIBUTO/FLAGS/FLAG")

                                flagValor = True
                                sFlags2 = sFlags2 & xTrx1.OuterXml
                            Next

                        End If
                        xRespuestaMod2.LoadXml("<FLAGS>" & sFlags2 & "</FLAGS>")
                        sFlagsPago = xRespuestaMod2.OuterXml
                    End If
                End If
            Else

                ' Rebuilds the flags as a single FLAGS root. Direct ATRIBUTO/FLAG children take
                ' precedence; nested ATRIBUTO/FLAGS/FLAG nodes are used only when no direct ones
                ' exist. The result is also kept in sFlagsPago for saldosCorteTotales. Without a
                ' FLAGS attribute, xRespuestaMod2 stays empty and the CUOTA flag loop further down
                ' finds nothing.
                If Not xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                    Dim xRespuestaMod3 As New XmlDocument
                    xRespuestaMod3.LoadXml(xmlFlags.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                    Dim sFlags2 As String = ""
                    Dim flagValor As Boolean = False
                    For Each xTrx1 As XmlNode In xRespuestaMod3.SelectNodes("ATRIBUTO/FLAG")

                        flagValor = True
                        sFlags2 = sFlags2 & xTrx1.OuterXml
                    Next

                    If flagValor = False Then
                        For Each xTrx1 As XmlNode In xRespuestaMod3.SelectNodes("ATRIBUTO/FLAGS/FLAG")

                            flagValor = True
                            sFlags2 = sFlags2 & xTrx1.OuterXml
                        Next
                    End If
                    xRespuestaMod2.LoadXml("<FLAGS>" & sFlags2 & "</FLAGS>")
                    sFlagsPago = xRespuestaMod2.OuterXml
                End If

            End If

            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Armar Flags Fin")

            'obtener la amortizacion al dia para en de aqui sacar el valor que se debe pagar.  Manejar opciones pagos chiquitos, pagos trimestrales
            Select Case IdTipoPrestamo

                ' PVAR loans use the V2 amortization routine; every other loan type uses the
                ' general one, which takes two more arguments.
                Case "PVAR"
                    oAmortizacionAlDia = getAmortizacionRealTrxV2(oArpoximarAmrNeg, oAmortizacionAmrSindical, FechaPago, oCmdEjecutar, xRespuestaMod2, bflagSindicales, xRta, bExtracto, Manual, False, Nothing, oArpoximarAcelRet)

                Case Else

                    oAmortizacionAlDia = getAmortizacionRealTrx(oArpoximarAmrNeg, oAmortizacionAmrSindical, FechaPago, oCmdEjecutar, xRespuestaMod2, bflagSindicales, xRta, bExtracto, Manual, False, Nothing, oArpoximarAcelRet, Nothing, False)
            End Select

            ' This copy is taken before the interest and renaming calls below, so changes they
            ' make to oAmortizacionAlDia do not reach xAmortizacionRPago.
            xAmortizacionRPago = New XmlDocument
            xAmortizacionRPago.LoadXml(oAmortizacionAlDia.OuterXml)

            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Armar cuota a pagar Inicio")

            Dim xCuota As Integer = 1   'El + un periodo de amortizaciones pagadas del prestamo

            ' Counting starts at the paid-installment count when it exceeds 1, otherwise at 1. For
            ' example, Cpagadas = 4 gives xCuota = 4 and a date four months after FechaInicial.
            If PRSTMSSALDOS.Cpagadas > 1 Then xCuota = PRSTMSSALDOS.Cpagadas
            Dim xFechaXCuota As Date = CDate(FechaInicial).AddMonths(xCuota)
            ' Both interest calculations receive the same schedule document, installment number
            ' and date.
            oFrnKatios.calcularInteresesCSMetodologiaUsura(oAmortizacionAlDia, xmlFlags, xCuota, xFechaXCuota, Me, oCmdEjecutar)
            oFrnKatios.calcularInteresesCS(oAmortizacionAlDia, xmlFlags, xCuota, xFechaXCuota, Me, oCmdEjecutar)

            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Reemplazar Nombres Inicio")
            oFrnKatios.reemplazarNombres(oAmortizacionAlDia)
            oFrnKatios.reemplazarNombresEncabezados(oAmortizacionAlDia)
            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Reemplazar Nombres Fin")

            Dim xDTrx As String = String.Empty
            xDTrx = xDTrx & "<PRESTAMO>"
            ' The inner XML of the summary is spliced directly under PRESTAMO, so it must be a
            ' well-formed fragment; manual mode leaves it out.
            If Manual = False Then xDTrx = xDTrx & generarXMLResumen(oCmdEjecutar, bExtracto).DocumentElement.InnerXml

            'vamos a tener un grupo de fondo que dice cual es el valor a pagar
            valor = valor + PRSTMSSALDOS.IMTOTAL

            'para recorrer por fondo los productos de dicho fondo de la trasaccion
            For Each xConceptos As XmlNode In xVentaDoc.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                ' Builds the CXC element. CAPITAL is written with IMTOTAL, and IMTOTAL was already
                ' added to valor, so its own TOTAL is not counted again. Other concepts add their
                ' TOTAL. For example, IMTOTAL 1000, SEGURO 20 and INTERES 50 give TOTAL=1070.
                ' NOMBRE becomes an attribute name, so a repeated NOMBRE makes the document fail
                ' to parse further down.
                Dim NombreConcepto As String = xConceptos.Attributes("NOMBRE").Value
                If NombreConcepto = "CAPITAL" Then
                    sCadena = sCadena & " CAPITAL='" & PRSTMSSALDOS.IMTOTAL & "'"
                Else
                    sCadena = sCadena & " " & CStr(xConceptos.Attributes("NOMBRE").Value) & "='" & xConceptos.Attributes("TOTAL").Value & "'"
                    valor = valor + CDbl(xConceptos.Attributes("TOTAL").Value)
                End If

            Next

            ' CStr formats valor with the current culture, so the decimal separator follows the
            ' server settings.
            sCadena = sCadena & " TOTAL='" & CStr(valor) & "'/>"

            xDTrx = xDTrx & sCadena

            Dim sCabeceraCuota As String = " <CUOTAAPAGAR "
            Dim sPieCuota As String = String.Empty
            ' These accumulators are passed to every armarXMLPago call and read afterwards to
            ' build the CUOTAAPAGAR header, so the header reflects whatever those calls leave in
            ' them.
            Dim nTotalCuota As Double = 0
            Dim nTotalCuotasMora As Double = 0
            Dim nTotalDiasMora As Decimal = 0
            Dim nTotalValorMora As Decimal = 0
            Dim nTotalCalculoUsura As Decimal = 0
            Dim nFactorDiasMora As Decimal = 0
            Dim nTotalOtrosCargos As Double
            Dim xFirst As Boolean = True

            Dim xMergeProductos As XmlDocument
            Dim xProductoPG As New XmlDocument
            Dim Diccionario As New Dictionary(Of String, Double)
            Dim DiccionarioM As New Dictionary(Of String, Double)
            ' A cached product configuration in XProductoO is reused; otherwise it is loaded
            ' without the command.
            If Not XProductoO Is Nothing Then
                xProductoPG = XProductoO
            Else
                xProductoPG = oFrnKatios.empresa_DProductosxFondo(Producto)
            End If
            Dim xRes4 As XmlNode = xProductoPG.SelectSingleNode("/RESPUESTA/row")
            xMergeProductos = New XmlDocument
            ' The PagoCuota attribute holds an XML document listing the installment concepts
            ' (PGCUOTA/PCUOTA).
            xMergeProductos.LoadXml(xRes4.Attributes("PagoCuota").InnerText)
            'configuracion de la tabla del xml master
            For Each nodexMergeProductos As XmlNode In xMergeProductos.SelectNodes("PGCUOTA/PCUOTA") 'nodos de la tabla
                ' Keys have the form dTotal<NOMBRE>-<CORRIENTE>, for example dTotalINTERESES-True;
                ' the header loop parses them back. A repeated NOMBRE/CORRIENTE pair makes
                ' Dictionary.Add throw.
                Diccionario.Add("dTotal" & nodexMergeProductos.Attributes("NOMBRE").Value & "-" & nodexMergeProductos.Attributes("CORRIENTE").Value, 0)
            Next

            ' For each CUOTA flag other than CAPITAL that carries a MORA attribute and matches a
            ' PCUOTA with REGLA='MORA', a late-charge total keyed I<SIGLA>TOTAL is added; for
            ' example, SIGLA SG gives ISGTOTAL. A repeated sigla throws.
            For Each RtaNodo As XmlNode In xRespuestaMod2.SelectNodes("FLAGS/FLAG[@TIPO='CUOTA']") 'nodos de la tabla
                If RtaNodo.Attributes("NOMBRE").Value <> "CAPITAL" Then
                    If Not xMergeProductos.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & RtaNodo.Attributes("NOMBRE").Value & "' and @REGLA='MORA']") Is Nothing Then
                        Dim xProduto1 As XmlNode = xMergeProductos.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & RtaNodo.Attributes("NOMBRE").Value & "' and @REGLA='MORA']")
                        If Not (RtaNodo.Attributes("MORA") Is Nothing) Then
                            DiccionarioM.Add("I" & xProduto1.Attributes("SIGLA").Value & "TOTAL", 0)
                        End If
                    End If
                End If
            Next


            ' When the current installment balance is zero, nothing is added for xCuota. Otherwise
            ' that installment is added first, xCuota moves past it, and xFirst records that
            ' something was added.
            If PRSTMSSALDOS.SCActual = 0 Then


                'aqui indicar que no se cargara todavia nada.
            Else

                sPieCuota = sPieCuota & oFrnKatios.armarXMLPago(oAmortizacionAlDia, xCuota, Me, nTotalCuota, nTotalCuotasMora, nTotalValorMora, nTotalDiasMora, nTotalCalculoUsura, nFactorDiasMora, Diccionario, DiccionarioM, xmlFlags, False)

                xCuota = xCuota + 1
                xFirst = False

            End If

            ' Recomputed because xCuota may have advanced above.
            xFechaXCuota = CDate(FechaInicial).AddMonths(xCuota)

            ' Adds every installment whose due date is strictly before FechaPago and whose Estado
            ' is 1, 3 or 4; other states are skipped, but the counter still advances. Example:
            ' start 10 Jan, xCuota 2 (due 10 Mar), payment 20 Apr. Installments 2 and 3 are
            ' checked, and the loop stops at 4 (due 10 May).
            While DateAndTime.DateDiff(DateInterval.Day, xFechaXCuota, CDate(FechaPago)) > 0
                Dim xRs As XmlNode
                xRs = oAmortizacionAlDia.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & xCuota & "' and (@Estado='3' or @Estado='1' or  @Estado='4' )]")
                If Not xRs Is Nothing Then sPieCuota = sPieCuota & oFrnKatios.armarXMLPago(oAmortizacionAlDia, xCuota, Me, nTotalCuota, nTotalCuotasMora, nTotalValorMora, nTotalDiasMora, nTotalCalculoUsura, nFactorDiasMora, Diccionario, DiccionarioM, xmlFlags, False)
                xCuota = xCuota + 1
                xFechaXCuota = CDate(FechaInicial).AddMonths(xCuota)
                xFirst = False

            End While



            ' With MCVENC on, one more installment is considered. A loan with nothing paid, still
            ' at installment 1, adds installment 1. Otherwise the counter first skips one when
            ' nothing has been added yet. The installment is then left out only if the payment
            ' date falls on or before the due date of xCuota-1 on a loan with payments. xCuota
            ' advances afterwards either way.
            If bValoresPorDefecto = True Then
                If PRSTMSSALDOS.Cpagadas = 0 AndAlso xCuota = 1 Then

                    sPieCuota = sPieCuota & oFrnKatios.armarXMLPago(oAmortizacionAlDia, xCuota, Me, nTotalCuota, nTotalCuotasMora, nTotalValorMora, nTotalDiasMora, nTotalCalculoUsura, nFactorDiasMora, Diccionario, DiccionarioM, xmlFlags, False)
                Else

                    If xFirst Then
                        xCuota = xCuota + 1
                        xFechaXCuota = CDate(FechaInicial).AddMonths(xCuota)
                    End If

                    If CDate(FechaPago) <= CDate(FechaInicial).AddMonths(xCuota - 1) AndAlso PRSTMSSALDOS.Cpagadas <> 0 Then

                    Else
                        sPieCuota = sPieCuota & oFrnKatios.armarXMLPago(oAmortizacionAlDia, xCuota, Me, nTotalCuota, nTotalCuotasMora, nTotalValorMora, nTotalDiasMora, nTotalCalculoUsura, nFactorDiasMora, Diccionario, DiccionarioM, xmlFlags, False)
                    End If
                End If

                xCuota = xCuota + 1
            ElseIf DateAndTime.DateDiff(DateInterval.Day, xFechaXCuota, CDate(FechaPago)) = 0 Then

                sPieCuota = sPieCuota & oFrnKatios.armarXMLPago(oAmortizacionAlDia, xCuota, Me, nTotalCuota, nTotalCuotasMora, nTotalValorMora, nTotalDiasMora, nTotalCalculoUsura, nFactorDiasMora, Diccionario, DiccionarioM, xmlFlags, False)
                xCuota = xCuota + 1

            End If

            ' SCUOTA asks for installments through iNSCuota inclusive. The For bounds are fixed at
            ' entry, so xCuota 5 and SCUOTA 7 add installments 5, 6 and 7, and a value below
            ' xCuota adds none.
            If iNSCuota > 0 Or existeCuentaGasto Then
                If existeCuentaGasto Then iNSCuota = xCuota + 1
                For j As Integer = xCuota To iNSCuota
                    sPieCuota = sPieCuota & oFrnKatios.armarXMLPago(oAmortizacionAlDia, xCuota, Me, nTotalCuota, nTotalCuotasMora, nTotalValorMora, nTotalDiasMora, nTotalCalculoUsura, nFactorDiasMora, Diccionario, DiccionarioM, xmlFlags, False)
                    xCuota = xCuota + 1

                Next

            End If

            ' Full payoff adds the capital of every installment from xCuota onward to TotalCuota
            ' without adding installment elements. XPath >= compares numerically, so cuotas 8 to
            ' 10 with 100 each and xCuota 8 add 300; an empty set sums to 0.
            If bPagoTotal Then
                Dim xNavigator As XPathNavigator
                Dim xTotalAlDia As XPathExpression
                Dim xSaldosAlDia As Double


                xNavigator = oAmortizacionAlDia.CreateNavigator
                xTotalAlDia = xNavigator.Compile("sum(//AmortizacionAlDia/Cuota[@NoCuota>='" & CStr(xCuota) & "']/@Capital)")
                xSaldosAlDia = CDbl(xNavigator.Evaluate(xTotalAlDia))
                nTotalCuota = nTotalCuota + xSaldosAlDia

            End If

            sCabeceraCuota = sCabeceraCuota & " TotalCuotasMora= """ & CStr(nTotalCuotasMora) & """"

            ' Turns each dictionary key back into a header attribute. For example,
            ' dTotalINTERESES-True gives dTotalINTERESES, then totalintereses, then intereses,
            ' then Intereses. The INTERESES special case makes it Interes, so the attribute is
            ' TotalInteres. Keys whose CORRIENTE part is False are also summed into
            ' TotalOtrosCargos. A name that becomes empty after removing "total" makes First()
            ' throw.
            For Each oKy As String In Diccionario.Keys
                Dim sClave As String = (oKy.Split("-"))(0)
                Dim sConcepto As String = sClave.Substring(1, oKy.Split("-")(0).Length - 1).ToLower().Trim().Replace("total", "")
                sConcepto = sConcepto.First().ToString().ToUpper() + sConcepto.Substring(1)
                If sConcepto.ToUpper().Trim() = "INTERESES" Then
                    sConcepto = "Interes"
                End If
                sCabeceraCuota = sCabeceraCuota & " Total" & sConcepto & "= """ & CStr(Diccionario.Item(oKy)) & """"
                If Not CBool(oKy.Split("-")(1)) Then nTotalOtrosCargos += Diccionario.Item(oKy)
            Next

            For Each oKy As String In DiccionarioM.Keys
                Dim sSigla As String = oKy.ToUpper.Replace("TOTAL", "")
                sSigla = sSigla.Substring(1, sSigla.Length - 1)
                sCabeceraCuota = sCabeceraCuota & " TotalValorMora" & sSigla & "= """ & CStr(DiccionarioM.Item(oKy)) & """"
            Next

            ' The header's TotalValorMora comes from the usury accumulator and TotalDiasMora from
            ' the day factor.
            sCabeceraCuota = sCabeceraCuota & " TotalValorMora= """ & CStr(nTotalCalculoUsura) & """"
            sCabeceraCuota = sCabeceraCuota & " TotalDiasMora= """ & CStr(nFactorDiasMora) & """"
            sCabeceraCuota = sCabeceraCuota & " TotalOtrosCargos= """ & CStr(nTotalOtrosCargos) & """"
            ' The header is left open with ">" so the installment elements in sPieCuota become its
            ' children, closed just below.
            sCabeceraCuota = sCabeceraCuota & " TotalCuota= """ & CStr(nTotalCuota) & """ >"

            sPieCuota = sPieCuota & "</CUOTAAPAGAR>"
            xDTrx = xDTrx & sCabeceraCuota & sPieCuota


            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Armar cuota a pagar Fin")

            If bExtracto Then

                Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Agregar estructura de extracto Inicio")

                ' For statements, the whole AmortizacionAlDia schedule is appended to the
                ' transaction.
                xDTrx = xDTrx & oAmortizacionAlDia.SelectSingleNode("PRESTAMO/AmortizacionAlDia").OuterXml

                Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Agregar estructura de extracto Fin")

            End If

            xDTrx = xDTrx & "</PRESTAMO>"
            Dim xDTrx1 As New XmlDocument
            ' The whole string is parsed only here, so bad concept names or values built above
            ' surface as an exception at this point.
            xDTrx1.LoadXml(xDTrx)
            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Aplicacion de usura Inicio")

            Dim PagosAplicaUsura As XmlDocument
            If PagosAplicaUsura Is Nothing Then
                ' The product row is fetched inside the transaction when not cached and kept in
                ' XProductoO; its xAPLPago attribute must hold XML with a PAGOS root, or LoadXml
                ' or the attribute lookup throws.
                If XProductoO Is Nothing Then XProductoO = oFrnKatios.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)

                If Not XProductoO Is Nothing Then

                    PagosAplicaUsura = New XmlDocument
                    PagosAplicaUsura.LoadXml(XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
                End If
            End If

            ' Usury is applied only when PAGOS/@USURA equals APLICA, ignoring case and surrounding
            ' spaces; a missing attribute or document keeps NOAPLICA.
            Dim USURAC As String = "NOAPLICA"
            If Not (PagosAplicaUsura Is Nothing) Then
                If Not (PagosAplicaUsura.SelectSingleNode("PAGOS").Attributes("USURA") Is Nothing) Then USURAC = PagosAplicaUsura.SelectSingleNode("PAGOS").Attributes("USURA").Value
            End If

            If USURAC.ToUpper().Trim() = "APLICA" Then
                calcularUsura(xDTrx1, oCmdEjecutar, lError)
            End If

            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Aplicacion de usura Fin")
            If Not Manual Then


                Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx SaldosCorteTotales Inicio")
                Dim cmdTrx2 As New XmlDocument
                ' The cut-off balances are returned as an XML string. Their root is brought in
                ' with ImportNode because a node owned by another XmlDocument cannot be appended
                ' directly.
                cmdTrx2.LoadXml(oFrnKatios.saldosCorteTotales(xDTrx1, FechaPago, Me, oAmortizacionAlDia, sParametros, sFlagsPago, oCmdEjecutar, -1D))
                If Not (xFinal Is Nothing) Then
                    xFinal = cmdTrx2.OuterXml
                End If
                xDTrx1.DocumentElement.AppendChild(xDTrx1.ImportNode(cmdTrx2.DocumentElement, True))
                Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx SaldosCorteTotales Fin")
            End If

            ' Sales data is merged into the transaction; in manual mode xRta is the empty document
            ' created earlier.
            oFrnKatios.cargarXMLVentas(IdPrestamo, xDTrx1, xRta)

            Dim xTrxPrimario1 As New XmlDocument
            Dim xDrt As String
            ' lError is passed through by reference. The returned string must be well-formed XML,
            ' or LoadXml throws and the Catch rethrows it.
            xDrt = simulacion(xDTrx1, xmlFlags, False, False, False, "", "", xDoc, "", False, oCmdEjecutar, lError, False, False, "", lIdDiario)
            xTrxPrimario1.LoadXml(xDrt)

            Trace.we7Trace.GetInstance.escribir(Trace.TipoTrace.DEBUG, "Libranza " & CStr(CTivo), "get_OPrestamoPagoTrx Aplicar simulacion Fin")

        Catch ex As Exception
            Throw
        End Try



    End Sub


#End Region


End Class
