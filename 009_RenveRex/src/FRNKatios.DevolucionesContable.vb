' Produces a flat XML text file of funder sale rows and returns a small XmlDocument that names it.
' Filters read from ixTotales drive DevolucionesTotal, which supplies one VentaXFondo node per
' sold loan. Each node gets the last adjustment rate, paid instalments, spread, a final date and a
' value-to-date column, and is then written as one line inside a <Row> root. When the EXT flag is
' set, each row also gets a month-by-month spread schedule, future adjustments and cancellation
' distributions, computed through a PRSTSM instance built from that loan's XML. Progress goes to
' one shared ProcesosEA record every ten rows and is forced to 100 at the end, while a record that
' throws is logged and left out of the file.
Imports System.Xml
Imports PrisaDex

Partial Public Class FRNKatios

    ''' <summary>
    ''' Writes the file named sNombre plus .xml and returns &lt;RESPUESTA&gt; with the file name in
    ''' LISTA and PATH; the row data itself lives only in that file.
    ''' </summary>
    Public Function getDevolucionesContable(ByVal Codigo As String, ByVal ixTotales As XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode, ByVal sNombre As String, ByVal tipo As String, ByVal idProceso As String) As XmlDocument
        Dim sConDC As Boolean
        Dim Ld_FechaVentas As Date
        Dim Ld_FechaCanc As Date
        Dim Lo_FechCancCliente As Date
        Dim Ld_FechaVenta As Date
        Dim Ls_Fondo As String
        Dim ln_Fecha As Date
        Dim Ls_PeriodoC As String
        Dim lo_prestamo3 As PRSTSM
        Dim Ls_Historico As String
        Dim Ldc_TasaInicial As Decimal
        Dim Ln_DiferencialDc As Double
        Dim Ldc_AVentaDC As Decimal
        Dim Ls_PeriodoActual As String
        Dim MyAtributo As XmlAttribute
        Dim Gn_iIntentos As Decimal
        Dim Lb_PeriodoDC As Boolean
        Dim Ext As Boolean
        Dim Lb_CForzosa As Boolean
        Dim Lb_RCantes As Boolean
        Dim Lb_Ajsute As Boolean
        Dim Lb_AjsuteFuturo As Boolean
        Dim Ln_FlujoVnedidos As Integer
        Dim Ls_IdPrestamo As String
        Dim Ln_FlujoCount As Integer
        Dim Ln_Periodo As Integer
        Dim Ld_CapitalCliente As Decimal
        Dim Ld_FechaAlmacenamiento As Date
        Dim Li_Cuotas As Integer
        Dim lc_Fechaventa As String
        Dim Ld_Interes As Decimal
        Dim ln_Interval As Double
        Dim ln_IntervalAnterior As Double
        Dim Ldc_ValorFActialDC As Decimal
        Dim Ld_VFondeador As Decimal
        Dim Ld_FechaCancelacionPrestamo As Date
        Dim Ldt_FechaVenta As Date
        Dim Ld_FechaCancFondeador As Date
        Dim Ld_FechaPago As Date
        Dim Lo_VentaPrestamo As XmlDocument
        Dim Lo_Cfg As XmlDocument
        Dim sPeriodoActual As String
        Dim ls_Periodo As String
        Dim objwriter As IO.StreamWriter
        Dim lo_procesoea2 As PrisaDex.ProcesosEA
        Dim Gn_iPercent As Decimal
        Dim Gn_TotaHiostorico As Integer
        Dim Ls_CuentaOrden As String
        Dim Ls_Parametro As String
        Dim Ldc_Capital As Decimal
        Dim Ln_Capital As Decimal
        Dim Ls_Proyecto As String
        Dim Ls_NumeroFolio As String
        Dim Ls_CadenaVentamxf As String
        Dim Ln_AvanceProceso As Double
        Dim Ls_TasaUltimoAJuste As String
        Dim tipoDoc As String = ""
        Dim NoDoc As String = ""
        Dim ctivo As String = ""
        Dim Ldc_Spreadventa As Decimal = 0
        Dim Ln_DifenciaValores As Decimal = 0
        ' Number of monthly spread columns used when ixTotales gives no PLAZO.
        Dim Ln_Dia As Integer = 24
        Dim Ln_Diaf As Integer = 24
        Dim Ln_Total As Integer
        Dim Ls_Path As String
        Dim Ldc_ValorAlDia As Decimal
        Dim Ldc_CapitalResta As Double
        Dim Ldc_CapitalCancelado As Double
        Dim lc_AjusteEnXml As XmlDocument
        Dim Lo_Distribucion As XmlDocument
        Dim Lo_AmortizacionInicial As XmlDocument
        Dim Lo_Documento As XmlDocument
        Dim Lo_Data As XmlDocument
        Dim Lo_VentaInfo As XmlDocument
        Dim Lo_FlujoVend As XmlDocument
        Dim Ld_FechaLibranza As Date
        Dim Ls_DatosXml As String
        Dim Lc_PasoDevoucion As XmlDocument
        Dim Lo_Distribucion2 As XmlDocument
        Dim Lo_FlujoVencido As XmlNode
        Dim Ln_ultimocorte As Int32
        Dim Ln_CorteDC As Integer
        Dim Ln_MontoAjuste As Decimal
        Dim iReg As Integer

        ' Every filter keeps its default when ixTotales has no TDOC node: empty strings,
        ' Date.MinValue, plazo 24 and EXT off. Once TDOC exists, NDOC and FECHA must also exist,
        ' because InnerText on a missing node throws to the caller outside any Try.
        If ixTotales.SelectSingleNode("/RESPUESTA/TDOC") IsNot Nothing Then
            tipoDoc = ixTotales.SelectSingleNode("/RESPUESTA/TDOC").InnerText
            NoDoc = ixTotales.SelectSingleNode("/RESPUESTA/NDOC").InnerText
            Ld_FechaVentas = CDate(ixTotales.SelectSingleNode("/RESPUESTA/FECHA").InnerText)

            ' PLAZO sets how many months the spread is divided over. Each record reads it again,
            ' because the EXT branch lowers Ln_Dia per record.
            If ixTotales.SelectSingleNode("/RESPUESTA/PLAZO") IsNot Nothing Then
                Ln_Dia = CInt(ixTotales.SelectSingleNode("/RESPUESTA/PLAZO").InnerText)
                Ln_Diaf = CInt(ixTotales.SelectSingleNode("/RESPUESTA/PLAZO").InnerText)
            Else
                Ln_Dia = 24 'TEMPORAL
                Ln_Diaf = 24
            End If

            ' Only LIBRANZA and FECHA add a filter, CTIVO or the FECHAF date respectively. Any
            ' other tipo passes just the document and the sale date to DevolucionesTotal.
            Select Case tipo.ToUpper()
                Case "LIBRANZA"
                    ctivo = ixTotales.SelectSingleNode("/RESPUESTA/CTIVO").InnerText
                Case "FECHA"
                    Ld_FechaVenta = CDate(ixTotales.SelectSingleNode("/RESPUESTA/FECHAF").InnerText)
            End Select

            ' EXT switches on the per-month schedule and cancellation columns for every record. A
            ' missing node leaves it off, and its text must be something CBool accepts.
            If ixTotales.SelectSingleNode("/RESPUESTA/EXT") IsNot Nothing AndAlso CBool(ixTotales.SelectSingleNode("/RESPUESTA/EXT").InnerText) Then
                sConDC = True
            Else
                sConDC = False
            End If
        End If

        ' One ProcesosEA record is reused for all progress updates, and only Avance changes after
        ' this point.
        lo_procesoea2 = New PrisaDex.ProcesosEA()
        lo_procesoea2.IdKatios = gsIdKatios
        lo_procesoea2.IdProceso = idProceso
        lo_procesoea2.Estado = "PROCESO"
        Lo_Cfg = New XmlDocument()
        Ls_NumeroFolio = ""
        Lo_VentaInfo = New XmlDocument()

        Trace.we7Trace.GetInstance.escribir(1, "Empezo Consolidado", "Entro")
        Lo_VentaInfo = DevolucionesTotal(tipoDoc, NoDoc, tipo, ctivo, Ld_FechaVenta, Ld_FechaVentas)
        culture()
        Trace.we7Trace.GetInstance.escribir(1, "Informacion bajada Consolidado", "Entro")
        ' Ln_Total is the divisor for the progress percentage. With no VentaXFondo nodes the loop
        ' never runs, so no division takes place and the file holds only the root tags.
        Ln_Total = Lo_VentaInfo.SelectNodes("RESPUESTA/VentaXFondo").Count
        Ls_CadenaVentamxf = "<Row>"
        Lo_Distribucion = New XmlDocument
        Ls_Parametro = "<PARAMETROS><ATRIBUTO ID='FPG'>" + Now.ToString("yyyy/MM/dd") + "</ATRIBUTO><ATRIBUTO ID='AMR'>" + "1" + "</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO></PARAMETROS>"
        Lo_Documento = New XmlDocument()
        lc_AjusteEnXml = New XmlDocument()

        Gn_iIntentos = 0
        Gn_iPercent = 0
        Lb_CForzosa = False
        Lb_RCantes = False
        Gn_TotaHiostorico = 0
        Lo_FlujoVend = New XmlDocument()
        Ln_FlujoCount = 1
        Lb_Ajsute = False
        Lb_AjsuteFuturo = False
        Ln_FlujoVnedidos = 0
        Ld_CapitalCliente = 0
        Ld_VFondeador = 0
        Ld_Interes = 0
        Ln_Periodo = 0
        Ext = False
        Ln_AvanceProceso = 0
        Ld_FechaCancFondeador = Date.MinValue


        Ls_CadenaVentamxf = "<Row>"
        Ls_Path = aoStorage.PathBase & "\Docs\PlantillaDC\"

        ' The existence check uses the name before the extension is appended, so any earlier
        ' output is removed and AppendText starts an empty file. A relative name resolves against
        ' the process working directory.
        If IO.File.Exists(sNombre & ".xml") Then IO.File.Delete(sNombre & ".xml")

        sNombre = sNombre & ".xml"

        ' The writer stays open through the whole loop. Each record adds at most one line, and the
        ' closing root tag is written after the loop.
        objwriter = IO.File.AppendText(sNombre)
        objwriter.WriteLine(Ls_CadenaVentamxf)
        Ls_CadenaVentamxf = ""

        Lo_AmortizacionInicial = New XmlDocument
        Lo_VentaPrestamo = New XmlDocument

        ' Each record runs inside its own Try, so a failing loan is logged and skipped while the
        ' remaining records still reach the file.
        For Each xNodeVenta As XmlNode In Lo_VentaInfo.SelectNodes("RESPUESTA/VentaXFondo")
            Try

                'bajo historico
                Lo_VentaPrestamo = New XmlDocument
                ' PROYECTOTF is read here for the lookups below, then removed from the node so it
                ' does not appear in the output row.
                Ls_Proyecto = xNodeVenta.Attributes("PROYECTOTF").Value()
                Ls_PeriodoC = xNodeVenta.Attributes("IDPRESTAMO").Value()
                Lo_VentaPrestamo = get_VentaPrestamo(Ls_PeriodoC, Ls_Proyecto)
                ' The VXF node from get_VentaPrestamo supplies CuentaOrden, TDocF and NDoc for the
                ' rate and adjustment lookups.
                Ls_CuentaOrden = Lo_VentaPrestamo.SelectSingleNode("RESPUESTA/VXF").Attributes("CuentaOrden").Value

                'plazo de cada fondeador
                If ixTotales.SelectSingleNode("/RESPUESTA/PLAZO") IsNot Nothing Then
                    Ln_Dia = CInt(ixTotales.SelectSingleNode("/RESPUESTA/PLAZO").InnerText)

                Else
                    Ln_Dia = 24 'TEMPORAL
                End If


                xNodeVenta.Attributes.Remove(xNodeVenta.Attributes("PROYECTOTF"))

                If (xNodeVenta.Attributes("FECHAPRIMERPAGOFONDEADOR") IsNot Nothing AndAlso IsDate(xNodeVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value)) Then
                    Ld_FechaCancFondeador = CDate(xNodeVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value)
                End If
                ' Rate lookup keyed by sale date, loan id, cuenta orden and the VXF document. A
                ' non-numeric answer falls back to the node's own TASAVENTA.
                Ls_TasaUltimoAJuste = getDTFTasaUltimoAjuste(Ld_FechaVentas, Ls_PeriodoC, Ls_CuentaOrden, Lo_VentaPrestamo.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, Lo_VentaPrestamo.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)

                If Not (IsNumeric(Ls_TasaUltimoAJuste)) Then
                    Ls_TasaUltimoAJuste = CStr(CDec(xNodeVenta.Attributes("TASAVENTA").Value))
                End If

                If IsNumeric(Ls_TasaUltimoAJuste) Then
                    Ldc_TasaInicial = CDec(Ls_TasaUltimoAJuste)
                    ' Setting Value needs TASAULTIMOAJUSTE to exist on the node already; on a
                    ' missing attribute the indexer gives Nothing and the record ends in the
                    ' Catch. The same holds for CUOTASPAGADAS and SPREAD below.
                    xNodeVenta.Attributes("TASAULTIMOAJUSTE").Value = Ls_TasaUltimoAJuste

                    'precio de compra
                    If xNodeVenta.Attributes("VENTA") IsNot Nothing AndAlso xNodeVenta.Attributes("VENTA").Value.Contains("-") Then
                        ' Keeps the text after the first dash, so a VENTA of 12-3456 becomes 3456.
                        ' Values without a dash are left as they are.
                        xNodeVenta.Attributes("VENTA").Value = xNodeVenta.Attributes("VENTA").Value.Split("-"c)(1)
                    End If
                    Ls_Fondo = xNodeVenta.Attributes("FONDEADOR").Value
                    Ls_IdPrestamo = xNodeVenta.Attributes("LIBRANZA").Value
                    ' The loan XML feeds a PRSTSM instance. That instance is then used for the
                    ' initial amortization table, the period count, the value to date and the
                    ' cancellation distributions, all for this record only.
                    Lo_Documento = get_OPrestamoXML(Ls_PeriodoC, URLBase, "1", False, "", True)
                    lo_prestamo3 = New PRSTSM(Idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, Lo_Documento.OuterXml, False, True, "", "", "", Nothing, True, Ls_Proyecto)
                    Lo_AmortizacionInicial = lo_prestamo3.getAmortizacionInicial()

                    Gn_TotaHiostorico = 0

                    ' Without FECHACANCELACION, the period count runs up to the sale date.
                    If xNodeVenta.Attributes("FECHACANCELACION") Is Nothing Then
                        Ld_FechaCancelacionPrestamo = Ld_FechaVentas
                    Else
                        Ld_FechaCancelacionPrestamo = CDate(xNodeVenta.Attributes("FECHACANCELACION").Value)
                    End If

                    'Obtenemos numero de periodos del crédito ***************************************************
                    lo_prestamo3.getPeriodos(CDate(xNodeVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value).AddMonths(-1), Ld_FechaCancelacionPrestamo, Gn_TotaHiostorico)

                    ' The count starts at zero before getPeriodos, which counts from one month
                    ' before the first funder payment to the cancellation date. The result is then
                    ' clamped to the range 0 to NFLUJOSVENDIDOS; for example, 30 periods with 24
                    ' flows sold stores 24 in CUOTASPAGADAS.
                    If Gn_TotaHiostorico > CDbl(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value) Then

                        Gn_TotaHiostorico = CInt(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value)
                    End If
                    If Gn_TotaHiostorico < 0 Then Gn_TotaHiostorico = 0

                    'Cargamos el periodo para calcular el total de flujos ***************************************************

                    xNodeVenta.Attributes("CUOTASPAGADAS").Value = CStr(Gn_TotaHiostorico)


                    ' When the loan's Plazo equals the flows sold, the face value is the disbursed
                    ' amount. Otherwise it is the Saldo of instalment PLAZOORIGINACION minus
                    ' NFLUJOSVENDIDOS, so 60 and 48 read the balance after instalment 12.
                    If lo_prestamo3.Plazo = CDbl(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value) Then
                        Ldc_ValorFActialDC = CDec(xNodeVenta.Attributes("VALORDESEMBOLSADO").Value)
                    Else
                        Ln_FlujoCount = (CDbl(xNodeVenta.Attributes("PLAZOORIGINACION").Value) - CDbl(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value))
                        Ldc_ValorFActialDC = CDec(CDbl(Lo_AmortizacionInicial.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" + CStr(Ln_FlujoCount) + "']").Attributes("Saldo").Value))
                    End If

                    Lo_FlujoVend = New XmlDocument
                    ' Sold-instalment detail rows for this loan, which the EXT branch walks in
                    ' document order.
                    Lo_FlujoVend = get_VentaDetallexIdPrestamo(Ls_PeriodoC, Ls_Proyecto, "")

                    Ln_FlujoCount = CInt(xNodeVenta.Attributes("PLAZOORIGINACION").Value)

                    If xNodeVenta.Attributes("NFLUJOSVENDIDOS") IsNot Nothing AndAlso xNodeVenta.Attributes("FECHAPRIMERPAGOFONDEADOR") IsNot Nothing Then
                        MyAtributo = Lo_VentaInfo.CreateAttribute("FFinal")
                        ' FFinal is the last sold instalment date: the first funder payment plus
                        ' NFLUJOSVENDIDOS - 1 months, so a March first payment with 12 flows gives
                        ' February of the following year. It is appended before serialization, so
                        ' it lands in the row.
                        MyAtributo.Value = DateAdd(DateInterval.Month, CDec(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value) - 1, CDate(xNodeVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value))
                        xNodeVenta.Attributes.Append(MyAtributo)
                    End If
                    ' SPREAD is the negotiation value minus the face value above, except for the
                    ' fund literal, which is compared after trimming and gets 0.
                    If Trim(Ls_Fondo) = "PA FC ONEST" Then
                        xNodeVenta.Attributes("SPREAD").Value = 0
                    Else
                        xNodeVenta.Attributes("SPREAD").Value = (CDbl(xNodeVenta.Attributes("VALORNEGOCIACION").Value) - Ldc_ValorFActialDC)
                    End If

                    ' Turning the closing /> into a space reopens the element tag so more
                    ' attributes can be appended. Every path further down closes it again with />.
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & xNodeVenta.OuterXml().Replace("/>", " ")

                    ' These two flags decide, after the schedule is built, whether
                    ' getDistribucionValorAlDia is called for the sale side and for the client
                    ' side.
                    If xNodeVenta.Attributes("FECHACANCELACION") IsNot Nothing AndAlso IsDate(xNodeVenta.Attributes("FECHACANCELACION").Value) Then

                        Lb_CForzosa = True
                        Ld_FechaCanc = CDate(xNodeVenta.Attributes("FECHACANCELACION").Value)
                    Else
                        Lb_CForzosa = False
                    End If

                    If (xNodeVenta.Attributes("FECHA_CANCELACION_CLIENTE") IsNot Nothing AndAlso IsDate(xNodeVenta.Attributes("FECHA_CANCELACION_CLIENTE").Value)) Then

                        Lb_RCantes = True

                        Lo_FechCancCliente = CDate(xNodeVenta.Attributes("FECHA_CANCELACION_CLIENTE").Value)

                    Else

                        Lb_RCantes = False
                    End If

                    lc_AjusteEnXml = New System.Xml.XmlDocument
                    ' Adjustments per instalment, looked up by their Cuota attribute in the
                    ' schedule loop and in the future-adjustment sum.
                    lc_AjusteEnXml = Venta_getAjuste(Ls_PeriodoC, Lo_VentaPrestamo.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, Lo_VentaPrestamo.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)

                    ' Value to date at the sale date, using the rate found above. It is stored
                    ' under T_ plus the month abbreviation, day and year, so a sale on day 5 of
                    ' March gives a column named T_MAR-5- followed by the year.
                    Ldc_ValorAlDia = lo_prestamo3.valorAldia(Ld_FechaVentas, Ldc_TasaInicial, 0, Ls_Proyecto) 'Calculo a precio de Compra
                    sPeriodoActual = Ld_FechaVentas.Month
                    Ls_PeriodoActual = Ld_FechaVentas.Year
                    lc_Fechaventa = Ld_FechaVentas.Day
                    ls_Periodo = "T_"
                    ' Assigning the month number to a String gives text without leading zeros,
                    ' which is why the cases match 1 to 12.
                    Select Case sPeriodoActual
                        Case "1"
                            ls_Periodo = ls_Periodo + "ENE-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "2"
                            ls_Periodo = ls_Periodo + "FEB-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "3"
                            ls_Periodo = ls_Periodo + "MAR-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "4"
                            ls_Periodo = ls_Periodo + "ABR-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "5"
                            ls_Periodo = ls_Periodo + "MAY-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "6"
                            ls_Periodo = ls_Periodo + "JUN-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "7"
                            ls_Periodo = ls_Periodo + "JUL-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "8"
                            ls_Periodo = ls_Periodo + "AGO-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "9"
                            ls_Periodo = ls_Periodo + "SEP-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "10"
                            ls_Periodo = ls_Periodo + "OCT-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "11"
                            ls_Periodo = ls_Periodo + "NOV-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                        Case "12"
                            ls_Periodo = ls_Periodo + "DIC-" + lc_Fechaventa + "-" + Ls_PeriodoActual + " "
                    End Select

                    Ls_CadenaVentamxf = Ls_CadenaVentamxf + ls_Periodo + " ='" + CStr(Ldc_ValorAlDia) + "' "

                End If

                ' Only when EXT is set: computes the total spread and its monthly charge, the
                ' month columns, the future adjustments and the cancellation figures for this
                ' loan.
                If sConDC Then

                    Ldt_FechaVenta = CDate(xNodeVenta.Attributes("FECHAVENTA").Value)
                    Ld_FechaPago = CDate(xNodeVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value)
                    Lb_Ajsute = False
                    Lb_AjsuteFuturo = False
                    Ldc_CapitalResta = xNodeVenta.Attributes("VALORNEGOCIACION").Value


                    ' The two counts are compared as text here. With all instalments sold, the
                    ' spread is the negotiation value minus the loan's initial capital; otherwise
                    ' it is the negotiation value minus the balance after instalment
                    ' PLAZOORIGINACION - NFLUJOSVENDIDOS, the same basis used for SPREAD.
                    If xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value = xNodeVenta.Attributes("PLAZOORIGINACION").Value Then
                        ln_Interval = Ldc_CapitalResta - lo_prestamo3.CapitalInicial
                        Ln_Capital = CDec(ln_Interval)
                        Ls_CadenaVentamxf = Ls_CadenaVentamxf & "VALORFACIALVENTA='" + CStr(lo_prestamo3.CapitalInicial) + "' "

                    Else
                        Ln_FlujoCount = (CDbl(xNodeVenta.Attributes("PLAZOORIGINACION").Value) - CDbl(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value))
                        Ldc_CapitalCancelado = Lo_AmortizacionInicial.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" + CStr(Ln_FlujoCount) + "']").Attributes("Saldo").Value
                        ln_Interval = Ldc_CapitalResta - Ldc_CapitalCancelado
                        Ln_Capital = CDec(ln_Interval)
                        Ls_CadenaVentamxf = Ls_CadenaVentamxf & "VALORFACIALVENTA='" + CStr(Ldc_CapitalCancelado) + "' "
                    End If

                    'Numero de meses para el calculo de tasa mensual
                    If (Year(Ldt_FechaVenta) < 2014 OrElse (Month(Ldt_FechaVenta) < 12 AndAlso Year(Ldt_FechaVenta) = 2014)) Then
                        Ln_Dia = 20
                    End If

                    If CDbl(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value) < Ln_Dia Then
                        Ln_Dia = CInt(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value)
                    End If

                    ' Monthly charge: a spread of 1,200,000 over 24 months is 50,000 per month,
                    ' and over 12 months, when only 12 flows were sold, it is 100,000. Zero flows
                    ' sold makes the Decimal divisor zero, which throws and sends the record to
                    ' the Catch.
                    Ln_Capital = Ln_Capital / Ln_Dia


                    ' Per-record accumulators. Ln_DifenciaValores has to be reset here because the
                    ' client columns print it even when there is no client cancellation.
                    Ldc_Spreadventa = 0
                    Ln_DifenciaValores = 0
                    Ln_FlujoVnedidos = 0
                    Lb_PeriodoDC = False
                    Ln_AvanceProceso = 0


                    ln_Fecha = Date.MinValue
                    ' Walks the detail rows in order, at most Ln_Dia of them, producing one V_
                    ' month column per row unless the accumulation flag is on.
                    For Each Lo_FlujoVencido In Lo_FlujoVend.SelectNodes("RESPUESTA/VentaDetalle")

                        ' Ld_FechaLibranza holds the previous row's due date (Date.MinValue on the
                        ' first row) for the adjustment date test below.
                        Ld_FechaLibranza = ln_Fecha

                        If Ln_FlujoVnedidos = Ln_Dia Then
                            Exit For
                        End If

                        ln_Fecha = CDate(Lo_FlujoVencido.Attributes("FechaVencimiento").Value)
                        Ln_FlujoCount = CInt(Lo_FlujoVencido.Attributes("Cuota").Value)

                        Ldc_CapitalCancelado = Lo_AmortizacionInicial.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" + CStr(Ln_FlujoCount) + "']").Attributes("Saldo").Value

                        ' An adjustment for this instalment counts only if it is dated on or
                        ' before the sale date and not on the same day as the previous due date.
                        ' It shifts the remaining spread by VActual minus VAnterior and spreads
                        ' the result over the months left; for example, 600,000 left after 6 of 24
                        ' months plus a 60,000 adjustment gives 660,000 / 18 = 36,666.67.
                        If Not lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(Ln_FlujoCount) + "']") Is Nothing AndAlso Ld_FechaVentas >= CDate(lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(Ln_FlujoCount) + "']").Attributes("Fecha").Value) AndAlso Format(CDate(lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(Ln_FlujoCount) + "']").Attributes("Fecha").Value), "yyyy/MM/dd") <> Format(Ld_FechaLibranza, "yyyy/MM/dd") Then
                            ln_Interval += (CDec(lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(Ln_FlujoCount) + "']").Attributes("VActual").Value) - CDec(lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(Ln_FlujoCount) + "']").Attributes("VAnterior").Value))
                            Ln_Capital = ln_Interval / (Ln_Dia - Ln_FlujoVnedidos)
                        End If
                        sPeriodoActual = ln_Fecha.Month
                        Ls_PeriodoActual = ln_Fecha.Year
                        lc_Fechaventa = ln_Fecha.Day


                        Ldc_CapitalResta = Ldc_CapitalResta - CDbl(Lo_FlujoVencido.Attributes("CapitalAlVencimiento").Value)

                        ' The remaining spread drops by one monthly charge. The charge itself is
                        ' kept in Ln_DiferencialDc, rounded to whole units with Math.Round's
                        ' default round-to-even rule for midpoints.
                        ln_IntervalAnterior = ln_Interval
                        ln_Interval -= Ln_Capital
                        Ln_DiferencialDc = ln_IntervalAnterior - ln_Interval
                        Ln_DiferencialDc = Math.Round(Ln_DiferencialDc, 0)

                        ls_Periodo = ""
                        ' For sales before year 2013, once a due date reaches month 12 of 2012 or
                        ' later, the flag stays on for the rest of this record. Those months are
                        ' then summed instead of getting their own column.
                        If Ldt_FechaVenta.Year < 2013 AndAlso (CDbl(Ls_PeriodoActual) > 2012 OrElse (CDbl(sPeriodoActual) = 12 And CDbl(Ls_PeriodoActual) = 2012)) Then
                            Lb_PeriodoDC = True
                        End If

                        ' The column key is V_ plus the month abbreviation and year, for example
                        ' V_MAR- followed by the year, and it holds the monthly charge.
                        If Lb_PeriodoDC = False Then
                            Select Case sPeriodoActual
                                Case "1"
                                    ls_Periodo = ls_Periodo + "V_ENE-" + Ls_PeriodoActual + " "
                                Case "2"
                                    ls_Periodo = ls_Periodo + "V_FEB-" + Ls_PeriodoActual + " "
                                Case "3"
                                    ls_Periodo = ls_Periodo + "V_MAR-" + Ls_PeriodoActual + " "
                                Case "4"
                                    ls_Periodo = ls_Periodo + "V_ABR-" + Ls_PeriodoActual + " "
                                Case "5"
                                    ls_Periodo = ls_Periodo + "V_MAY-" + Ls_PeriodoActual + " "
                                Case "6"
                                    ls_Periodo = ls_Periodo + "V_JUN-" + Ls_PeriodoActual + " "
                                Case "7"
                                    ls_Periodo = ls_Periodo + "V_JUL-" + Ls_PeriodoActual + " "
                                Case "8"
                                    ls_Periodo = ls_Periodo + "V_AGO-" + Ls_PeriodoActual + " "
                                Case "9"
                                    ls_Periodo = ls_Periodo + "V_SEP-" + Ls_PeriodoActual + " "
                                Case "10"
                                    ls_Periodo = ls_Periodo + "V_OCT-" + Ls_PeriodoActual + " "
                                Case "11"
                                    ls_Periodo = ls_Periodo + "V_NOV-" + Ls_PeriodoActual + " "
                                Case "12"
                                    ls_Periodo = ls_Periodo + "V_DIC-" + Ls_PeriodoActual + " "
                            End Select
                            Ls_Historico = Ls_Historico + " " + ls_Periodo + "='"

                            ' For the fund literal the charge becomes zero. Because Ln_Capital
                            ' persists, it stays zero for later months unless an adjustment
                            ' recomputes it.
                            If Trim(Ls_Fondo) = "PA FC ONEST" Then
                                Ln_Capital = 0
                            End If

                            Ls_Historico = Ls_Historico + CStr(Ln_Capital) + "' "
                        Else
                            ' Accumulated months are written later as a single V_DIC-2012 column.
                            Ln_AvanceProceso = CDbl(Ln_AvanceProceso) + CDbl(Ln_Capital)
                        End If


                        ' Counts the processed rows; this stops the loop at Ln_Dia and sets where
                        ' the padding and the future adjustments start.
                        Ln_FlujoVnedidos += 1

                        If Ld_FechaVentas < ln_Fecha Then

                            Ldc_AVentaDC = Ldc_AVentaDC + Ln_DiferencialDc

                        End If

                    Next
                    '.
                    '. Formamos el periodo de los 24 meses para el DC
                    '.
                    If Ln_FlujoVnedidos < Ln_Dia Then
                        ' When the detail has fewer rows than Ln_Dia, the missing months are
                        ' generated one month apart from the last due date (or starting at the
                        ' first funder payment when there are no rows), each with the current
                        ' monthly charge. Example: 18 rows and Ln_Dia 20 produce months 19 and 20.
                        If Ln_FlujoVnedidos = 0 Then ln_Fecha = Ld_FechaPago.AddMonths(-1)
                        ' Padding months do not advance Ln_FlujoVnedidos, so the future-adjustment
                        ' range below still starts right after the real detail rows.
                        For Ln_ultimocorte = Ln_FlujoVnedidos + 1 To Ln_Dia
                            ln_Fecha = ln_Fecha.AddMonths(1)
                            sPeriodoActual = ln_Fecha.Month
                            Ls_PeriodoActual = ln_Fecha.Year
                            lc_Fechaventa = ln_Fecha.Day
                            ls_Periodo = String.Empty
                            Select Case sPeriodoActual
                                Case "1"
                                    ls_Periodo = ls_Periodo + "V_ENE-" + Ls_PeriodoActual + " "
                                Case "2"
                                    ls_Periodo = ls_Periodo + "V_FEB-" + Ls_PeriodoActual + " "
                                Case "3"
                                    ls_Periodo = ls_Periodo + "V_MAR-" + Ls_PeriodoActual + " "
                                Case "4"
                                    ls_Periodo = ls_Periodo + "V_ABR-" + Ls_PeriodoActual + " "
                                Case "5"
                                    ls_Periodo = ls_Periodo + "V_MAY-" + Ls_PeriodoActual + " "
                                Case "6"
                                    ls_Periodo = ls_Periodo + "V_JUN-" + Ls_PeriodoActual + " "
                                Case "7"
                                    ls_Periodo = ls_Periodo + "V_JUL-" + Ls_PeriodoActual + " "
                                Case "8"
                                    ls_Periodo = ls_Periodo + "V_AGO-" + Ls_PeriodoActual + " "
                                Case "9"
                                    ls_Periodo = ls_Periodo + "V_SEP-" + Ls_PeriodoActual + " "
                                Case "10"
                                    ls_Periodo = ls_Periodo + "V_OCT-" + Ls_PeriodoActual + " "
                                Case "11"
                                    ls_Periodo = ls_Periodo + "V_NOV-" + Ls_PeriodoActual + " "
                                Case "12"
                                    ls_Periodo = ls_Periodo + "V_DIC-" + Ls_PeriodoActual + " "
                            End Select

                            ' Here only a padded month of exactly month 12 of 2012 turns the flag
                            ' on. Later padded months keep their own columns unless the flag was
                            ' already set.
                            If (CDbl(sPeriodoActual) = 12 And CDbl(Ls_PeriodoActual) = 2012 And Ldt_FechaVenta.Year < 2013) Then
                                Lb_PeriodoDC = True
                            End If

                            If Lb_PeriodoDC = False Then
                                Ls_Historico = Ls_Historico + " " + ls_Periodo + "='"
                                Ls_Historico = Ls_Historico + CStr(Ln_Capital) + "' "
                            Else
                                Ln_AvanceProceso = CDbl(Ln_AvanceProceso) + CDbl(Ln_Capital)
                            End If


                            If Ld_FechaVentas < ln_Fecha Then
                                Ldc_AVentaDC = Ldc_AVentaDC + Ln_DiferencialDc
                            End If

                        Next
                    Else
                        For Ln_CorteDC = Ln_FlujoVnedidos + 1 To Ln_Dia
                            Ln_AvanceProceso = CDbl(Ln_AvanceProceso) + CDbl(Ln_Capital)
                        Next
                    End If

                    ' Emits the accumulated total once, after both the detail loop and the padding
                    ' loop, so the total can include padded months.
                    If Lb_PeriodoDC Then
                        ls_Periodo = "V_DIC-2012"
                        Ls_Historico = Ls_Historico + " " + ls_Periodo + "='"
                        Ls_Historico = Ls_Historico + CStr(Ln_AvanceProceso) + "' "
                    End If

                    'VALOR AL DIA DC DEVOLUCIONES AJUSTES FUTUROS
                    If Ln_FlujoVnedidos < CDbl(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value) Then
                        Ln_MontoAjuste = 0
                        For iReg = Ln_FlujoVnedidos + 1 To CInt(xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value())

                            If Not lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(iReg) + "']") Is Nothing AndAlso Ld_FechaVentas >= CDate(lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(iReg) + "']").Attributes("Fecha").Value) Then
                                Ln_MontoAjuste = Ln_MontoAjuste + (CDec(lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(iReg) + "']").Attributes("VActual").Value) - CDec(lc_AjusteEnXml.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" + CStr(iReg) + "']").Attributes("VAnterior").Value))
                            End If

                        Next
                        Ls_Historico = Ls_Historico + " AJUSTESFUTUROS='"
                        Ls_Historico = Ls_Historico + CStr(Ln_MontoAjuste) + "' "
                    End If

                    Ld_CapitalCliente = 0
                    Ld_VFondeador = 0
                    Ld_Interes = 0

                    Lc_PasoDevoucion = New XmlDocument
                    Lo_Distribucion2 = New XmlDocument

                    ' A forced cancellation sends a small request to getDistribucionValorAlDia
                    ' containing the cancellation date as current-culture text, the cuenta orden,
                    ' project, rate and flows sold. The DEVSPREAD, CAPITALCLIENTE, INTERES and
                    ' VALORDIA it returns fill the _VENTA columns, which otherwise stay 0.
                    If Lb_CForzosa Then

                        Ls_DatosXml = "<RESPUESTA>"
                        Ls_DatosXml += "<FECHA>" + CStr(Ld_FechaCanc) + "</FECHA>"
                        Ls_DatosXml += "<CUENTAORDEN>" + Ls_CuentaOrden + "</CUENTAORDEN>"
                        Ls_DatosXml += "<PROYECTO>" + Ls_Proyecto + "</PROYECTO>"
                        Ls_DatosXml += "<TASA>" + CStr(Ldc_TasaInicial) + "</TASA>"
                        Ls_DatosXml += "<CUOTAS>" + xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value() + "</CUOTAS>"
                        Ls_DatosXml += "</RESPUESTA>"

                        Lc_PasoDevoucion.LoadXml(Ls_DatosXml)
                        Lo_Distribucion2 = lo_prestamo3.getDistribucionValorAlDia(Lc_PasoDevoucion)

                        Ldc_Spreadventa = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText)
                        Ld_CapitalCliente = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText)
                        Ld_Interes = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/INTERES").InnerText)
                        Ld_VFondeador = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/VALORDIA").InnerText)
                    End If

                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "CAPITAL_VENTA='" + CStr(Ld_CapitalCliente) + "' "
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "VFONDEADOR_VENTA='" + CStr(Ld_VFondeador) + "' "
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "INTERES_VENTA='" + CStr(Ld_Interes) + "' "
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "SREADDEV_VENTA='" + CStr(Ldc_Spreadventa) + "' "
                    ' Nothing assigned to a Decimal is zero, so the _CLIENTE columns show 0 unless
                    ' the client cancellation block below refills them.
                    Ld_CapitalCliente = Nothing
                    Ld_VFondeador = Nothing
                    Ld_Interes = Nothing

                    ' Same request as the forced case, but dated at the client's cancellation
                    ' date, and its results feed the _CLIENTE columns.
                    If Lb_RCantes Then

                        Lo_Distribucion2 = New XmlDocument
                        Lc_PasoDevoucion = New XmlDocument
                        Ls_DatosXml = "<RESPUESTA>"
                        Ls_DatosXml += "<FECHA>" + CStr(Lo_FechCancCliente) + "</FECHA>"
                        Ls_DatosXml += "<CUENTAORDEN>" + Ls_CuentaOrden + "</CUENTAORDEN>"
                        Ls_DatosXml += "<PROYECTO>" + Ls_Proyecto + "</PROYECTO>"
                        Ls_DatosXml += "<TASA>" + CStr(Ldc_TasaInicial) + "</TASA>"
                        Ls_DatosXml += "<CUOTAS>" + xNodeVenta.Attributes("NFLUJOSVENDIDOS").Value() + "</CUOTAS>"
                        Ls_DatosXml += "</RESPUESTA>"
                        Lc_PasoDevoucion.LoadXml(Ls_DatosXml)

                        Lo_Distribucion2 = lo_prestamo3.getDistribucionValorAlDia(Lc_PasoDevoucion)
                        Ln_DifenciaValores = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText)
                        Ld_CapitalCliente = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText)
                        Ld_Interes = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/INTERES").InnerText)
                        Ld_VFondeador = CDec(Lo_Distribucion2.SelectSingleNode("RESPUESTA/VALORDIA").InnerText)


                    End If

                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "SREADDEV_CLIENTE='" + CStr(Ln_DifenciaValores) + "' "
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "CAPITAL_CLIENTE='" + CStr(Ld_CapitalCliente) + "' "
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "VFONDEADOR_CLIENTE='" + CStr(Ld_VFondeador) + "' "
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & "INTERES_CLIENTE='" + CStr(Ld_Interes) + "' "
                    ' The month columns and AJUSTESFUTUROS go last, then the tag is closed.
                    ' Ls_Historico is cleared so the next record starts with no month columns.
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf & Ls_Historico + " />"
                    Ls_Historico = String.Empty
                    Ldc_Spreadventa = 0
                Else
                    ' Without EXT, the row keeps only the node's own attributes plus the T_ value
                    ' column.
                    Ls_CadenaVentamxf = Ls_CadenaVentamxf + " />"
                End If

                Gn_iIntentos += 1

                ' Progress is completed records over the total, so 10 of 35 gives 28.57. Failed
                ' records are not counted, so the figure can fall short of 100 until the final
                ' update.
                Gn_iPercent = Gn_iIntentos * 100 / Ln_Total
                objwriter.WriteLine(Ls_CadenaVentamxf)
                Ls_CadenaVentamxf = String.Empty

                ' Only every tenth record pushes progress, which limits the number of
                ' updateProceso calls.
                If Gn_iIntentos Mod 10 = 0 Then
                    lo_procesoea2.Avance = Gn_iPercent
                    updateProceso(lo_procesoea2)
                End If

                Trace.we7Trace.GetInstance.escribir(1, "Termino libraza" + Ls_PeriodoC, "OK")

            Catch ex As Exception
                ' Clears any unwritten partial row and its month columns so they cannot leak into
                ' the next record. The progress record is sent again with its last Avance.
                Trace.we7Trace.GetInstance.escribir(1, "Termino libraza Error " + Ls_PeriodoC + " " + ex.Message, "SALIO")
                Ls_CadenaVentamxf = String.Empty
                Ls_Historico = String.Empty
                updateProceso(lo_procesoea2)
            End Try

        Next
        Ls_CadenaVentamxf = Ls_CadenaVentamxf + "<VentaXFondo VENTA=''/>"
        Ls_CadenaVentamxf = "</Row>"
        ' Closes the root element after all rows and releases the file before its name is
        ' returned.
        objwriter.WriteLine(Ls_CadenaVentamxf)
        objwriter.Close()
        ' The final update always reports 100, whether or not some records failed.
        lo_procesoea2.Avance = 100
        updateProceso(lo_procesoea2)

        Lo_Data = New XmlDocument
        ' LISTA and PATH both carry the output file name with its .xml extension. ERROR is always
        ' 0 here, because per-record failures are only logged.
        Lo_Cfg.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" + sNombre + "</LISTA><PATH>" + sNombre + "</PATH></RESPUESTA>")
        Trace.we7Trace.GetInstance.escribir(1, "Termino Consolidado", "Salio")
        Return Lo_Cfg


    End Function

End Class
