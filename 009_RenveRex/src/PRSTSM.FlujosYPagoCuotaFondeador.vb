' Values and pays loan installments sold to a funder, working on the sale document from
' get_VentaPrestamo held in the shared field gxVenta. get_cuentasPagar loads that document, stamps
' one or every installment with a capital value VPRES and an interest value VINT, and returns its
' root. Trx_PagoCuotaFondeador calls it first, builds a payment XML for the chosen installment,
' moves the funder balances in PRSTMSSALDOS, records them in a fresh oDetalle and runs procesar.
' valorTotalFlujos reads gxVenta and returns 0 while it is empty. CapitalAlVencimiento and
' getCuotaVencimiento work from dates: one discounts the remaining monthly installments, the other
' picks the schedule row nearest a date.
Imports PrisaDex
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Partial Public Class PRSTSM


    ''' <summary>
    ''' Sums the discounted value of every sold installment due on or after fecha, writing each
    ''' result into a fresh copy of the sale that replaces xDoc for the caller; cuota returns the
    ''' number of the first such installment. Each value is -PV(tasa, days/365, 0,
    ''' ValorCuotaCorriente), so with tasa 0.12 and a due date 365 days out, 1000 becomes 1000/1.12
    ''' = 892.86 after rounding to two decimals. When gxVenta is empty it returns 0 and leaves xDoc
    ''' and cuota untouched.
    ''' </summary>
    Function valorTotalFlujos(ByVal fecha As Date, ByVal tasa As Decimal, ByRef cuota As Integer, ByVal idProyecto As String, Optional ByRef xDoc As XmlDocument = Nothing) As Decimal
        Dim valorTotal As Decimal = 0
        Dim dDias As Integer

        Dim dFechaVencimiento As Date
        Dim dFechaPago As Date
        Dim dfecha As Date
        Dim iDias As Integer

        Dim dfechaAnterior As Date
        Dim xNode As XmlNode
        Dim ndValorTitulo As XmlNode
        Dim tasaideal As Decimal
        Dim valordelta As Double
        Dim primervto As Boolean = True

        Dim oFrn As New FRNLorrinix(gsIdLorrinix)

        If Not gxVenta.OuterXml = "" Then
            xDoc = oFrn.get_VentaPrestamo(IdPrestamo, idProyecto)
            valordelta = Convert.ToDouble(CDec(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("ValorNegociacion").Value))
            dfecha = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FPPago").Value)
            iDias = gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("Flujos").Value
            tasaideal = CDec(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("TActual").Value)
            For Each ndValorTitulo In gxVenta.SelectNodes("RESPUESTA/VXF/VND")
                ' The matching VND in the fresh copy is where results go, so it must exist for
                ' each installment due on or after fecha, or writing Tasa fails.
                xNode = xDoc.SelectSingleNode("RESPUESTA/VXF/VND[@Cuota=" & ndValorTitulo.Attributes.GetNamedItem("Cuota").Value & "]")
                ' The period start is the previous installment's due date, or the purchase date
                ' FCompra when there is no previous installment.
                If Not gxVenta.SelectSingleNode("RESPUESTA/VXF/VND[@Cuota=" & ndValorTitulo.Attributes.GetNamedItem("Cuota").Value - 1 & "]") Is Nothing Then
                    dFechaPago = gxVenta.SelectSingleNode("RESPUESTA/VXF/VND[@Cuota=" & ndValorTitulo.Attributes.GetNamedItem("Cuota").Value - 1 & "]").Attributes.GetNamedItem("FechaVencimiento").Value
                Else
                    dFechaPago = gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes.GetNamedItem("FCompra").Value
                End If

                If CDate(ndValorTitulo.Attributes.GetNamedItem("FechaVencimiento").Value) >= fecha Then
                    ' Once a period starts on or after fecha, tasaideal switches from TActual to
                    ' tasa, so both valorAldia calls below use the same rate.
                    If dFechaPago >= fecha Then
                        tasaideal = tasa
                    End If
                    ' primervto is cleared here, before the ElseIf below is tested, so the first
                    ' installment due on or after fecha is valued as well.
                    If primervto Then
                        cuota = ndValorTitulo.Attributes.GetNamedItem("Cuota").Value
                        dfechaAnterior = ndValorTitulo.Attributes.GetNamedItem("FechaVencimiento").Value
                        primervto = False
                    End If
                    iDias = DateDiff(DateInterval.Day, fecha, CDate(ndValorTitulo.Attributes.GetNamedItem("FechaVencimiento").Value))
                    If iDias < 0 Then
                        iDias = dDias * -1
                    ElseIf Not primervto Then
                        xNode.Attributes.GetNamedItem("Tasa").Value = tasa
                        xNode.Attributes.GetNamedItem("ValorNegociacion").Value = Math.Round(-Microsoft.VisualBasic.PV(tasa, iDias / 365, 0, ValorCuotaCorriente, DueDate.EndOfPeriod), oloParametros.Decimales)
                        valorTotal += CDec(xNode.Attributes.GetNamedItem("ValorNegociacion").Value)

                        ' The capital at maturity is valorAldia at the period start minus
                        ' valorAldia at this installment's due date.
                        xNode.Attributes.GetNamedItem("CapitalAlVencimiento").Value = valorAldia(dFechaPago, tasaideal, 0, idProyecto) - valorAldia(ndValorTitulo.Attributes.GetNamedItem("FechaVencimiento").Value, tasa, 0, idProyecto)

                    End If
                End If
            Next
        End If

        Return valorTotal
    End Function


    Function CalculoInteres(FuPago As Date, FMes As Date, sFondeador As String, tasa As Decimal, capital As Decimal)

        Dim vrInteres As Decimal = 0
        Dim dAF As New PrisaDex.Days360
        Return -1

    End Function


    ''' <summary>
    ''' Adds up the discounted value of installments cuota through tFlujos; tFlujos is rounded by
    ''' Convert.ToInt32, so 12.5 gives 12. Each installment falls due x-1 months after fPago and is
    ''' moved by getFechaSinFestivos. Each term is ValorCuotaCorriente discounted at tasa over
    ''' days/365 years from fecha. Installments due on or before fecha add nothing, and the result
    ''' is 0 when cuota exceeds tFlujos.
    ''' </summary>
    Function CapitalAlVencimiento(cuota As Integer, fecha As Date, fPago As Date, tFlujos As Decimal, tasa As Decimal) As Decimal

        CapitalAlVencimiento = 0
        Dim fFuturo As Date
        Dim dias As Integer
        Dim sFuFuturo = fPago
        Dim iCuotas As Integer = cuota
        Dim iAux As Integer = Convert.ToInt32(tFlujos)

        For x As Integer = iCuotas To iAux
            ' fPago is restored from sFuFuturo at the end of each pass, so every offset counts
            ' from the original date. For example, cuota 3 with fPago on 15 January gives 15
            ' March, not a cumulative shift.
            fPago = fPago.AddMonths(x - 1)

            fPago = getFechaSinFestivos(fPago)

            dias = DateDiff(DateInterval.Day, fecha, fPago)
            If dias > 0 Then
                CapitalAlVencimiento = CapitalAlVencimiento + Math.Round(-Microsoft.VisualBasic.PV(tasa, dias / 365, 0, Math.Round(Me.ValorCuotaCorriente, oloParametros.Decimales), DueDate.EndOfPeriod), oloParametros.Decimales)
            End If

            fPago = sFuFuturo
        Next

        Return CapitalAlVencimiento
    End Function

    ''' <summary>
    ''' Loads the sale into gxVenta, adds VINT and VPRES attributes to installments and returns the
    ''' document's root, so callers see the same changed nodes. With NCUOT, only that installment is
    ''' stamped and AMORA "1" or "2" picks the method below. Without NCUOT, every VND is stamped and
    ''' is discounted when AMORA converts to True. Otherwise VPRES stays at ValorTitulo and VINT at
    ''' 0.
    ''' </summary>
    Public Function get_cuentasPagar(piXParams As Xml.XmlElement) As Xml.XmlElement

        Dim oFrn As New FRNLorrinix(IdLorrinix)
        Dim xVND As Xml.XmlNode
        Dim dFechaUsura As DateTime
        Dim sOpcUsura As String
        Dim dPendiente As Double
        Dim dCapital As Double = 0
        Dim dValorDelta As DateTime

        Dim da360 As New Days360
        Dim dDias As Double

        ' Formatting the date and converting it back drops the time, so the default payment date
        ' is today at midnight.
        Dim dFPg As DateTime = Date.Now.ToString("yyyy-MM-dd")
        Dim sSql As String
        Dim xVNDC As Xml.XmlAttribute
        Dim xVND_Interes As Xml.XmlAttribute
        Dim xVND_Capital As Xml.XmlAttribute
        Dim xVXC_VND As Xml.XmlNode

        Dim dTasa As Double
        Dim iCuota = -1
        Dim sCuotaAmortizada As String = "0"

        If Not piXParams.SelectSingleNode("//ATRIBUTO [@ID='FPG']") Is Nothing Then
            dFPg = CDate(piXParams.SelectSingleNode("//ATRIBUTO [@ID='FPG']").InnerText)
        End If

        If Not piXParams.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']") Is Nothing Then
            ' sProyectoProyectoVentaActivo is a shared field, so the project chosen here persists
            ' after the call.
            sProyectoProyectoVentaActivo = piXParams.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']").InnerText
        End If

        ' -1 means no installment was requested, and every VND is stamped in the Else branch.
        iCuota = -1
        If Not piXParams.SelectSingleNode("//ATRIBUTO [@ID='NCUOT']") Is Nothing Then
            iCuota = CInt(piXParams.SelectSingleNode("//ATRIBUTO [@ID='NCUOT']").InnerText)
        End If

        If Not piXParams.SelectSingleNode("//ATRIBUTO [@ID='AMORA']") Is Nothing Then
            sCuotaAmortizada = piXParams.SelectSingleNode("//ATRIBUTO [@ID='AMORA']").InnerText.Trim
        End If

        ' Obtener el valor del parametro donde esta si es creditos o contratos

        If Not piXParams.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']") Is Nothing Then
            sProyectoProyectoVentaActivo = piXParams.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']").InnerText
        End If
        ' gxVenta is replaced on every call, and valorTotalFlujos reads this same field.
        gxVenta = oFrn.get_VentaPrestamo(IdPrestamo, sProyectoProyectoVentaActivo)

        dTasa = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("TActual").Value)

        dPendiente = 0
        If iCuota > -1 Then
            Dim atrInteres As XmlAttribute = gxVenta.CreateAttribute("VINT")
            Dim atrCapital As XmlAttribute = gxVenta.CreateAttribute("VPRES")

            ' If the requested Cuota is not in the sale, xVND stays Nothing and reading
            ' ValorTitulo then throws.
            xVND = gxVenta.SelectSingleNode("//VXF/VND[@Cuota='" & iCuota & "']")
            dCapital = CDbl(xVND.Attributes.GetNamedItem("ValorTitulo").Value)

            Select Case sCuotaAmortizada
                Case "1"

                    ' Looks up the usury rate whose FechaI..FechaF range contains the payment
                    ' date, which is compared as yyyyMMdd text.
                    sSql = "SELECT VALOR FROM Usura WITH(NOLOCK) WHERE IdLorrinix = '" & Replace(gsIdLorrinix, "'", "''") & "' AND '" & dFPg.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' BETWEEN FechaI AND FechaF "

                    dTasa = oFrn.ejecutarQueryGenerico(sSql, "2", "0")
                    ' The monthly percentage becomes an effective annual rate and then a daily
                    ' one: 2 gives 1.02^12 - 1 = 0.2682 a year, then 1.2682^(1/365) - 1 ≈ 0.000651
                    ' a day.
                    dTasa = (((dTasa / 100) + 1) ^ (12)) - 1
                    dTasa = (dTasa + 1) ^ (1 / 365) - 1

                    ' Days run from the due date to the payment date on a 360-day calendar, so a
                    ' late payment gives a positive count and an early one a negative count.
                    dDias = da360.Days360(CDate(xVND.Attributes.GetNamedItem("FechaVencimiento").Value), dFPg)

                    ' With no periodic payments, FV grows ValorTitulo to ValorTitulo × (1 + daily
                    ' rate)^days.
                    dCapital = Microsoft.VisualBasic.FV(dTasa, dDias, 0, -CDbl(xVND.Attributes.GetNamedItem("ValorTitulo").Value), DueDate.EndOfPeriod)

                    dPendiente = Math.Round(CDbl(xVND.Attributes.GetNamedItem("ValorTitulo").Value) - dCapital, oloParametros.Decimales)

                    ' VINT is kept positive whichever side of the due date the payment falls.
                    If dPendiente < 0 Then dPendiente = dPendiente * -1

                Case "2"

                    dCapital = valorAldiaDeFlujos(CDbl(xVND.Attributes.GetNamedItem("ValorTitulo").Value), dFPg, CDate(xVND.Attributes.GetNamedItem("FechaVencimiento").Value), 1, dTasa)

                    ' Unlike case "1", this difference is not made positive.
                    dPendiente = Math.Round(dCapital - CDbl(xVND.Attributes.GetNamedItem("ValorTitulo").Value), oloParametros.Decimales)
            End Select


            If CBool(sCuotaAmortizada) Then
            End If
            atrCapital.Value = Math.Round(dCapital, oloParametros.Decimales)
            atrInteres.Value = dPendiente

            xVND.Attributes.Append(atrInteres)
            xVND.Attributes.Append(atrCapital)
        Else
            Dim atrInteres As XmlAttribute
            Dim atrCapital As XmlAttribute

            ' dPendiente is not reset for each node and changes only when AMORA converts to True,
            ' so with "0" every VINT is 0.
            For Each xVXC_VND In gxVenta.SelectNodes("//VXF/VND")

                atrInteres = gxVenta.CreateAttribute("VINT")
                atrCapital = gxVenta.CreateAttribute("VPRES")

                dCapital = CDbl(xVXC_VND.Attributes.GetNamedItem("ValorTitulo").Value)

                If CBool(sCuotaAmortizada) Then
                    ' Here TActual is read as a percentage. ValorTitulo 1000, TActual 12 and a due
                    ' date 365 days ahead give VPRES 892.86 and VINT 107.14 with two decimals.
                    dCapital = Microsoft.VisualBasic.PV(dTasa / 100, DateDiff(DateInterval.Day, dFPg, CDate(xVXC_VND.Attributes.GetNamedItem("FechaVencimiento").Value)) / 365, 0, CDbl(xVXC_VND.Attributes.GetNamedItem("ValorTitulo").Value) * -1, DueDate.EndOfPeriod)
                    dPendiente = Math.Round(CDbl(xVXC_VND.Attributes.GetNamedItem("ValorTitulo").Value) - dCapital, oloParametros.Decimales)
                    If dPendiente < 0 Then dPendiente = CDbl(dPendiente * -1)
                End If

                atrInteres.Value = dPendiente
                atrCapital.Value = Math.Round(dCapital, oloParametros.Decimales)
                xVXC_VND.Attributes.Append(atrInteres)
                xVXC_VND.Attributes.Append(atrCapital)
            Next
        End If

        Return gxVenta.DocumentElement
    End Function
    ''' <summary>
    ''' Pays one sold installment to its funder. It stamps the sale through get_cuentasPagar and
    ''' builds the payment XML from crearXmlPagoContabilidadVto, with SCAPITAL and INTERES entries
    ''' and a copy of the installment. It lowers SKFondeador by CapitalAlVencimiento, raises
    ''' SaldoTitulos by ValorCuotaTotal and adds one to CPagadasF. These changes are recorded in
    ''' oDetalle, then procesar runs on oCmdEjecutar. On failure the result becomes an ERROR
    ''' document and lError stays nonzero; it is set to 1000 when the installment is missing.
    ''' </summary>
    Public Function Trx_PagoCuotaFondeador(oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, xParametros As Xml.XmlElement) As Xml.XmlDocument
        Dim sSQL As String
        Dim lCta1, lCTa2 As Long
        Dim sValDelta As Double
        Dim dCapital As Double
        Dim dInteres As Double
        Dim dFechaVTO As DateTime
        Dim iCuota As Integer
        Dim sSqlExec As String = ""
        Dim sError As String

        Dim sCTAPagarCapital As String
        Dim sIdCTAPagarCapital As String
        Dim sIdDiario As String
        Dim sIdPrestamo As String
        Dim sProyectoVenta As String
        Dim sNumDoc As String
        Dim sDetalleDoc As String
        Dim sNomFondeador As String

        Dim oFrn As New FRNLorrinix(gsIdLorrinix)
        Dim oDetalleFondeador As PrestamosSdos
        Dim cFonde As New Fondeador
        sIdCTAPagarCapital = "1"

        Dim iAddValor As Decimal

        ' A new ADetalle on each call means procesar sees only this payment's entries.
        Me.oDetalle = New ADetalle


        Dim xCuentasPagar As Xml.XmlDocument = New Xml.XmlDocument

        xCuentasPagar = crearXmlPagoContabilidadVto()

        Dim llInteres As Long

        Dim oElement As Xml.XmlElement = get_cuentasPagar(xParametros)

        sNumDoc = oElement.SelectSingleNode("VXF").Attributes("NDoc").Value
        sDetalleDoc = oElement.SelectSingleNode("VXF").Attributes("TDocF").Value
        ' The funder is looked up by the document key built as TDocF, a hyphen, then NDoc.
        cFonde = oFrn.get_FondeadoreXDocumento(sDetalleDoc & "-" & sNumDoc)

        ' NCUOT defaults to 0 here but to -1 in get_cuentasPagar, so without it every installment
        ' is stamped and the lookup below looks for Cuota 0.
        iCuota = 0
        If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='NCUOT']") Is Nothing Then
            iCuota = CInt(xParametros.SelectSingleNode("//ATRIBUTO [@ID='NCUOT']").InnerText)
        End If

        sProyectoVenta = String.Empty
        If Not xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']") Is Nothing Then
            sProyectoVenta = xParametros.SelectSingleNode("//ATRIBUTO [@ID='IDPROYECTO']").InnerText
        End If

        dInteres = 0
        sValDelta = 0
        If Not oElement.SelectSingleNode("//VXF/VND[@Cuota='" & iCuota & "']") Is Nothing Then

            ' VINT from get_cuentasPagar is posted as INTERES, while ValorTitulo, held in
            ' dInteres, is posted as SCAPITAL.
            sValDelta = CDbl(oElement.SelectSingleNode("//VXF/VND[@Cuota='" & iCuota & "']").Attributes.GetNamedItem("VINT").Value)
            dInteres = CDbl(oElement.SelectSingleNode("//VXF/VND[@Cuota='" & iCuota & "']").Attributes.GetNamedItem("ValorTitulo").Value)

            dFechaVTO = CDate(oElement.SelectSingleNode("//VXF/VND[@Cuota='" & iCuota & "']").Attributes.GetNamedItem("FechaVencimiento").Value)
            ' CapitalAlVencimiento must already be on the VND in the loaded sale, because
            ' get_cuentasPagar adds only VINT and VPRES; if the attribute is missing, this line
            ' throws.
            dCapital = CDbl(oElement.SelectSingleNode("//VXF/VND[@Cuota='" & iCuota & "']").Attributes.GetNamedItem("CapitalAlVencimiento").Value)

            Dim oNodo As Xml.XmlNode = xCuentasPagar.CreateElement("Ingreso")
            Dim oAttribute As XmlAttribute = xCuentasPagar.CreateAttribute("ID")

            oAttribute.Value = "SCAPITAL"
            oNodo.Attributes.Append(oAttribute)
            oNodo.InnerText = CStr(dInteres)

            xCuentasPagar.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(oNodo)

            oNodo = xCuentasPagar.CreateElement("Ingreso")
            oAttribute = xCuentasPagar.CreateAttribute("ID")

            oAttribute.Value = "INTERES"
            oNodo.Attributes.Append(oAttribute)
            oNodo.InnerText = CStr(sValDelta)

            xCuentasPagar.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(oNodo)

            oNodo = xCuentasPagar.CreateElement("FDMetodologiaPago")
            oNodo.InnerText = cFonde.FDMetodologiaPago
            xCuentasPagar.DocumentElement.AppendChild(oNodo)

            oNodo = xCuentasPagar.CreateElement("Cuota")
            Dim xcuotaAtt As XmlAttribute

            ' The copied attributes include the VINT and VPRES that get_cuentasPagar just added.
            For Each xcuotaAtt In oElement.SelectSingleNode("//VXF/VND[@Cuota='" & iCuota & "']").Attributes
                oAttribute = xCuentasPagar.CreateAttribute(xcuotaAtt.Name)
                oAttribute.Value = xcuotaAtt.Value
                oNodo.Attributes.Append(oAttribute)
            Next

            xCuentasPagar.DocumentElement.SelectSingleNode("TRXIngreso").AppendChild(oNodo)

            iAddValor = CDec(PRSTMSSALDOS.SKFondeador)
            '''''''''''''''''Descuento la cuota del Fondeador'''''''''''''''''
            PRSTMSSALDOS.SKFondeador += dCapital * -1
            ' The balances change in memory before procesar runs, so the entries added below carry
            ' the new values.
            PRSTMSSALDOS.SaldoTitulos += ValorCuotaTotal
            PRSTMSSALDOS.CPagadasF += 1

            ' The account comes back as two hyphen-separated numbers. The first is the journal
            ' (Diario) and addEValor's last argument, and the second goes with every entry. A
            ' value without a hyphen throws at Split(...)(1).
            sCTAPagarCapital = oFrn.get_CtivoFondo("5025", True)
            lCta1 = CLng(sCTAPagarCapital.Split("-")(0))
            lCTa2 = CLng(sCTAPagarCapital.Split("-")(1))

            Me.oDetalle.addEValor(sIdCTAPagarCapital, "5025", ValorCuotaTotal, ValorCuotaTotal, 0, "PAGOF", CStr(IdDiario), IdPrestamo, lCTa2, CStr(lCta1))
            xCuentasPagar.DocumentElement.Attributes.GetNamedItem("Diario").Value = lCta1

            Me.oDetalle.addValor("SaldoTitulos", "DB", ValorCuotaTotal, "", PRSTMSSALDOS.SaldoTitulos, lCTa2, sNumDoc, sDetalleDoc, "0", "")
            Me.oDetalle.addValor("SKFondeador", "DB", CStr(dCapital * -1), "", PRSTMSSALDOS.SKFondeador, lCTa2, sNumDoc, sDetalleDoc, "0", "")
            ' The new paid count is recorded as iCuota + 1, not read from CPagadasF.
            Me.oDetalle.addValor("CPagadasF", "DB", 1, "", (iCuota + 1), lCTa2, sNumDoc, sDetalleDoc, "0", "")
            Me.oDetalle.addValor("DBCPagadasVenta", "Actualizacion", sProyectoVenta, sProyectoVenta, sProyectoVenta, lCTa2, sNumDoc, sDetalleDoc, "0", "")
            ''''''''''''''''''Fin descuento Fondeador''''''''''''''''''''''
            'Procesando los errores
            procesar("5025", CStr(IdDiario), oCmdEjecutar, lError, True, True, "", "", Nothing, False)

            ' procesar reports through the ByRef lError, and any nonzero value replaces the
            ' payment XML with an error document.
            If Not lError = 0 Then

                xCuentasPagar.LoadXml("<RESPUESTA><ERROR>" & lError & " </ERROR><DESCRIPCION>ERROR PROCESANDO CAMBIOS EN EL CREDITO</DESCRIPCION></RESPUESTA>")

                Return xCuentasPagar
            End If

        Else
            lError = 1000
            xCuentasPagar.LoadXml("<RESPUESTA><ERROR>" & lError & " </ERROR><DESCRIPCION>ERROR PROCESANDO CAMBIOS EN EL CREDITO</DESCRIPCION></RESPUESTA>")
        End If

        Return xCuentasPagar
    End Function

    ''' <summary>
    ''' Picks the getAmortizacionInicial row whose FechaVencimiento lies nearest dFechaV and returns
    ''' it wrapped in CUOTAAVENCER. The row is labelled with TVenta and TTitulo when xCuotasVenta
    ''' has a VD for that position. The scan walks forward while the distance does not grow and
    ''' stops at the first increase, which finds the nearest row when due dates ascend. When two
    ''' rows are equally near, it moves on to the later row.
    ''' </summary>
    Public Function getCuotaVencimiento(dFechaV As Date, xCuotasVenta As Xml.XmlDocument) As Xml.XmlDocument


        Dim xDocAmor As New XmlDocument

        xDocAmor = getAmortizacionInicial()

        Dim iNode As Integer = 1
        ' An empty schedule makes ChildNodes(0) Nothing, and this line throws.
        Dim dFechaVTO As Date = xDocAmor.DocumentElement.ChildNodes(0).Attributes.GetNamedItem("FechaVencimiento").Value
        Dim iDDias As Integer = DateDiff(DateInterval.Day, dFechaV, dFechaVTO)
        If iDDias < 0 Then iDDias = iDDias * -1
        Dim bEncontrado As Boolean = False
        Dim iDiasI As Integer
        While Not bEncontrado
            ' If the last row is still the nearest, the search stops at it.
            If iNode >= xDocAmor.DocumentElement.ChildNodes.Count Then Exit While
            dFechaVTO = xDocAmor.DocumentElement.ChildNodes(iNode).Attributes.GetNamedItem("FechaVencimiento").Value
            iDiasI = DateDiff(DateInterval.Day, dFechaV, dFechaVTO)
            If iDiasI < 0 Then iDiasI = iDiasI * -1

            ' Example: due dates 10 Jan, 10 Feb and 10 Mar with dFechaV 12 Feb give distances 33,
            ' 2 and 26. iNode reaches 2 at February, and the larger March distance stops the scan.
            If iDDias < iDiasI Then
                Exit While
            Else
                iDDias = iDiasI
                iNode = iNode + 1
            End If
        End While

        Dim sAmortizacion As String = String.Empty

        ' iNode ends one past the chosen row, so the row is at iNode - 1, while iNode itself is
        ' the row's 1-based position and is used below as the Cuota number.
        sAmortizacion = "<CUOTAAVENCER>" & xDocAmor.DocumentElement.ChildNodes(iNode - 1).OuterXml & "</CUOTAAVENCER>"

        Dim oValorTv As XmlDocument = New XmlDocument
        oValorTv.LoadXml(sAmortizacion)

        Dim oNodo As Xml.XmlNode = xCuotasVenta.DocumentElement.SelectSingleNode("FD/VD[@Cuota='" & iNode & "']")

        If Not oNodo Is Nothing Then

            ' The chosen row must already carry TVenta and TTitulo attributes for these
            ' assignments to work.
            oValorTv.DocumentElement.ChildNodes(0).Attributes.GetNamedItem("TVenta").Value = oNodo.ParentNode.Attributes.GetNamedItem("Nombre").Value
            oValorTv.DocumentElement.ChildNodes(0).Attributes.GetNamedItem("TTitulo").Value = oNodo.Attributes.GetNamedItem("TipoDocumento").Value
        End If

        getCuotaVencimiento = oValorTv


    End Function

End Class
