' Builds a consolidated report of loans sold to funds and writes it as an XML file on disk,
' returning a small XML document that carries the file path. Filter values are read from the
' incoming totals document, the sales list comes from DevolucionesTotal, and each sale node is
' enriched through the loan, rate, amortization and value-at-date services, then written as one
' `VentaXFondo` line under a `<Row>` root. While rows are written, a header element with the same
' attribute names and empty values is built from the first loan that succeeds. After the loop, one
' `V_` column per calendar month is added to the header, spanning the earliest to the latest month
' seen across all loans. The header is then prepended to the file. Progress is pushed through
' updateProceso every tenth loan, on a loan failure, and at 100 when the file is closed.
Imports System.Xml

Imports PrisaDex
Imports ElraZo.aoStorage

Partial Public Class FRNKatios

#Region "Reportes"


#Region "Reportes Inversionistas"

    ''' <summary>
    ''' Reads TDOC, NDOC and FECHA from ixTotales, plus CTIVO when tipo is LIBRANZA and FECHAF when
    ''' tipo is FECHA, compared case-insensitively. The optional EXT flag switches on the extended
    ''' columns. idProceso identifies the progress record that is updated while the loans are
    ''' processed.
    ''' </summary>
    Public Function getDevolucionesFVenta(ByVal Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode,
    ByVal sNombre As String, tipo As String, idProceso As String) As XmlDocument

        Dim fecCancelacionCliente As DateTime
        Dim fecIni As Date
        ' top is the cut-off date from FECHA and drives the `T_` valuation and the pending-spread
        ' total. tope is only filled from FECHAF when tipo is FECHA.
        Dim top As Date, tope As Date
        Dim fechafin As Date
        Dim fec1 As Date
        Dim fecha As Date
        Dim sTempFecha As Date

        Dim TDoc, NDoc, stasas As String
        Dim lExtend As Boolean

        Dim fondeador As String
        Dim codigoprestamo As String
        Dim ProyectoActual, cuentOrden, lrtf As String
        Dim linea, stm As String
        Dim sMesN, sFecha, sDia As String
        Dim RawTableDesV As String
        Dim PresMs As PRSTSM
        Dim tasaFOND As Decimal
        Dim myvcuotas As Integer
        Dim pagadas1 As Integer
        Dim uVentasTOT As Integer
        Dim SpreadD, SpreadDCliente As Decimal
        Dim CapFondo As Decimal
        Dim Valor_Negociacion As Decimal
        Dim DevolucionPresEstTotal As Decimal
        Dim atributoCreado As Double
        ' DevolucionPresEst holds the spread still pending for the current loan and shrinks cuota
        ' by cuota. decAuxA keeps its previous value so the monthly drop can be taken as the
        ' difference.
        Dim DevolucionPresEst, decAuxA, CapitalDev As Double
        Dim attrib As XmlAttribute
        ' banderaDesV and bandVcero are reset per loan in the extended branch.
        Dim banderaDesV, bandVcero As Boolean

        TDoc = ""
        NDoc = ""
        stasas = ""
        SpreadD = 0
        SpreadDCliente = 0

        ' When TDOC is absent, TDoc, NDoc and stasas stay empty, top and tope keep the Date
        ' default value, and lExtend stays False.
        If Not ixTotales.SelectSingleNode("/RESPUESTA/TDOC") Is Nothing Then
            TDoc = ixTotales.SelectSingleNode("/RESPUESTA/TDOC").InnerText
            NDoc = ixTotales.SelectSingleNode("/RESPUESTA/NDOC").InnerText
            ' The text is converted to Date implicitly here, with the culture in effect before the
            ' culture() call further down.
            top = ixTotales.SelectSingleNode("/RESPUESTA/FECHA").InnerText



            If tipo.ToUpper = "LIBRANZA" Then

                stasas = ixTotales.SelectSingleNode("/RESPUESTA/CTIVO").InnerText

            ElseIf tipo.ToUpper = "FECHA" Then

                tope = ixTotales.SelectSingleNode("/RESPUESTA/FECHAF").InnerText
            End If
            ' EXT is optional. When present, its text goes through CBool, so a value CBool cannot
            ' convert throws before any file is created.
            If (Not ixTotales.SelectSingleNode("/RESPUESTA/EXT") Is Nothing AndAlso CBool(ixTotales.SelectSingleNode("/RESPUESTA/EXT").InnerText)) Then
                lExtend = True

            Else
                lExtend = False

            End If
        End If

        '----------------------TRAE INFORMACIÓN DETALLADA DE VENTAS--------------------------------
        Dim rutaTabla As String = aoStorage.PathBase & "\Docs\PlantillaDC\"

        ' The timestamp plus a GUID gives each call its own file name under PlantillaDC. The
        ' delete only matters if that exact path already exists.
        Dim miTabla As String = rutaTabla & "Archivo1-" & Format(Now, "yyyyMMddHHmmss") & "-" & System.Guid.NewGuid().ToString("N") & ".xml"
        If System.IO.File.Exists(miTabla) Then
            System.IO.File.Delete(miTabla)
        End If
        ' AppendText creates the file. The Finally at the end closes the writer if an exception
        ' leaves the function before the normal close.
        Dim file As System.IO.StreamWriter = System.IO.File.AppendText(miTabla)
        Try
        ' npe is the progress record. Its Avance field is set to a percentage and pushed through
        ' updateProceso.
        Dim npe As New ProcesosEA

        npe.IdKatios = gsIdKatios
        npe.IdProceso = idProceso
        npe.Estado = "PROCESO"

        Dim ixDev2 As New XmlDocument
        Dim sAUX As String = ""
        Dim ixFans As New XmlDocument

        Trace.we7Trace.GetInstance.escribir(1, "Empezo Consolidado", "Entro")
        ' DevolucionesTotal takes the document filters and both dates (tope before top) and
        ' returns the `RESPUESTA/VentaXFondo` list that drives the whole loop.
        ixFans = DevolucionesTotal(TDoc, NDoc, "TOTAL", stasas, tope, top)
        culture()
        Trace.we7Trace.GetInstance.escribir(1, "Informacion bajada Consolidado", "Entro")

        ' The sale count is the divisor for the progress percentage. With zero sales the loop body
        ' never runs, so the division is not reached.
        uVentasTOT = ixFans.SelectNodes("RESPUESTA/VentaXFondo").Count
        ' Opens the root element of the file. Each loan adds one line under it, and the closing
        ' tag is written after the loop.
        Dim RawTable As String = "<Row>"
        file.WriteLine(RawTable)

        Dim ixParam As New XmlDocument
        Dim sParametros As String = "<PARAMETROS><ATRIBUTO ID='FPG'>" & Now.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO></PARAMETROS>"
        Dim xmlLibranza As New XmlDocument
        Dim ixVencobl As New XmlDocument
        Dim contPrestamos As Decimal = 0
        Dim dCent As Decimal = 0
        Dim banderaDes As Boolean = False
        Dim bFcanceled2 As Boolean = False
        Dim ajusteini1 As New XmlDocument
        Dim ixVFon As New XmlDocument
        Dim ixVentasDetalle As New XmlDocument
        Dim CapitalCliente As Decimal = 0
        Dim VPresenteFC As Decimal = 0
        Dim Interes As Decimal = 0
        Dim DX As New XmlDocument
        Dim DXX As New XmlDocument
        Dim vDocNewTit As New XmlDocument
        Dim vDocTit As New XmlDocument
        Dim RawTableTit As String = ""
        Dim RawTableTit2 As String = ""
        Dim bandVC As Boolean = False

        '*****Punteros para controlar la creación de n columnas para cada tipo de devolucion********************
        Dim myAnoHS As Integer = -1
        ' myAnoHS/myMesHS end up holding the earliest year and month of any `V_` column across all
        ' loans, and myAnoHP/myMesHP the latest. -1 means no month has been seen yet.
        Dim myMesHS As Integer = -1
        Dim myAnoHP As Integer = -1
        Dim myMesHP As Integer = -1

        ' A failure on one loan is logged, its partial row is dropped, and progress is pushed.
        For Each Nodo As XmlNode In ixFans.SelectNodes("RESPUESTA/VentaXFondo")

            'INICIA EL CICLO DE LA OPERACION SELECCIONADA'
            Try
                ' Gives the log messages a value if the loan fails before IDPRESTAMO is read.
                codigoprestamo = "vacio"
                RawTableDesV = String.Empty

                If Not Nodo.Attributes("IDPRESTAMO").Value Is Nothing Then

                    RawTable = String.Empty

                    ixVFon = New XmlDocument

                    ' The project is read before PROYECTOTF is removed from the node, so it is
                    ' kept for the service calls but does not become a report column.
                    ProyectoActual = Nodo.Attributes("PROYECTOTF").Value
                    codigoprestamo = Nodo.Attributes("IDPRESTAMO").Value

                    'Generar XMl del prestamo
                    ixVFon = New XmlDocument
                    ixVFon = get_VentaPrestamo(codigoprestamo, ProyectoActual)

                    cuentOrden = ixVFon.SelectSingleNode("RESPUESTA/VXF").Attributes("CuentaOrden").Value

                    ' Asks for the rate of the last adjustment as of top, using the loan's order
                    ' account and the fund document type and number from its VXF data.
                    lrtf = getDTFTasaUltimoAjuste(top, Nodo.Attributes("IDPRESTAMO").Value, cuentOrden, ixVFon.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, ixVFon.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)

                    '************************************************ TASA DE VENTA ******************************************

                    Nodo.Attributes.Remove(Nodo.Attributes("PROYECTOTF"))

                    ' When no numeric last-adjustment rate comes back, the sale rate TASAVENTA is
                    ' used. The CDec result is stored back into the String lrtf. If TASAVENTA
                    ' itself is not numeric, CDec throws and the loan goes to the Catch.
                    If Not IsNumeric(lrtf) Then
                        lrtf = CDec(Nodo.Attributes("TASAVENTA").Value)
                    End If

                    If IsNumeric(lrtf) Then

                        tasaFOND = CDec(lrtf)
                        ' TASAULTIMOAJUSTE is overwritten with the rate actually used, so the
                        ' report column shows the rate behind the valuation.
                        Nodo.Attributes("TASAULTIMOAJUSTE").Value = lrtf

                        ' Keeps only the segment after the first hyphen. "A-123" becomes "123",
                        ' and "A-B-C" becomes "B".
                        If Nodo.Attributes("VENTA").Value.Contains("-") Then
                            Nodo.Attributes("VENTA").Value = Nodo.Attributes("VENTA").Value.Split("-"c)(1)
                        End If

                        fondeador = Nodo.Attributes("FONDEADOR").Value

                        ' Loads the loan XML and builds a PRSTSM calculator over it for the
                        ' current project. Every amortization, period and valuation call below
                        ' goes through PresMs.
                        xmlLibranza = get_OPrestamoXML(codigoprestamo, URLBase, "1", False,
                                                       "",
                                                       True)
                        PresMs = New PRSTSM(Idkatios,
                                            TDocUsuarioActual, gsUsuarioActual, URLBase, xmlLibranza.OuterXml,
                                            False, True, "", "",
                                            "", Nothing, True, ProyectoActual)

                        ' The initial amortization table holds `Cuota` elements keyed by NoCuota,
                        ' each with a Saldo. It is also reused for every CapitalDev lookup in the
                        ' extended branch.
                        ajusteini1 = PresMs.getAmortizacionInicial()
                        pagadas1 = 0

                        ' CapFondo is the capital sold to the fund. When every installment was
                        ' sold it is the whole disbursed amount. Otherwise it is the balance left
                        ' after the unsold ones: with a term of 36 and 24 flows sold, it is the
                        ' Saldo after cuota 12.
                        If PresMs.Plazo = Nodo.Attributes("NFLUJOSVENDIDOS").Value Then
                            CapFondo = Nodo.Attributes("VALORDESEMBOLSADO").Value
                        Else

                            ' This uses PLAZOORIGINACION from the sale node, not PresMs.Plazo used
                            ' in the test above.
                            myvcuotas = Nodo.Attributes("PLAZOORIGINACION").Value - Nodo.Attributes("NFLUJOSVENDIDOS").Value

                            If myvcuotas = 0 Then
                                CapFondo = Nodo.Attributes("VALORDESEMBOLSADO").Value
                            Else
                                ' If the table has no cuota with that number, the lookup yields
                                ' Nothing and the loan falls into the Catch.
                                CapFondo = CDbl(ajusteini1.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & myvcuotas & "']").Attributes("Saldo").Value)
                            End If
                        End If
                        'Venta sin Spread
                        If Trim(fondeador) = "PA FC ONEST" Then
                            ' For this one fondeador the spread is forced to zero. Its monthly
                            ' `V_` values are also zeroed further down.
                            Nodo.Attributes("SPREAD").Value = 0
                        Else
                            ' The spread is the negotiated value minus the capital sold, so 10,500
                            ' negotiated over 10,000 of capital gives 500.
                            Nodo.Attributes("SPREAD").Value = Nodo.Attributes("VALORNEGOCIACION").Value - CDec(CapFondo)
                        End If
                        '*****************FIN*****************************************
                        If Not Nodo.Attributes("FECHACANCELACION") Is Nothing AndAlso IsDate(Nodo.Attributes("FECHACANCELACION").Value) Then
                            ' A valid FECHACANCELACION marks the sale as cancelled. fechafin is
                            ' then used both for the period count and for the COMPRA valuation.
                            banderaDes = True
                            fechafin = CDate(Nodo.Attributes("FECHACANCELACION").Value)
                        Else
                            banderaDes = False
                        End If

                        If banderaDes Then
                            ' For a cancelled sale, getPeriodos counts periods from one month
                            ' before the first fund payment up to the cancellation date, and is
                            ' handed pagadas1 after it was reset to 0. Otherwise the count comes
                            ' from the calculator's paid-installment total.
                            PresMs.getPeriodos(CDate(Nodo.Attributes("FECHAPRIMERPAGOFONDEADOR").Value).AddMonths(-1), fechafin,
                                               pagadas1)
                        Else
                            pagadas1 = PresMs.PRSTMSSALDOS.CPagadasF
                        End If
                        ' Clamps the paid count to the range 0 to NFLUJOSVENDIDOS, so 30 paid over
                        ' 24 sold gives 24.
                        If pagadas1 > Nodo.Attributes("NFLUJOSVENDIDOS").Value Then
                            pagadas1 = Nodo.Attributes("NFLUJOSVENDIDOS").Value
                        End If
                        If pagadas1 < 0 Then
                            pagadas1 = 0
                        End If
                        ' Attributes appended to the node become report columns, because the row
                        ' is built from the node's OuterXml and the header from its attribute
                        ' list.
                        attrib = ixFans.CreateAttribute("CUOTASPAGADAS")
                        attrib.Value = pagadas1
                        Nodo.Attributes.Append(attrib)
                        'Venta detallada 
                        ixVentasDetalle = New XmlDocument
                        ixVentasDetalle = get_VentaDetallexIdPrestamo(codigoprestamo, ProyectoActual, "")


                        If Not Nodo.Attributes("NFLUJOSVENDIDOS") Is Nothing AndAlso Not Nodo.Attributes("FECHAPRIMERPAGOFONDEADOR") Is Nothing Then
                            ' FFinal is the date of the last sold flow: the first fund payment
                            ' plus NFLUJOSVENDIDOS − 1 months. A first payment in March with 12
                            ' flows gives February of the next year.
                            attrib = ixFans.CreateAttribute("FFinal")
                            attrib.Value = DateAdd(DateInterval.Month, CDec(Nodo.Attributes("NFLUJOSVENDIDOS").Value) - 1,
                                                   CDate(Nodo.Attributes("FECHAPRIMERPAGOFONDEADOR").Value))
                            Nodo.Attributes.Append(attrib)
                        End If

                        'fechacancelacion
                        If Not Nodo.Attributes("FECHA_CANCELACION_CLIENTE") Is Nothing AndAlso IsDate(Nodo.Attributes("FECHA_CANCELACION_CLIENTE").Value) Then
                            ' A valid client cancellation date drives the CLIENTE valuation in the
                            ' extended branch.
                            bFcanceled2 = True
                            fecCancelacionCliente = Nodo.Attributes("FECHA_CANCELACION_CLIENTE").Value
                        Else
                            bFcanceled2 = False
                        End If

                        '---------------Ajustes VC----------------'
                        ixVencobl = New XmlDocument
                        ' The sale adjustments hold one `AjusteVenta` per cuota with Fecha,
                        ' VActual and VAnterior. They are read in the detailed cuota loop.
                        ixVencobl = Venta_getAjuste(codigoprestamo, ixVFon.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, ixVFon.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)

                        Valor_Negociacion = PresMs.valorAldia(top, tasaFOND, Nothing, ProyectoActual)

                        ' Request for getDistribucionValorAlDia at the cut-off date. The same
                        ' shape is built again for the cancellation date and for the client
                        ' cancellation date, and values are concatenated with the current
                        ' culture's formatting.
                        stm = "<RESPUESTA>"
                        stm = stm & "<FECHA>" & top & "</FECHA>"
                        stm = stm & "<CUENTAORDEN>" & cuentOrden & "</CUENTAORDEN>"
                        stm = stm & "<PROYECTO>" & ProyectoActual & "</PROYECTO>"
                        stm = stm & "<TASA>" & tasaFOND & "</TASA>"
                        stm = stm & "<CUOTAS>" & Nodo.Attributes("NFLUJOSVENDIDOS").Value & "</CUOTAS>"
                        stm = stm & "</RESPUESTA>"
                        ' DX is reused across loans, and LoadXml replaces its previous content.
                        DX.LoadXml(stm)
                        DXX = PresMs.getDistribucionValorAlDia(DX)
                        SpreadD = DXX.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText
                        CapitalCliente = DXX.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText
                        Interes = DXX.SelectSingleNode("RESPUESTA/INTERES").InnerText
                        ' The value written to the `T_` column is this VALORDIA from the
                        ' distribution, not the earlier valorAldia result.
                        Valor_Negociacion = DXX.SelectSingleNode("RESPUESTA/VALORDIA").InnerText


                        ' sFecha receives the month number and sMesN the year. The Select Case
                        ' below matches the month as a string.
                        sFecha = top.Month
                        sMesN = top.Year
                        sDia = top.Day
                        linea = "T_"

                        ' Builds the valuation column name from top. Day 5 of month 3 in year Y
                        ' gives "T_MAR-5-Y " with a trailing space, and Trim removes that space
                        ' for the suffixed columns.
                        Select Case sFecha
                            Case "1"
                                linea = linea & "ENE-" & sDia & "-" & sMesN & " "
                            Case "2"
                                linea = linea & "FEB-" & sDia & "-" & sMesN & " "
                            Case "3"
                                linea = linea & "MAR-" & sDia & "-" & sMesN & " "
                            Case "4"
                                linea = linea & "ABR-" & sDia & "-" & sMesN & " "
                            Case "5"
                                linea = linea & "MAY-" & sDia & "-" & sMesN & " "
                            Case "6"
                                linea = linea & "JUN-" & sDia & "-" & sMesN & " "
                            Case "7"
                                linea = linea & "JUL-" & sDia & "-" & sMesN & " "
                            Case "8"
                                linea = linea & "AGO-" & sDia & "-" & sMesN & " "
                            Case "9"
                                linea = linea & "SEP-" & sDia & "-" & sMesN & " "
                            Case "10"
                                linea = linea & "OCT-" & sDia & "-" & sMesN & " "
                            Case "11"
                                linea = linea & "NOV-" & sDia & "-" & sMesN & " "
                            Case "12"
                                linea = linea & "DIC-" & sDia & "-" & sMesN & " "
                        End Select
                        ' The header is only built while bandVC is False, that is, from the first
                        ' loan that reaches the end of its processing. Later rows are not compared
                        ' against it.
                        If Not bandVC Then
                            RawTableTit = RawTableTit & "<" & Nodo.Name & " "

                            ' Copies every attribute name present at this point, including
                            ' CUOTASPAGADAS and FFinal, with empty values.
                            For Each atributo As XmlAttribute In Nodo.Attributes
                                RawTableTit = RawTableTit & atributo.Name & "='' "
                            Next


                            RawTableTit = RawTableTit & linea & " ='' "
                            RawTableTit = RawTableTit & Trim(linea) & "_SREADDEV='' "
                            RawTableTit = RawTableTit & Trim(linea) & "_CAPITAL='' "
                            RawTableTit = RawTableTit & Trim(linea) & "_INTERES='' "

                        End If

                        ' Dropping "/>" leaves the element open so computed attributes can be
                        ' appended. The element is closed in either branch below.
                        RawTable = Nodo.OuterXml.Replace("/>", " ")
                        RawTable = RawTable & linea & " ='" & Valor_Negociacion & "' "
                        RawTable = RawTable & Trim(linea) & "_SREADDEV='" & SpreadD & "' "
                        RawTable = RawTable & Trim(linea) & "_CAPITAL='" & CapitalCliente & "' "
                        RawTable = RawTable & Trim(linea) & "_INTERES='" & Interes & "' "

                    End If

                    ' The extended mode adds the sold capital, one `V_` column per cuota month
                    ' with the spread released that month, the COMPRA and CLIENTE valuations, and
                    ' the spread still pending after top.
                    If lExtend Then
                        fecIni = Nodo.Attributes("FECHAVENTA").Value
                        fec1 = Nodo.Attributes("FECHAPRIMERPAGOFONDEADOR").Value

                        '---------------VENTA DETALLADO--------

                        ixVentasDetalle = New XmlDocument
                        myvcuotas = 1
                        banderaDesV = False
                        bandVcero = False
                        ixVentasDetalle = get_VentaDetallexIdPrestamo(codigoprestamo, ProyectoActual, "")

                        ' valorNegoc starts at the negotiated value and is reduced by each cuota's
                        ' capital in the loop below.
                        Dim valorNegoc As Double = Nodo.Attributes("VALORNEGOCIACION").Value

                        ' The starting pending spread is the negotiated value minus the capital
                        ' sold. When every flow was sold, that capital is the loan's initial
                        ' capital; otherwise it is the balance after the unsold cuotas.
                        If Nodo.Attributes("NFLUJOSVENDIDOS").Value = Nodo.Attributes("PLAZOORIGINACION").Value Then
                            DevolucionPresEst = valorNegoc - PresMs.CapitalInicial

                            RawTable = RawTable & "CAPITALVENDIDO='" & PresMs.CapitalInicial & "' "
                            If Not bandVC Then RawTableTit = RawTableTit & "CAPITALVENDIDO='' "

                        Else
                            myvcuotas = Nodo.Attributes("PLAZOORIGINACION").Value - Nodo.Attributes("NFLUJOSVENDIDOS").Value

                            CapitalDev = ajusteini1.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & myvcuotas & "']").Attributes("Saldo").Value
                            DevolucionPresEst = valorNegoc - CapitalDev

                            RawTable = RawTable & "CAPITALVENDIDO='" & CapitalDev & "' "
                            If Not bandVC Then RawTableTit = RawTableTit & "CAPITALVENDIDO='' "

                            'Tomar capital ultima cuota de venta detallado 
                        End If

                        ' The per-loan accumulators are reset, so the COMPRA spread stays 0 unless
                        ' the sale was cancelled.
                        SpreadD = 0
                        SpreadDCliente = 0
                        DevolucionPresEstTotal = 0
                        fecha = Date.MinValue
                        ' Each cuota releases the drop in pending spread. With 10,500 negotiated
                        ' against 10,000 of capital, 500 is pending. A cuota with 300 of capital
                        ' and a Saldo of 9,720 leaves 10,200 − 9,720 = 480 pending, so that
                        ' month's value is 20.
                        For Each nodo1 As XmlNode In ixVentasDetalle.SelectNodes("RESPUESTA/VentaDetalle")
                            ' A failing cuota is logged and skipped, and the loop moves on to the
                            ' next one.
                            Try


                                ' fechaceti keeps the due date of the previous cuota. On a loan's
                                ' first cuota it holds Date.MinValue, because fecha is reset for
                                ' every loan.
                                Dim fechaceti As Date = fecha

                                fecha = nodo1.Attributes("FechaVencimiento").Value
                                myvcuotas = nodo1.Attributes("Cuota").Value
                                ' The pending spread after this cuota is measured against the
                                ' amortization balance at the same cuota number.
                                CapitalDev = ajusteini1.SelectSingleNode("AmortizacionInicial/Cuota[@NoCuota='" & myvcuotas & "']").Attributes("Saldo").Value

                                ' A sale adjustment for this cuota is added to the pending spread
                                ' before the drop is taken, unless its date equals the previous
                                ' cuota's due date. For example, VActual 120 against VAnterior 100
                                ' adds 20 to that month's release.
                                If ixVencobl.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & myvcuotas & "']") Is Nothing OrElse
                         Format(CDate(ixVencobl.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & myvcuotas & "']").Attributes("Fecha").Value), "yyyy/MM/dd") = Format(fechaceti, "yyyy/MM/dd") Then
                                Else
                                    DevolucionPresEst = DevolucionPresEst +
                                            (CDec(ixVencobl.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & myvcuotas & "']").Attributes("VActual").Value) -
                                             CDec(ixVencobl.SelectSingleNode("RESPUESTA/AjusteVenta[@Cuota='" & myvcuotas & "']").Attributes("VAnterior").Value))
                                End If

                                sFecha = fecha.Month
                                sMesN = fecha.Year
                                sDia = fecha.Day
                                'valor al dia
                                valorNegoc = valorNegoc - nodo1.Attributes("CapitalAlVencimiento").Value
                                decAuxA = DevolucionPresEst
                                DevolucionPresEst = valorNegoc - CapitalDev

                                ' Math.Round on a Double with no mode uses banker's rounding, so
                                ' 20.5 becomes 20 and 21.5 becomes 22.
                                atributoCreado = Math.Round(decAuxA - DevolucionPresEst, 0)

                                If Trim(fondeador) = "PA FC ONEST" Then
                                    atributoCreado = 0
                                End If

                                ' `V_` columns carry only the month and year, for example "V_MAR-Y
                                ' ", and are kept in RawTableDesV until the row is closed.
                                linea = ""
                                Select Case sFecha
                                    Case "1"
                                        linea = linea & "V_ENE-" & sMesN & " "
                                    Case "2"
                                        linea = linea & "V_FEB-" & sMesN & " "
                                    Case "3"
                                        linea = linea & "V_MAR-" & sMesN & " "
                                    Case "4"
                                        linea = linea & "V_ABR-" & sMesN & " "
                                    Case "5"
                                        linea = linea & "V_MAY-" & sMesN & " "
                                    Case "6"
                                        linea = linea & "V_JUN-" & sMesN & " "
                                    Case "7"
                                        linea = linea & "V_JUL-" & sMesN & " "
                                    Case "8"
                                        linea = linea & "V_AGO-" & sMesN & " "
                                    Case "9"
                                        linea = linea & "V_SEP-" & sMesN & " "
                                    Case "10"
                                        linea = linea & "V_OCT-" & sMesN & " "
                                    Case "11"
                                        linea = linea & "V_NOV-" & sMesN & " "
                                    Case "12"
                                        linea = linea & "V_DIC-" & sMesN & " "
                                End Select

                                RawTableDesV = RawTableDesV & " " & linea & "='"
                                RawTableDesV = RawTableDesV & atributoCreado & "' "

                                ' The first month seen seeds both the earliest and the latest
                                ' pointers, and the string month and year are converted
                                ' implicitly.
                                If myMesHS = -1 Then
                                    myMesHS = sFecha
                                End If
                                If myMesHP = -1 Then
                                    myMesHP = sFecha
                                End If

                                If myAnoHS = -1 Then
                                    myAnoHS = sMesN
                                End If
                                If myAnoHP = -1 Then
                                    myAnoHP = sMesN
                                End If


                                ' Each month is normalized to its first day so that only the year
                                ' and month decide the comparison. CDate parses the text with the
                                ' current culture.
                                sTempFecha = CDate(sMesN & "/" & sFecha & "/01")
                                If sTempFecha < CDate(myAnoHS & "/" & myMesHS & "/" & "01") Then
                                    myAnoHS = sTempFecha.Year
                                    myMesHS = sTempFecha.Month
                                End If

                                If sTempFecha > CDate(myAnoHP & "/" & myMesHP & "/" & "01") Then
                                    myAnoHP = sTempFecha.Year
                                    myMesHP = sTempFecha.Month

                                End If
                                ' Only cuotas due after the cut-off date add to
                                ' SPREADPENDIENTEXCAUSAR, the spread not yet released as of top.
                                If top < fecha Then
                                    DevolucionPresEstTotal = DevolucionPresEstTotal + atributoCreado
                                End If

                            Catch ex As Exception
                                Trace.we7Trace.GetInstance.escribir(1, "Cuota Error " & codigoprestamo & " " & ex.Message, "SALIO")
                            End Try
                        Next

                        ' Zeroing here makes the COMPRA columns 0 for sales without a cancellation
                        ' date.
                        CapitalCliente = 0
                        VPresenteFC = 0
                        Interes = 0
                        '---------------------------Valor al dia Cancelacion voluntaria-------------------------------'

                        '(obtener etiqueta para titulo)
                        If banderaDes = True Then


                            ' Values the loan at the fund cancellation date to fill the COMPRA
                            ' columns.
                            stm = "<RESPUESTA>"
                            stm = stm & "<FECHA>" & fechafin & "</FECHA>"
                            stm = stm & "<CUENTAORDEN>" & cuentOrden & "</CUENTAORDEN>"
                            stm = stm & "<PROYECTO>" & ProyectoActual & "</PROYECTO>"
                            stm = stm & "<TASA>" & tasaFOND & "</TASA>"
                            stm = stm & "<CUOTAS>" & Nodo.Attributes("NFLUJOSVENDIDOS").Value & "</CUOTAS>"
                            stm = stm & "</RESPUESTA>"
                            DX.LoadXml(stm)
                            DXX = PresMs.getDistribucionValorAlDia(DX)
                            SpreadD = DXX.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText
                            CapitalCliente = DXX.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText

                            Interes = DXX.SelectSingleNode("RESPUESTA/INTERES").InnerText
                            VPresenteFC = DXX.SelectSingleNode("RESPUESTA/VALORDIA").InnerText

                        End If


                        ' The COMPRA and CLIENTE columns are written for every loan in extended
                        ' mode, cancelled or not.
                        RawTable = RawTable & "SREADDEV_COMPRA='" & SpreadD & "' "
                        RawTable = RawTable & "CAPITAL_COMPRA='" & CapitalCliente & "' "
                        RawTable = RawTable & "INTERES_COMPRA='" & Interes & "' "
                        RawTable = RawTable & "VFONDEADOR_COMPRA='" & VPresenteFC & "' "

                        ' These header names go into RawTableTit2, which is appended after the
                        ' month columns. The header's attribute order therefore differs from the
                        ' rows', but the names match.
                        If Not bandVC Then
                            RawTableTit2 = RawTableTit2 & "SREADDEV_COMPRA='' "
                            RawTableTit2 = RawTableTit2 & "CAPITAL_COMPRA='' "
                            RawTableTit2 = RawTableTit2 & "INTERES_COMPRA='' "
                            RawTableTit2 = RawTableTit2 & "VFONDEADOR_COMPRA='' "
                        End If


                        CapitalCliente = 0
                        VPresenteFC = 0
                        Interes = 0
                        '---------------------------Valor al dia Cancelacion involuntaria'
                        '(obtener etiqueta para titulo)
                        If bFcanceled2 = True Then
                            stm = "<RESPUESTA>"
                            stm = stm & "<FECHA>" & fecCancelacionCliente & "</FECHA>"
                            stm = stm & "<CUENTAORDEN>" & cuentOrden & "</CUENTAORDEN>"
                            stm = stm & "<PROYECTO>" & ProyectoActual & "</PROYECTO>"
                            stm = stm & "<TASA>" & tasaFOND & "</TASA>"
                            stm = stm & "<CUOTAS>" & Nodo.Attributes("NFLUJOSVENDIDOS").Value & "</CUOTAS>"
                            stm = stm & "</RESPUESTA>"
                            DX.LoadXml(stm)
                            DXX = PresMs.getDistribucionValorAlDia(DX)
                            SpreadDCliente = DXX.SelectSingleNode("RESPUESTA/DEVSPREAD").InnerText

                            CapitalCliente = DXX.SelectSingleNode("RESPUESTA/CAPITALCLIENTE").InnerText

                            Interes = DXX.SelectSingleNode("RESPUESTA/INTERES").InnerText

                            VPresenteFC = DXX.SelectSingleNode("RESPUESTA/VALORDIA").InnerText

                        End If
                        RawTable = RawTable & "SREADDEV_CLIENTE='" & SpreadDCliente & "' "
                        RawTable = RawTable & "CAPITAL_CLIENTE='" & CapitalCliente & "' "

                        RawTable = RawTable & "INTERES_CLIENTE='" & Interes & "' "
                        RawTable = RawTable & "VFONDEADOR_CLIENTE='" & VPresenteFC & "' "
                        RawTable = RawTable & "SPREADPENDIENTEXCAUSAR='" & DevolucionPresEstTotal & "' "
                        If Not bandVC Then
                            RawTableTit2 = RawTableTit2 & "SREADDEV_CLIENTE='' "
                            RawTableTit2 = RawTableTit2 & "CAPITAL_CLIENTE='' "
                            RawTableTit2 = RawTableTit2 & "INTERES_CLIENTE='' "
                            RawTableTit2 = RawTableTit2 & "VFONDEADOR_CLIENTE='' "
                            RawTableTit2 = RawTableTit2 & "SPREADPENDIENTEXCAUSAR='' "
                        End If
                        ' Closes the row, with the monthly `V_` attributes placed last.
                        RawTable = RawTable & RawTableDesV & " />"

                        RawTableDesV = String.Empty

                        SpreadD = 0
                    Else

                        ' Without extended mode the row ends right after the `T_` columns.
                        RawTable = RawTable & " />"
                    End If
                    ' From here on the header is frozen, even if later loans fail.
                    bandVC = True
                    contPrestamos = contPrestamos + 1
                    ' Percentage of loans processed: 25 of 200 gives 12.5. It is only pushed on
                    ' every tenth loan.
                    dCent = contPrestamos * 100 / uVentasTOT
                    If contPrestamos Mod 10 = 0 Then
                        npe.Avance = dCent
                        updateProceso(npe)
                    End If

                    Trace.we7Trace.GetInstance.escribir(1, "Termino libraza" & codigoprestamo, "OK")
                End If

            Catch ex As Exception
                ' If no loan has finished yet, the partial header is discarded too, so the next
                ' loan builds it from scratch.
                Trace.we7Trace.GetInstance.escribir(1, "Termino libraza Error " & codigoprestamo & " " & ex.Message, "SALIO")
                RawTable = String.Empty
                If Not bandVC Then
                    RawTableTit = String.Empty
                    RawTableTit2 = String.Empty
                End If
                updateProceso(npe)
            End Try

            ' Writes one line per sale node. The line is empty when the loan failed or had no
            ' IDPRESTAMO value to process.
            file.WriteLine(RawTable)
            RawTable = String.Empty
        Next

        ' Writes a final empty-valued VentaXFondo element and closes the root.
        RawTable = "<VentaXFondo VENTA='' />"
        RawTable = RawTable & "</Row>"
        file.WriteLine(RawTable)
        ' file is set to Nothing so the Finally block does not close it a second time.
        file.Close()
        file = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Marks the process as complete once the data rows are on disk, before the header is
        ' added.
        npe.Avance = 100
        updateProceso(npe)

        RawTableTit = RawTableTit & " "

        ' Walks every calendar month from the earliest to the latest seen and adds an empty `V_`
        ' header column for each, including months no loan used. Earliest November Y and latest
        ' February Y+1 give NOV-Y, DIC-Y, ENE-(Y+1) and FEB-(Y+1). When no month was seen, all
        ' pointers are -1, the stop test matches at once, and no column is added.
        Dim mIT As Integer = myMesHS

        For aIT As Integer = myAnoHS To myAnoHP
            While mIT <= 12

                Select Case mIT
                    Case 1
                        RawTableTit = RawTableTit & "V_ENE-" & aIT & "='' "
                    Case 2
                        RawTableTit = RawTableTit & "V_FEB-" & aIT & "='' "
                    Case 3
                        RawTableTit = RawTableTit & "V_MAR-" & aIT & "='' "
                    Case 4
                        RawTableTit = RawTableTit & "V_ABR-" & aIT & "='' "
                    Case 5
                        RawTableTit = RawTableTit & "V_MAY-" & aIT & "='' "
                    Case 6
                        RawTableTit = RawTableTit & "V_JUN-" & aIT & "='' "
                    Case 7
                        RawTableTit = RawTableTit & "V_JUL-" & aIT & "='' "
                    Case 8
                        RawTableTit = RawTableTit & "V_AGO-" & aIT & "='' "
                    Case 9
                        RawTableTit = RawTableTit & "V_SEP-" & aIT & "='' "
                    Case 10
                        RawTableTit = RawTableTit & "V_OCT-" & aIT & "='' "
                    Case 11
                        RawTableTit = RawTableTit & "V_NOV-" & aIT & "='' "
                    Case 12
                        RawTableTit = RawTableTit & "V_DIC-" & aIT & "='' "
                End Select

                ' Stops exactly at the latest month. The same test after the While leaves the For.
                If aIT = myAnoHP And mIT = myMesHP Then
                    Exit While
                End If

                mIT = mIT + 1
            End While

            If aIT = myAnoHP And mIT = myMesHP Then
                Exit For
            End If
            ' Every year after the first starts at January.
            mIT = 1
        Next

        ' RawTableTit started with "<" plus the node name, so this closes a single VentaXFondo
        ' header element.
        RawTableTit = RawTableTit & " " & RawTableTit2 & " />"

        Try
            ' If the header text does not load, for example because no loan succeeded and it is
            ' empty, the empty Catch leaves the file without a header.
            vDocNewTit.LoadXml(RawTableTit)

            vDocTit.Load(miTabla)
            ' The header is imported into the file's document and placed as the first child of
            ' Row, ahead of every data row, and the file is then rewritten.
            vDocTit.DocumentElement.PrependChild(vDocTit.ImportNode(vDocNewTit.SelectSingleNode("VentaXFondo"), True))

            vDocTit.Save(miTabla)

        Catch ex As Exception

        End Try

        ' Returns ERROR 0 with the file path in LISTA and in PATH, where PATH carries a trailing
        ' space.
        ixDev2.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & miTabla & "</LISTA><PATH>" & miTabla & " </PATH></RESPUESTA>")

        Trace.we7Trace.GetInstance.escribir(1, "Termino Consolidado", "Salio")

        Return ixDev2
        Finally
            ' Only closes the writer if the normal close above was not reached.
            If file IsNot Nothing Then file.Close()
        End Try

    End Function
#End Region


#End Region

End Class
