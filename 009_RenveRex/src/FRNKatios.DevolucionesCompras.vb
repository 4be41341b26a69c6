' Builds a per-loan spread-return report for a set of sold loans and writes it to an XML file.
' Header values in ixTotales supply the document, dates and the EXT flag. DevolucionesTotal then
' supplies one VentaXFondo node per loan. For each loan the method rebuilds the loan's schedule,
' works out a liquidation date, instalment counts and a value at FechaLibranza, and, when EXT is
' set, one monthly spread difference per sale-detail row. Each node's attributes and the computed
' ones go into a single Row element, saved as sNombre & ".xml". Progress is reported through a
' ProcesosEA record, and a loan that throws is logged and left out of the output.
Imports System.Xml

Partial Public Class FRNKatios


    ''' <summary>
    ''' Returns a small RESPUESTA document with ERROR 0 and the file name in LISTA and PATH; the
    ''' report itself is written to disk, not returned.
    ''' </summary>
    Public Function getDevolucionesCompras(ByVal Codigo As String, ByVal ixTotales As XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode, ByVal sNombre As String, ByVal tipo As String, ByVal idProceso As String) As XmlDocument

        Dim overAjuste As Boolean
        Dim FechaLibranza As Date
        Dim fechaUltimoMora As Date
        Dim fechaLiquidacionFR As Date
        Dim FechaFideicomiso As Date
        Dim fechacuota As Date
        Dim IdPrestamoFDO As String
        Dim XmPr As PRSTSM
        Dim nalinea As String
        Dim TasaVenta As Decimal

        Dim tipodoc As String = ""
        Dim numdoc As String = ""
        Dim Redescuento As String = ""
        Dim Aldiacapital As Decimal = 0
        Dim Aldiainteres As Decimal = 0

        Dim Aldiaflujos As Decimal
        Dim diferencia As Double
        Dim difcap As Double
        Dim difint As Double
        Dim valormoranoasap As Double
        Dim saldo1 As Double

        Dim ixTotalesFR As XmlDocument
        Dim contador As Decimal
        Dim limite As Decimal
        Dim piniciomora As Date
        Dim querycambiomora As Date
        Dim ventafrapruebanopa As Date
        Dim fechaCuotaAnterior As Date
        Dim fechaVentaAjuste As Date
        Dim FechaVenta As Date
        Dim mora As Boolean
        Dim ventacartera As Boolean
        Dim bandera As Boolean

        Dim oProc As PrisaDex.ProcesosEA
        Dim ixRtaGlobal As XmlDocument
        Dim monto As Decimal
        Dim plazolibranza As Integer
        Dim anioliq As String
        Dim mesliq As String
        Dim dialiq As String
        Dim flujosvendidos As Integer
        Dim interesTir As Decimal
        Dim sTemp As String
        Dim proyectoTF As String
        Dim Cuenta_Orden As String
        Dim FDOUnion As String
        Dim coleccionFR As String
        Dim vartraerinfoamort As String
        Dim fechaUltimoAjuste As String
        Dim symbolSearch As String
        Dim interesCliente As Decimal
        Dim CapitalCliente As Decimal

        'si tiene encabezados
        If Not ixTotales.SelectSingleNode("/RESPUESTA/TDOC") Is Nothing Then
            ' Header fields convert implicitly from InnerText, so FECHA must parse as a date under
            ' the current culture or the call throws before any loan is read.
            tipodoc = ixTotales.SelectSingleNode("/RESPUESTA/TDOC").InnerText
            numdoc = ixTotales.SelectSingleNode("/RESPUESTA/NDOC").InnerText
            FechaLibranza = ixTotales.SelectSingleNode("/RESPUESTA/FECHA").InnerText
            Redescuento = ixTotales.SelectSingleNode("/RESPUESTA/LIB").InnerText
            ' The EXT text is converted to Boolean implicitly, so only Boolean-convertible text
            ' such as "True", "False" or a number works here; other text throws
            ' InvalidCastException.
            If Not ixTotales.SelectSingleNode("/RESPUESTA/EXT") Is Nothing AndAlso ixTotales.SelectSingleNode("/RESPUESTA/EXT").InnerText Then
                overAjuste = True
            Else
                overAjuste = False
            End If
        End If
        ' FECHAI, when present, replaces the FECHA header date as the valuation date used by
        ' DevolucionesTotal and by valorAldia below.
        If Not ixTotales.SelectSingleNode("/RESPUESTA/FECHAI") Is Nothing Then
            FechaLibranza = ixTotales.SelectSingleNode("/RESPUESTA/FECHAI").InnerText
        End If
        If Not ixTotales.SelectSingleNode("/RESPUESTA/FECHAF") Is Nothing Then
            FechaFideicomiso = ixTotales.SelectSingleNode("/RESPUESTA/FECHAF").InnerText
        End If
        ' EXT is read again outside the TDOC check, so the flag is still honoured when the header
        ' block is absent.
        If Not ixTotales.SelectSingleNode("/RESPUESTA/EXT") Is Nothing Then
            overAjuste = ixTotales.SelectSingleNode("/RESPUESTA/EXT").InnerText
        End If

        ' The process record is created once and reused for every progress update, including the
        ' final 100 and the updates made after errors.
        oProc = New PrisaDex.ProcesosEA
        oProc.IdLorrinix = gsIdLorrinix
        oProc.IdProceso = idProceso
        oProc.Estado = "PROCESO"
        Dim ixDocRes_Conso As XmlDocument = New XmlDocument
        Dim tdocTemp As String = ""

        ixTotalesFR = New XmlDocument

        Trace.we7Trace.GetInstance.escribir(1, "Empezo Consolidado", "Entro")
        ' Supplies the VentaXFondo nodes looped over below; those nodes are edited in place and
        ' serialized into the output, so ixTotalesFR owns the rows.
        ixTotalesFR = DevolucionesTotal(tipodoc, numdoc, tipo, Redescuento, FechaFideicomiso, FechaLibranza)
        culture()
        Trace.we7Trace.GetInstance.escribir(1, "Informacion bajada Consolidado", "Entro")
        ' Used as the denominator of the progress percentage; the loop body runs only when it is
        ' at least 1, so the division never sees zero.
        Dim Cantidad_Fondos As Integer = ixTotalesFR.SelectNodes("RESPUESTA/VentaXFondo").Count

        sTemp = "<Row>"

        Dim ixRespFDOSAPre As XmlDocument = New XmlDocument
        Dim ParAldiaSAP As String = "<PARAMETROS><ATRIBUTO ID='FPG'>" & Now.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO></PARAMETROS>"
        Dim ixRtaDocumentoLibranza As XmlDocument = New XmlDocument
        Dim ixDocumentAjustes As XmlDocument = New XmlDocument
        contador = 0
        limite = 0
        Dim trasladoacarteraj As Boolean = False
        Dim nocuotpagfondeador As Boolean = False
        sTemp = "<Row>"

        Dim ixAmortizacion As XmlDocument = New XmlDocument
        Dim ixVentaDetalles As XmlDocument = New XmlDocument
        Dim ixTasaDesc1 As XmlDocument = New XmlDocument
        Dim ixFlujo As XmlDocument = New XmlDocument
        Dim ixRespVP As XmlDocument = New XmlDocument

        ' Each VentaXFondo is one sold loan; its state (bandera, coleccionFR, ixTasaDesc1) is
        ' reset at the top so values from the previous loan do not leak into its row.
        For Each ixTotalesVenta As XmlNode In ixTotalesFR.SelectNodes("RESPUESTA/VentaXFondo")
            Try
                ixTasaDesc1 = New XmlDocument
                bandera = False
                coleccionFR = String.Empty
                proyectoTF = ixTotalesVenta.Attributes("PROYECTOTF").Value
                IdPrestamoFDO = ixTotalesVenta.Attributes("IDPRESTAMO").Value
                ixTasaDesc1 = get_VentaPrestamo(IdPrestamoFDO, proyectoTF)

                ' CuentaOrden, TDocF and NDoc from the VXF node key the last-adjustment rate
                ' lookup here and the adjustment lookup later, so a missing VXF node throws and
                ' that loan is skipped.
                Cuenta_Orden = ixTasaDesc1.SelectSingleNode("RESPUESTA/VXF").Attributes("CuentaOrden").Value
                fechaUltimoAjuste = getDTFTasaUltimoAjuste(FechaLibranza, ixTotalesVenta.Attributes("IDPRESTAMO").Value, Cuenta_Orden, ixTasaDesc1.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, ixTasaDesc1.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)

                ' PROYECTOTF and TASAVENTA are removed after being read so they do not appear
                ' among the serialized attributes of the output row.
                ixTotalesVenta.Attributes.Remove(ixTotalesVenta.Attributes("PROYECTOTF"))
                ' When the last-adjustment lookup yields nothing numeric, the sale rate from
                ' TASAVENTA is used instead, so TasaVenta below is either the adjusted rate or the
                ' original sale rate.
                If Not IsNumeric(fechaUltimoAjuste) Then
                    fechaUltimoAjuste = CStr(CDec(ixTotalesVenta.Attributes("TASAVENTA").Value))
                End If
                ixTotalesVenta.Attributes.Remove(ixTotalesVenta.Attributes("TASAVENTA"))
                If IsNumeric(fechaUltimoAjuste) Then
                    TasaVenta = CDec(fechaUltimoAjuste)
                    FDOUnion = ixTotalesVenta.Attributes("FONDEADOR").Value
                    FechaVenta = CDate(ixTotalesVenta.Attributes("FECHAVENTA").Value)
                    ' The loan is reloaded and wrapped in PRSTSM so its initial amortization table
                    ' can give balances by instalment number.
                    ixRtaDocumentoLibranza = get_OPrestamoXML(IdPrestamoFDO, URLBase, "1", False, "", True)

                    XmPr = New PRSTSM(Idkatios, TDocUsuarioActual, gsUsuarioActual, URLBase, ixRtaDocumentoLibranza.OuterXml, False, True, "", "", "", Nothing, True, proyectoTF)
                    ixAmortizacion = XmPr.getAmortizacionInicial()
                    flujosvendidos = 0

                    ' When every instalment was sold, the base is the amount disbursed to the
                    ' client; otherwise it is the balance left after the unsold instalments.
                    ' Example: PLAZOORIGINACION 36 and NFLUJOSVENDIDOS 24 gives the Saldo of cuota
                    ' 12.
                    If XmPr.Plazo = CDbl(ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value) Then
                        monto = ixTotalesVenta.Attributes("VALOR_DESEMBOLSADO_CLIENTE").Value
                    Else
                        plazolibranza = CDbl(ixTotalesVenta.Attributes("PLAZOORIGINACION").Value) - CDbl(ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value)
                        monto = CDbl(ixAmortizacion.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & plazolibranza & "']").Attributes("Saldo").Value)
                    End If
                    ' SPREAD is the negotiated value minus that base. Example: VALORNEGOCIACION
                    ' 1,050,000 and base 1,000,000 gives a SPREAD of 50,000.
                    ixTotalesVenta.Attributes("SPREAD").Value = CDbl(ixTotalesVenta.Attributes("VALORNEGOCIACION").Value) - monto
                    ' A valid client cancellation date starts the liquidation date. A valid funder
                    ' repurchase date replaces it only if earlier; otherwise the repurchase
                    ' attribute is blanked, so only the date actually used stays visible.
                    If Not ixTotalesVenta.Attributes("FECHA_CANCELACION_CLIENTE") Is Nothing AndAlso IsDate(ixTotalesVenta.Attributes("FECHA_CANCELACION_CLIENTE").Value) Then
                        nocuotpagfondeador = True
                        fechaLiquidacionFR = CDate(ixTotalesVenta.Attributes("FECHA_CANCELACION_CLIENTE").Value)
                        If Not ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE") Is Nothing AndAlso IsDate(ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE").Value) AndAlso CDate(ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE").Value) < fechaLiquidacionFR Then
                            fechaLiquidacionFR = CDate(ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE").Value)
                        ElseIf Not ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE") Is Nothing Then
                            ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE").Value = ""
                        End If
                        ' The liquidation date is never earlier than the sale date, so a
                        ' cancellation before the sale is treated as happening on the sale date.
                        If (FechaVenta > fechaLiquidacionFR) Then
                            fechaLiquidacionFR = FechaVenta
                        End If
                        ixTotalesVenta.Attributes("FECHA_CALCULO_DEVOLUCION_SPREAD").Value = CDate(fechaLiquidacionFR)
                    Else
                        If Not ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE") Is Nothing AndAlso IsDate(ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE").Value) Then
                            nocuotpagfondeador = True
                            fechaLiquidacionFR = CDate(ixTotalesVenta.Attributes("FECHA_RECOMPRA_FONDEADOR_NO_PAGADO_CLIENTE").Value)
                            ixTotalesVenta.Attributes("FECHA_CALCULO_DEVOLUCION_SPREAD").Value = CDate(fechaLiquidacionFR)
                        Else
                            ' Date.MinValue marks "no liquidation"; the instalment-count block
                            ' below and the mora scan both depend on this marker.
                            fechaLiquidacionFR = Date.MinValue
                            nocuotpagfondeador = False
                        End If
                    End If
                    'mora y trae ixVentaDetalles
                    ixVentaDetalles = get_VentaDetallexIdPrestamo(IdPrestamoFDO, proyectoTF, "")
                    fechaUltimoMora = Date.MinValue

                    ' Finds the last due date on or before the liquidation date. The scan stops at
                    ' the first later date, so it assumes VentaDetalle rows come in ascending
                    ' due-date order; with no liquidation it stays at Date.MinValue.
                    For Each ixVentasDetalle As XmlNode In ixVentaDetalles.SelectNodes("RESPUESTA/VentaDetalle")
                        If (fechaLiquidacionFR >= CDate(ixVentasDetalle.Attributes("FechaVencimiento").Value)) Then
                            fechaUltimoMora = CDate(ixVentasDetalle.Attributes("FechaVencimiento").Value)
                        Else
                            Exit For
                        End If
                    Next
                    ' The period count runs from one month before the funder's first payment up to
                    ' the last due date found above.
                    XmPr.getPeriodos(CDate(ixTotalesVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value).AddMonths(-1), fechaUltimoMora, flujosvendidos)
                    ' si cuotas vendidas es menos o igual a lo pagado en vdetalle lanza cuotas pagadas del fondeador
                    If (flujosvendidos > CDbl(ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value)) Then
                        flujosvendidos = ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value
                    End If
                    If flujosvendidos < 0 Then
                        flujosvendidos = 0
                    End If

                    Dim newAttribute3 As XmlAttribute = Nothing
                    ' CUOTASPAGADAS is a temporary attribute; near the end its value is copied
                    ' into NOCUOTPAGFON and the attribute is removed.
                    newAttribute3 = ixTotalesFR.CreateAttribute("CUOTASPAGADAS")
                    newAttribute3.Value = flujosvendidos
                    ixTotalesVenta.Attributes.Append(newAttribute3)

                    ixDocumentAjustes = New XmlDocument
                    ' Adjustments are keyed by Cuota and are applied per instalment in the spread
                    ' loop below.
                    ixDocumentAjustes = Venta_getAjuste(IdPrestamoFDO, ixTasaDesc1.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, ixTasaDesc1.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)

                    ' Instalment counts are filled only when a liquidation date exists; the rule
                    ' depends on the sale date falling before 2013, in 2013 through February 2014,
                    ' or later.
                    If (fechaLiquidacionFR <> Date.MinValue) Then
                        If (Year(FechaVenta) < 2013) Then
                            ixTotalesVenta.Attributes("CUOTASAMOR").Value = 24
                            ixTotalesVenta.Attributes("CUOTASPORAMOR").Value = 0
                        ElseIf (Year(FechaVenta) = 2013) OrElse (Month(FechaVenta) < 3 AndAlso Year(FechaVenta) = 2014) Then
                            symbolSearch = Year(FechaVenta)
                            symbolSearch = symbolSearch & "/" & Month(FechaVenta)
                            symbolSearch = symbolSearch + "/01"
                            ventafrapruebanopa = CDate(symbolSearch)
                            ventafrapruebanopa = DateAdd("m", 1, ventafrapruebanopa)
                            piniciomora = DateAdd("d", -1, ventafrapruebanopa)
                            symbolSearch = Year(fechaLiquidacionFR)
                            symbolSearch = symbolSearch & "/" & Month(fechaLiquidacionFR)
                            symbolSearch = symbolSearch + "/01"
                            ventafrapruebanopa = CDate(symbolSearch)
                            ventafrapruebanopa = DateAdd("d", -1, ventafrapruebanopa)
                            ixTotalesVenta.Attributes("FECHAPRIMAMOR").Value = piniciomora
                            ixTotalesVenta.Attributes("FECHAULTAMOR").Value = ventafrapruebanopa
                            ixTotalesVenta.Attributes("CUOTASAMOR").Value = DateDiff("m", piniciomora, ventafrapruebanopa)
                            ixTotalesVenta.Attributes("CUOTASPORAMOR").Value = 24 - CInt(ixTotalesVenta.Attributes("CUOTASAMOR").Value)
                        Else

                            ' For later sales the start is the month-end of the funder's first
                            ' payment instead of the sale month. The end is still the month-end
                            ' before the liquidation month.
                            querycambiomora = CDate(ixTotalesVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value)
                            symbolSearch = Year(querycambiomora)
                            symbolSearch = symbolSearch & "/" & Month(querycambiomora)
                            symbolSearch = symbolSearch + "/01"
                            ventafrapruebanopa = CDate(symbolSearch)
                            ventafrapruebanopa = DateAdd("m", 1, ventafrapruebanopa)
                            piniciomora = DateAdd("d", -1, ventafrapruebanopa)
                            symbolSearch = Year(fechaLiquidacionFR)
                            symbolSearch = symbolSearch & "/" & Month(fechaLiquidacionFR)
                            symbolSearch = symbolSearch + "/01"
                            ventafrapruebanopa = CDate(symbolSearch)
                            ventafrapruebanopa = DateAdd("d", -1, ventafrapruebanopa)
                            ixTotalesVenta.Attributes("FECHAPRIMAMOR").Value = piniciomora
                            ixTotalesVenta.Attributes("FECHAULTAMOR").Value = ventafrapruebanopa
                            ixTotalesVenta.Attributes("CUOTASAMOR").Value = DateDiff("m", piniciomora, ventafrapruebanopa)
                            ' If the end does not come after the start, CUOTASPORAMOR is 24
                            ' instead of 24 minus a zero or negative count.
                            If (CInt(ixTotalesVenta.Attributes("CUOTASAMOR").Value) > 0) Then
                                ixTotalesVenta.Attributes("CUOTASPORAMOR").Value = 24 - CInt(ixTotalesVenta.Attributes("CUOTASAMOR").Value)
                            Else
                                ixTotalesVenta.Attributes("CUOTASPORAMOR").Value = 24
                            End If

                        End If

                    End If

                    ' Values the sold flows at FechaLibranza with the rate chosen above; the
                    ' result becomes a T_ attribute of the row.
                    Aldiaflujos = XmPr.valorAldia(FechaLibranza, TasaVenta, 0, proyectoTF)

                    mesliq = CStr(FechaLibranza.Month)
                    anioliq = CStr(FechaLibranza.Year)
                    dialiq = CStr(FechaLibranza.Day)
                    tdocTemp = "T_"
                    ' Builds an attribute name such as T_MAR-5-2014 from FechaLibranza. The
                    ' trailing spaces before = are legal XML whitespace around an attribute's
                    ' equals sign.
                    Select Case mesliq
                        Case "1"
                            tdocTemp = tdocTemp & "ENE-" & dialiq & "-" & anioliq & " "
                        Case "2"
                            tdocTemp = tdocTemp & "FEB-" & dialiq & "-" & anioliq & " "
                        Case "3"
                            tdocTemp = tdocTemp & "MAR-" & dialiq & "-" & anioliq & " "
                        Case "4"
                            tdocTemp = tdocTemp & "ABR-" & dialiq & "-" & anioliq & " "
                        Case "5"
                            tdocTemp = tdocTemp & "MAY-" & dialiq & "-" & anioliq & " "
                        Case "6"
                            tdocTemp = tdocTemp & "JUN-" & dialiq & "-" & anioliq & " "
                        Case "7"
                            tdocTemp = tdocTemp & "JUL-" & dialiq & "-" & anioliq & " "
                        Case "8"
                            tdocTemp = tdocTemp & "AGO-" & dialiq & "-" & anioliq & " "
                        Case "9"
                            tdocTemp = tdocTemp & "SEP-" & dialiq & "-" & anioliq & " "
                        Case "10"
                            tdocTemp = tdocTemp & "OCT-" & dialiq & "-" & anioliq & " "
                        Case "11"
                            tdocTemp = tdocTemp & "NOV-" & dialiq & "-" & anioliq & " "
                        Case "12"
                            tdocTemp = tdocTemp & "DIC-" & dialiq & "-" & anioliq & " "
                    End Select
                    coleccionFR = coleccionFR & tdocTemp & " ='" & Aldiaflujos & "' "
                End If

                ' The per-month spread columns are produced only when EXT is set; otherwise this
                ' loan contributes just a closing " />" and its coleccionFR is dropped.
                If overAjuste Then
                    fechaVentaAjuste = CDate(ixTotalesVenta.Attributes("FECHAVENTA").Value)
                    Dim piniciomora2 As Date = CDate(ixTotalesVenta.Attributes("FECHAPRIMERPAGOFONDEADOR").Value)
                    plazolibranza = 1
                    mora = False
                    ventacartera = False
                    ' difint starts at the negotiated value and difcap at the spread over the
                    ' starting capital. That capital is the initial capital when all instalments
                    ' were sold, else the balance after the unsold ones, and it is also written as
                    ' VALORFACIALVENTA.
                    difint = CDbl(ixTotalesVenta.Attributes("VALORNEGOCIACION").Value)
                    If ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value = ixTotalesVenta.Attributes("PLAZOORIGINACION").Value Then
                        difcap = difint - XmPr.CapitalInicial
                        If Not bandera Then
                            coleccionFR = coleccionFR & "VALORFACIALVENTA='" & CStr(XmPr.CapitalInicial) & "' "

                        End If
                    Else
                        plazolibranza = CDbl(ixTotalesVenta.Attributes("PLAZOORIGINACION").Value) - CDbl(ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value)

                        saldo1 = CDbl(ixAmortizacion.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & plazolibranza & "']").Attributes("Saldo").Value)
                        difcap = difint - saldo1
                        If Not bandera Then

                            coleccionFR = coleccionFR & "VALORFACIALVENTA='" & CStr(saldo1) & "' "
                        End If

                    End If

                    Aldiacapital = 0
                    Aldiainteres = 0

                    fechacuota = Date.MinValue
                    ' Each sale-detail row yields one V_ column: the part of the spread consumed
                    ' in that instalment, measured as the drop in (remaining negotiated value
                    ' minus schedule balance).
                    For Each ixVentasDetalle As XmlNode In ixVentaDetalles.SelectNodes("RESPUESTA/VentaDetalle")
                        fechaCuotaAnterior = fechacuota
                        fechacuota = CDate(ixVentasDetalle.Attributes("FechaVencimiento").Value)

                        plazolibranza = CInt(ixVentasDetalle.Attributes("Cuota").Value)

                        saldo1 = CDbl(ixAmortizacion.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & plazolibranza & "']").Attributes("Saldo").Value)

                        ' An adjustment for this cuota adds VActual minus VAnterior to the running
                        ' spread, unless the adjustment is dated on the previous row's due date.
                        If Not ixDocumentAjustes.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & plazolibranza & "']") Is Nothing AndAlso Format(CDate(ixDocumentAjustes.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & plazolibranza & "']").Attributes("Fecha").Value), "yyyy/MM/dd") <> Format(fechaCuotaAnterior, "yyyy/MM/dd") Then
                            difcap = difcap + Decimal.Subtract(CDec(ixDocumentAjustes.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & plazolibranza & "']").Attributes("VActual").Value), CDec(ixDocumentAjustes.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & plazolibranza & "']").Attributes("VAnterior").Value))
                        End If

                        mesliq = CStr(fechacuota.Month)
                        anioliq = CStr(fechacuota.Year)
                        dialiq = CStr(fechacuota.Day)

                        ' Example: difint 1,000,000 and balance 950,000 give difcap 50,000. A row
                        ' with CapitalAlVencimiento 40,000 and balance 912,000 gives difint
                        ' 960,000 and a new difcap of 48,000, so diferencia is 2,000.
                        difint = difint - CDbl(ixVentasDetalle.Attributes("CapitalAlVencimiento").Value)
                        valormoranoasap = difcap
                        difcap = difint - saldo1
                        diferencia = valormoranoasap - difcap

                        ' Math.Round with zero decimals rounds midpoints to the nearest even whole
                        ' number, so 2.5 becomes 2.
                        diferencia = Math.Round(diferencia, 0)

                        tdocTemp = ""

                        ' Names carry only month and year, such as V_MAR-2014. Two rows due in the
                        ' same month would repeat an attribute name, and LoadXml at the end would
                        ' then reject the whole Row.
                        Select Case mesliq
                            Case "1"
                                tdocTemp = tdocTemp & "V_ENE-" & anioliq & " "
                            Case "2"
                                tdocTemp = tdocTemp & "V_FEB-" & anioliq & " "
                            Case "3"
                                tdocTemp = tdocTemp & "V_MAR-" & anioliq & " "
                            Case "4"
                                tdocTemp = tdocTemp & "V_ABR-" & anioliq & " "
                            Case "5"
                                tdocTemp = tdocTemp & "V_MAY-" & anioliq & " "
                            Case "6"
                                tdocTemp = tdocTemp & "V_JUN-" & anioliq & " "
                            Case "7"
                                tdocTemp = tdocTemp & "V_JUL-" & anioliq & " "
                            Case "8"
                                tdocTemp = tdocTemp & "V_AGO-" & anioliq & " "
                            Case "9"
                                tdocTemp = tdocTemp & "V_SEP-" & anioliq & " "
                            Case "10"
                                tdocTemp = tdocTemp & "V_OCT-" & anioliq & " "
                            Case "11"
                                tdocTemp = tdocTemp & "V_NOV-" & anioliq & " "
                            Case "12"
                                tdocTemp = tdocTemp & "V_DIC-" & anioliq & " "
                        End Select

                        coleccionFR = coleccionFR & " " & tdocTemp & "='"
                        coleccionFR = coleccionFR & CStr(diferencia) & "' "

                    Next

                    CapitalCliente = 0
                    interesTir = 0
                    interesCliente = 0

                    If trasladoacarteraj Then

                        ' This request is dated at the last due date reached, while the one below
                        ' uses the liquidation date; both ask getDistribucionValorAlDia for the
                        ' same account, project, rate and sold-instalment count.
                        vartraerinfoamort = "<RESPUESTA>"
                        vartraerinfoamort = vartraerinfoamort & "<FECHA>" & fechaUltimoMora & "</FECHA>"
                        vartraerinfoamort = vartraerinfoamort & "<CUENTAORDEN>" & Cuenta_Orden & "</CUENTAORDEN>"
                        vartraerinfoamort = vartraerinfoamort & "<PROYECTO>" & proyectoTF & "</PROYECTO>"
                        vartraerinfoamort = vartraerinfoamort & "<TASA>" & TasaVenta & "</TASA>"
                        vartraerinfoamort = vartraerinfoamort & "<CUOTAS>" & ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value & "</CUOTAS>"
                        vartraerinfoamort = vartraerinfoamort & "</RESPUESTA>"

                        ixFlujo.LoadXml(vartraerinfoamort)
                        ixRespVP = XmPr.getDistribucionValorAlDia(ixFlujo)

                        Aldiacapital = CDec(ixRespVP.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText)
                        CapitalCliente = CDec(ixRespVP.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText)
                        interesCliente = CDec(ixRespVP.SelectSingleNode("RESPUESTA/INTERES").InnerText)
                        interesTir = CDec(ixRespVP.SelectSingleNode("RESPUESTA/VALORDIA").InnerText)
                    End If
                    ' The client figures are zeroed here, so the values written below come only
                    ' from the liquidation-date call or stay 0.
                    CapitalCliente = 0
                    interesTir = 0
                    interesCliente = 0

                    ' Set when a cancellation or repurchase date was found; the distribution at
                    ' the liquidation date gives the returned spread, client capital, interest and
                    ' funder value.
                    If nocuotpagfondeador Then
                        ixRespVP = New XmlDocument
                        ixFlujo = New XmlDocument

                        vartraerinfoamort = "<RESPUESTA>"
                        vartraerinfoamort = vartraerinfoamort & "<FECHA>" & fechaLiquidacionFR & "</FECHA>"
                        vartraerinfoamort = vartraerinfoamort & "<CUENTAORDEN>" & Cuenta_Orden & "</CUENTAORDEN>"
                        vartraerinfoamort = vartraerinfoamort & "<PROYECTO>" & proyectoTF & "</PROYECTO>"
                        vartraerinfoamort = vartraerinfoamort & "<TASA>" & TasaVenta & "</TASA>"
                        vartraerinfoamort = vartraerinfoamort & "<CUOTAS>" & ixTotalesVenta.Attributes("NFLUJOSVENDIDOS").Value & "</CUOTAS>"
                        vartraerinfoamort = vartraerinfoamort & "</RESPUESTA>"

                        ixFlujo.LoadXml(vartraerinfoamort)
                        ixRespVP = XmPr.getDistribucionValorAlDia(ixFlujo)

                        Aldiainteres = CDec(ixRespVP.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText)
                        CapitalCliente = CDec(ixRespVP.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText)
                        interesCliente = CDec(ixRespVP.SelectSingleNode("RESPUESTA/INTERES").InnerText)
                        interesTir = CDec(ixRespVP.SelectSingleNode("RESPUESTA/VALORDIA").InnerText)
                    End If
                    ' These four attributes must already exist on the node, because assigning
                    ' Value to a missing attribute throws and skips the loan.
                    If Not bandera Then
                        ixTotalesVenta.Attributes("CAPITAL_CLIENTE").Value = CapitalCliente
                        ixTotalesVenta.Attributes("INTERES_CLIENTE").Value = interesCliente
                        ixTotalesVenta.Attributes("VFONDEADOR_CLIENTE").Value = interesTir
                        ixTotalesVenta.Attributes("SREADDEV_CLIENTE").Value = Aldiainteres
                    End If


                    ' Working attributes are stripped so the serialized row carries only the
                    ' report columns.
                    If Not ixTotalesVenta.Attributes.GetNamedItem("VALORFLUJOS") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("VALORFLUJOS")
                    End If

                    If Not ixTotalesVenta.Attributes.GetNamedItem("VALORNEGOCIACION") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("VALORNEGOCIACION")
                    End If

                    If Not ixTotalesVenta.Attributes.GetNamedItem("IDPRESTAMO") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("IDPRESTAMO")
                    End If
                    If Not ixTotalesVenta.Attributes.GetNamedItem("NDOCFONDEADOR") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("NDOCFONDEADOR")
                    End If
                    If Not ixTotalesVenta.Attributes.GetNamedItem("PUNTOS") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("PUNTOS")
                    End If

                    If Not ixTotalesVenta.Attributes.GetNamedItem("FECHAULTIMOAJUSTE") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("FECHAULTIMOAJUSTE")
                    End If
                    If Not ixTotalesVenta.Attributes.GetNamedItem("TASAULTIMOAJUSTE") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("TASAULTIMOAJUSTE")
                    End If

                    If Not ixTotalesVenta.Attributes.GetNamedItem("FECHACANCELACION") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("FECHACANCELACION")
                    End If

                    If Not ixTotalesVenta.Attributes.GetNamedItem("VALORCOMPRA") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("VALORCOMPRA")
                    End If
                    If Not ixTotalesVenta.Attributes.GetNamedItem("TIPOTASA") Is Nothing Then
                        ixTotalesVenta.Attributes.RemoveNamedItem("TIPOTASA")
                    End If
                    ' NOCUOTPAGFON must already exist on the node; the computed paid count is
                    ' moved into it and the temporary attribute is dropped.
                    If Not ixTotalesVenta.Attributes.GetNamedItem("CUOTASPAGADAS") Is Nothing Then
                        ixTotalesVenta.Attributes("NOCUOTPAGFON").Value = ixTotalesVenta.Attributes("CUOTASPAGADAS").Value
                        ixTotalesVenta.Attributes.RemoveNamedItem("CUOTASPAGADAS")
                    End If

                    ' Replacing "/>" turns the self-closing VentaXFondo element into an open tag,
                    ' so the computed attributes can be appended and the element closed again.
                    ' This relies on the node having no child elements.
                    coleccionFR = ixTotalesVenta.OuterXml.Replace("/>", " ") & " " & coleccionFR
                    ' nalinea starts as Nothing and concatenates as an empty string; it is cleared
                    ' after use.
                    coleccionFR = coleccionFR & nalinea & " />"
                    sTemp = sTemp + coleccionFR
                    nalinea = String.Empty
                    Aldiacapital = 0


                Else
                    ' This " />" is appended straight to the accumulated text, with no element of
                    ' its own.
                    sTemp = sTemp & " />"
                End If


                ' Only loans that finish without an exception are counted. Example: 3 of 40 funds
                ' gives limite 7.5.
                contador = contador + 1
                limite = (contador * 100) / Cantidad_Fondos

                ' Progress is pushed on every tenth completed loan, plus once after each error and
                ' once at 100 after the loop.
                If (contador Mod 10 = 0) Then
                    oProc.Avance = limite
                    Me.updateProceso(oProc)
                End If
                Trace.we7Trace.GetInstance.escribir(1, "Termino libraza" & IdPrestamoFDO, "OK")
            Catch ex As Exception
                ' A failing loan is logged and skipped. Its text is added to sTemp only at the end
                ' of its successful path, so no partial row reaches the output.
                Trace.we7Trace.GetInstance.escribir(1, "Termino libraza Error " & IdPrestamoFDO & " " & ex.Message, "SALIO")
                Me.updateProceso(oProc)
            End Try

        Next
        ' A VentaXFondo element with an empty VENTA is always appended as the last child of Row,
        ' even when no loans were processed.
        sTemp = sTemp & "<VentaXFondo VENTA='' />"
        sTemp = sTemp & "</Row>"

        oProc.Avance = 100
        Me.updateProceso(oProc)

        ixRtaGlobal = New XmlDocument
        ' The accumulated text must form one well-formed Row element; any malformed row makes
        ' LoadXml throw out of the method before the file is written.
        ixRtaGlobal.LoadXml(sTemp)

        Dim xmlculture As String = System.Configuration.ConfigurationManager.AppSettings("URLBase").ToString()
        ' The file name has ".xml" appended to sNombre, and a relative sNombre is resolved against
        ' the process's current directory.
        ixRtaGlobal.Save(sNombre & ".xml")
        ' PATH carries the file name followed by a space inside the element text, while LISTA has
        ' the bare name.
        ixDocRes_Conso.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombre & ".xml</LISTA><PATH>" & sNombre & ".xml </PATH></RESPUESTA>")
        Trace.we7Trace.GetInstance.escribir(1, "Termino Consolidado", "Salio")
        Return ixDocRes_Conso
    End Function


End Class
