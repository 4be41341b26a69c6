' Builds a PRESTAMO/CUOTAAPAGAR XML document that totals the Cuota entries due up to a payment
' date, and runs the SP_GETCONCEPTOS stored procedure. cuotaAPagar reads company settings and
' ATRIBUTO parameters, then gets an amortization document from a PRSTSM object and rewrites its
' REFERENCIA values. It then walks cuota numbers forward from the paid count, appending one
' armarXMLPago fragment per selected cuota while the totals and concept dictionaries fill. Those
' totals become attributes of CUOTAAPAGAR. The finished document is then either replaced by a
' simulation result or passed to calcularUsura. get_VConceptosPrestamo runs on the caller's
' SqlCommand, or on its own transaction that it commits or rolls back and closes.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Text
Imports System.Data.SqlClient
Imports PrisaDex
Imports Trace
Imports WE7EncCLV
Imports System.Web.Services.Protocols
Imports System.Drawing.Printing

Partial Public Class FRNKatios

    ''' <summary>
    ''' sParametros must be an XML document whose root holds ATRIBUTO children keyed by ID. FPG, AMR
    ''' and AMRS are required, because a missing node fails at InnerText; SCUOTA, FLAGS, PGTO and
    ''' SIM are optional. sFlagsPago separates Nothing from an empty string in the amortization-flag
    ''' step, and its reassignment there stays local because it is ByVal.
    ''' </summary>
    Public Function cuotaAPagar(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String _
                               , ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String _
                               , ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long _
                               , Optional ByRef sSaldosCuota As String = Nothing, Optional ByVal sFlagsPago As String = Nothing) As XmlDocument
        Dim xRespuestas As New XmlDocument
        Dim xRespuestaPrestamos As New XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim o As Globales = Globales.GetInstance()
        Dim osqlParamYield As New SqlParameter
        Dim xRefinanciacion As New XmlDocument
        Dim sXMLConfigPago As String = String.Empty

        Dim xConfig As New XmlDocument

        ' Company configuration; the katios node must exist, since its attributes are read without
        ' a null check.
        xRefinanciacion = empresa_Configuracionv2()

        Dim oRefinanciaConf As XmlNode = xRefinanciacion.SelectSingleNode("/RESPUESTA/katios")
        ' MCVENC defaults to True when XMLConfigPagos or its CONFIG entry is absent, and it
        ' decides how the cuota after the overdue loop is chosen.
        Dim mcvenc As Boolean = True

        If oRefinanciaConf.Attributes("XMLConfigPagos") IsNot Nothing Then
            ' An iso-8859-1 declaration is prepended before the attribute text is parsed as its
            ' own document.
            sXMLConfigPago = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(oRefinanciaConf.Attributes("XMLConfigPagos").InnerText)
            xConfig.LoadXml(sXMLConfigPago)
            If xConfig.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") IsNot Nothing Then
                mcvenc = CType(xConfig.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value, Boolean)
            End If
        End If

        Dim xParamRTTotal As New XmlDocument
        xParamRTTotal.LoadXml(sParametros)
        Dim OCPrestamo As PRSTSM
        ' A cached Me.OCPrestamo is reused; otherwise a fresh PRSTSM is built for this call only
        ' and is not stored back on the instance.
        If Me.OCPrestamo IsNot Nothing Then
            OCPrestamo = Me.OCPrestamo

        Else
            OCPrestamo = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, oCmdEjecutar, lError, True, "", "", "", Nothing)
        End If

        Dim dFechaPago As Date = CType(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, DateTime)

        Dim lAMR As Boolean = CType(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText, Boolean)
        Dim lAMRS As Boolean = CType(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText, Boolean)
        ' -1 means no SCUOTA was given, and then the explicit range loop further down is skipped.
        Dim iCuotasAGenerar As Integer = -1
        If xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") IsNot Nothing Then
            iCuotasAGenerar = CType(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText, Integer)
        End If

        ' Stays True unless a SANCIONES flag says otherwise. The value of the last matching node
        ' wins, so FLAGS/FLAG overrides a direct FLAG.
        Dim lAplicaSanciones As Boolean = True
        Dim oXMLFlagPGO As New XmlDocument
        ' In VB a Nothing string compares equal to "", so a missing sFlagsPago also falls through
        ' to the FLAGS attribute.
        If sFlagsPago <> "" Then
            oXMLFlagPGO.LoadXml(sFlagsPago)
        ElseIf xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") IsNot Nothing Then
            Dim existeSANCIONES As Boolean = False
            oXMLFlagPGO.LoadXml(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
            Dim nodoTipoConsulta As XmlNode = oXMLFlagPGO.SelectSingleNode("ATRIBUTO/FLAG[@NOMBRE='SANCIONES']")
            If nodoTipoConsulta IsNot Nothing Then
                existeSANCIONES = True
                lAplicaSanciones = CType(nodoTipoConsulta.Attributes("APLICA").Value, Boolean)
            End If
            nodoTipoConsulta = oXMLFlagPGO.SelectSingleNode("ATRIBUTO/FLAGS/FLAG[@NOMBRE='SANCIONES']")
            If nodoTipoConsulta IsNot Nothing Then
                existeSANCIONES = True
                lAplicaSanciones = CType(nodoTipoConsulta.Attributes("APLICA").Value, Boolean)
            End If
        End If

        Dim lPGTO As Boolean = False
        If xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") IsNot Nothing Then
            lPGTO = CType(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText, Boolean)
        End If

        Dim xventas As New XmlDocument
        xventas = prestamo_getVentas(OCPrestamo.IdPrestamo)
        ' The config and sales documents are re-parsed from OuterXml, so OCPrestamo gets its own
        ' copies. It gets an empty document when there is no config.
        OCPrestamo.xXMLConfigPagos = New XmlDocument
        If xConfig.DocumentElement IsNot Nothing Then OCPrestamo.xXMLConfigPagos.LoadXml(xConfig.OuterXml)
        OCPrestamo.xCuotaVentaPago = New XmlDocument
        OCPrestamo.xCuotaVentaPago.LoadXml(xventas.OuterXml)

        Dim xAmortizacionRPago As New XmlDocument
        'Ajusta flags
        Dim xflagsAmort As New XmlDocument
        ' xflagsAmort is rebuilt as a FLAGS root holding the FLAG elements. In this branch
        ' (sFlagsPago empty but not Nothing), the direct FLAG and nested FLAGS/FLAG children are
        ' both concatenated.
        If sFlagsPago IsNot Nothing Then
            If sFlagsPago <> "" Then
                xflagsAmort.LoadXml(sFlagsPago)
            ElseIf xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") IsNot Nothing Then
                Dim existeSANCIONES As Boolean = False
                Dim xPagos As New XmlDocument
                xPagos.LoadXml(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                Dim sFlagsLst As String = ""

                For Each nFlags As XmlNode In xPagos.SelectNodes("ATRIBUTO/FLAG")
                    sFlagsLst = sFlagsLst & nFlags.OuterXml
                Next
                If Not existeSANCIONES Then
                    For Each nFlags As XmlNode In xPagos.SelectNodes("ATRIBUTO/FLAGS/FLAG")
                        existeSANCIONES = True
                        sFlagsLst = sFlagsLst & nFlags.OuterXml
                    Next
                End If
                xflagsAmort.LoadXml("<FLAGS>" & sFlagsLst & "</FLAGS>")
                sFlagsPago = xflagsAmort.OuterXml
            End If
        Else
            ' When sFlagsPago is Nothing, nested FLAGS/FLAG children are used only if there are no
            ' direct FLAG children.
            If xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") IsNot Nothing Then
                Dim xPagos As New XmlDocument
                xPagos.LoadXml(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                Dim sFlagsLst As String = ""
                Dim existeSANCIONES As Boolean = False

                For Each nFlags As XmlNode In xPagos.SelectNodes("ATRIBUTO/FLAG")
                    existeSANCIONES = True
                    sFlagsLst = sFlagsLst & nFlags.OuterXml
                Next
                If Not existeSANCIONES Then
                    For Each nFlags As XmlNode In xPagos.SelectNodes("ATRIBUTO/FLAGS/FLAG")
                        existeSANCIONES = True
                        sFlagsLst = sFlagsLst & nFlags.OuterXml
                    Next
                End If
                xflagsAmort.LoadXml("<FLAGS>" & sFlagsLst & "</FLAGS>")
                sFlagsPago = xflagsAmort.OuterXml
            End If
        End If

        xAmortizacionRPago = OCPrestamo.getAmortizacionRealTrxV2(lAMR, lAMRS, dFechaPago, oCmdEjecutar, xflagsAmort, lAplicaSanciones, xventas, False, False, False, Nothing, True)
        ' The stored copy is taken before the interest recalculation and reference rewriting
        ' below, so later edits to xAmortizacionRPago do not reach OCPrestamo.xAmortizacionRPago.
        OCPrestamo.xAmortizacionRPago = New XmlDocument
        OCPrestamo.xAmortizacionRPago.LoadXml(xAmortizacionRPago.OuterXml)
        'Obtener fecha de vencimiento de la cuota
        Dim iCuota As Integer = 1
        ' Starts at the paid count but never below 1. Cpagadas 0 or 1 gives cuota 1, due
        ' FechaInicial plus one month; Cpagadas 4 gives cuota 4, due FechaInicial plus four
        ' months.
        If OCPrestamo.PRSTMSSALDOS.Cpagadas > 1 Then iCuota = OCPrestamo.PRSTMSSALDOS.Cpagadas
        Dim dFechaInicialInt As Date = OCPrestamo.FechaInicial
        Dim FechaVencCuotaAPagar As Date = dFechaInicialInt.AddMonths(iCuota)

        'NUEVO CALCULO INTERESES CSV---------------------------------------------
        calcularInteresesCSV2(xAmortizacionRPago, xParamRTTotal, iCuota, FechaVencCuotaAPagar, OCPrestamo, oCmdEjecutar)
        'NUEVO CALCULO INTERESES CSV---------------------------------------------

        'CONVERTIR LA REFERENCIA---------------------------
        For Each NodoPago As XmlNode In xAmortizacionRPago.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota/TRX")
            ' Keeps only the second dash-separated segment, so "A-B-C" becomes "B", and the
            ' literal APLSALDOS gets a space. Either attribute casing is handled, with upper case
            ' checked first.
            If NodoPago.Attributes("REFERENCIA") IsNot Nothing Then
                If NodoPago.Attributes("REFERENCIA").InnerText.Contains("-") Then
                    NodoPago.Attributes("REFERENCIA").Value = NodoPago.Attributes("REFERENCIA").InnerText.Split("-")(1)
                End If
                If NodoPago.Attributes("REFERENCIA").InnerText = "APLSALDOS" Then
                    NodoPago.Attributes("REFERENCIA").Value = "APL SALDOS"
                End If
            ElseIf NodoPago.Attributes("Referencia") IsNot Nothing Then
                If NodoPago.Attributes("Referencia").InnerText.Contains("-") Then
                    NodoPago.Attributes("Referencia").Value = NodoPago.Attributes("Referencia").InnerText.Split("-")(1)
                End If
                If NodoPago.Attributes("Referencia").InnerText = "APLSALDOS" Then
                    NodoPago.Attributes("Referencia").Value = "APL SALDOS"
                End If
            End If
        Next
        'CONVERTIR LA REFERENCIA---------------------------

        Dim sXML As String = String.Empty
        Dim sXMLPago As String
        sXML = sXML & "<PRESTAMO>"
        sXMLPago = String.Empty
        Dim sXMLCuotaAPagar As String = " <CUOTAAPAGAR "
        ' This method only adds the PGTO capital sum to dTotalCuota itself. The other totals and
        ' both dictionaries are handed to every armarXMLPago call and are read back when the
        ' attributes are written.
        Dim dTotalCuota As Double = 0.0
        Dim cutoMora As Double = 0.0
        Dim dTotalCapital As Decimal = 0.0
        Dim dTotalIntereses As Decimal = 0.0
        Dim dTotalValorMora As Decimal = 0.0
        Dim dTotalDiasMora As Decimal = 0.0
        Dim dTotalOtrosCargos As Double
        Dim tipoCuota As Boolean = True
        '' calculo CIST
        Dim xConceptosCuota As New XmlDocument
        Dim xConceptosProducto As New XmlDocument
        Dim totalCuotaConceptos As New Dictionary(Of String, Double)
        Dim totalCuotaMoraConceptos As New Dictionary(Of String, Double)

        '' cargar Conceptos Producto
        If OCPrestamo.XProductoO IsNot Nothing Then
            xConceptosProducto = OCPrestamo.XProductoO
        Else
            xConceptosProducto = empresa_DProductosxFondo(OCPrestamo.Producto)
        End If
        Dim nConceptos As XmlNode = xConceptosProducto.SelectSingleNode("/RESPUESTA/row")

        '' cargar Conceptos Cuota
        xConceptosCuota.LoadXml(nConceptos.Attributes("PagoCuota").InnerText)

        '' Crear nodo de totales de conceptos en cuota a pagar
        For Each pcuota As XmlNode In xConceptosCuota.SelectNodes("PGCUOTA/PCUOTA")
            ' Key format is "dTotal" + NOMBRE + "-" + CORRIENTE. A repeated NOMBRE/CORRIENTE pair
            ' makes Dictionary.Add throw.
            totalCuotaConceptos.Add("dTotal" & pcuota.Attributes("NOMBRE").Value & "-" & pcuota.Attributes("CORRIENTE").Value, 0.0)
        Next

        ' Mora totals exist only for non-CAPITAL CUOTA flags that match a PCUOTA with REGLA='MORA'
        ' and have MORA set true. The key is "I" + SIGLA + "TOTAL".
        For Each pcuota2 As XmlNode In xflagsAmort.SelectNodes("FLAGS/FLAG[@TIPO='CUOTA']")
            If pcuota2.Attributes("NOMBRE").Value <> "CAPITAL" Then
                If xConceptosCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & pcuota2.Attributes("NOMBRE").Value & "' and @REGLA='MORA']") IsNot Nothing Then
                    Dim rubro As XmlNode = xConceptosCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & pcuota2.Attributes("NOMBRE").Value & "' and @REGLA='MORA']")
                    If pcuota2.Attributes("MORA") IsNot Nothing AndAlso CType(pcuota2.Attributes("MORA").Value, Boolean) Then
                        totalCuotaMoraConceptos.Add("I" & rubro.Attributes("SIGLA").Value & "TOTAL", 0.0)
                    End If
                End If

            End If
        Next

        ' A nonzero SCActual adds the current cuota first and moves on. tipoCuota then records
        ' that a cuota was already emitted.
        If OCPrestamo.PRSTMSSALDOS.SCActual <> 0 Then
            sXMLPago = sXMLPago & armarXMLPago(xAmortizacionRPago, iCuota, OCPrestamo, dTotalCuota, cutoMora, dTotalCapital, dTotalIntereses, dTotalValorMora, dTotalDiasMora, totalCuotaConceptos, totalCuotaMoraConceptos, xParamRTTotal, False)
            iCuota = iCuota + 1
            tipoCuota = False
        End If

        dFechaInicialInt = OCPrestamo.FechaInicial
        FechaVencCuotaAPagar = dFechaInicialInt.AddMonths(iCuota)

        ' Runs while the cuota's due date is strictly before the payment date. Only cuotas with
        ' Estado 1, 3 or 4 are emitted, but iCuota advances for every month either way.
        While DateDiff(DateInterval.Day, FechaVencCuotaAPagar, dFechaPago) > 0

            Dim nCuota As XmlNode = xAmortizacionRPago.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & iCuota & "' and (@Estado='3' or @Estado='1' or  @Estado='4' )]")
            If nCuota IsNot Nothing Then
                sXMLPago = sXMLPago & armarXMLPago(xAmortizacionRPago, iCuota, OCPrestamo, dTotalCuota, cutoMora, dTotalCapital, dTotalIntereses, dTotalValorMora, dTotalDiasMora, totalCuotaConceptos, totalCuotaMoraConceptos, xParamRTTotal, False)
            End If
            iCuota = iCuota + 1
            dFechaInicialInt = OCPrestamo.FechaInicial
            FechaVencCuotaAPagar = dFechaInicialInt.AddMonths(iCuota)
            tipoCuota = False
        End While

        If mcvenc Then
            ' With nothing paid and still at cuota 1, the first cuota is always added.
            If OCPrestamo.PRSTMSSALDOS.Cpagadas = 0 AndAlso iCuota = 1 Then
                sXMLPago = sXMLPago & armarXMLPago(xAmortizacionRPago, iCuota, OCPrestamo, dTotalCuota, cutoMora, dTotalCapital, dTotalIntereses, dTotalValorMora, dTotalDiasMora, totalCuotaConceptos, totalCuotaMoraConceptos, xParamRTTotal, False)
            Else

                ' If nothing was emitted earlier, the number is first moved past the cuota whose
                ' due date is already at or after the payment date. The candidate is then added
                ' only when the payment date is past the previous due date (FechaInicial plus
                ' iCuota-1 months) or nothing has been paid.
                If tipoCuota Then
                    iCuota = iCuota + 1
                    dFechaInicialInt = OCPrestamo.FechaInicial
                    FechaVencCuotaAPagar = dFechaInicialInt.AddMonths(iCuota)
                End If

                If dFechaPago > OCPrestamo.FechaInicial.AddMonths(iCuota - 1) OrElse OCPrestamo.PRSTMSSALDOS.Cpagadas = 0 Then
                    sXMLPago = sXMLPago & armarXMLPago(xAmortizacionRPago, iCuota, OCPrestamo, dTotalCuota, cutoMora, dTotalCapital, dTotalIntereses, dTotalValorMora, dTotalDiasMora, totalCuotaConceptos, totalCuotaMoraConceptos, xParamRTTotal, False)
                End If
            End If
            iCuota = iCuota + 1
        Else
            ' With MCVENC false, the next cuota is added only when its due date falls on the
            ' payment day itself.
            If DateDiff(DateInterval.Day, FechaVencCuotaAPagar, dFechaPago) = 0 Then
                sXMLPago = sXMLPago & armarXMLPago(xAmortizacionRPago, iCuota, OCPrestamo, dTotalCuota, cutoMora, dTotalCapital, dTotalIntereses, dTotalValorMora, dTotalDiasMora, totalCuotaConceptos, totalCuotaMoraConceptos, xParamRTTotal, False)
                iCuota = iCuota + 1
            End If
        End If

        If iCuotasAGenerar > 0 Then
            ' Inclusive range from the next unprocessed number to SCUOTA. If iCuota already
            ' exceeds SCUOTA, the loop does not run.
            For i As Integer = iCuota To iCuotasAGenerar
                sXMLPago = sXMLPago & armarXMLPago(xAmortizacionRPago, i, OCPrestamo, dTotalCuota, cutoMora, dTotalCapital, dTotalIntereses, dTotalValorMora, dTotalDiasMora, totalCuotaConceptos, totalCuotaMoraConceptos, xParamRTTotal, False)

            Next
        End If

        If lPGTO Then
            Dim NCAM As XPathExpression
            Dim NaviSalidaO As XPathNavigator = xAmortizacionRPago.CreateNavigator()
            ' XPath 1.0 compares >= numerically even against the quoted literal, so this sums
            ' Capital of every Cuota numbered iCuota or above. For example, with iCuota 5 it sums
            ' cuotas 5, 6 and onward.
            NCAM = NaviSalidaO.Compile("sum(//AmortizacionAlDia/Cuota[@NoCuota>='" & iCuota & "']/@Capital)")
            Dim sumatoriaCapital As Double = CType(NaviSalidaO.Evaluate(NCAM), Double)
            dTotalCuota += sumatoriaCapital
        End If
        sXMLCuotaAPagar = sXMLCuotaAPagar & " TotalCuotasMora= """ & cutoMora & """"

        For Each clave As String In totalCuotaConceptos.Keys
            ' A key such as "dTotalCAPITAL-True" becomes "TotalCAPITAL" after dropping the leading
            ' d, then "capital" after lower-casing and removing "total", then "Capital", and is
            ' written as TotalCapital. INTERESES becomes TotalInteres. The name left after
            ' removing "total" must not be empty, or First throws.
            Dim nombre As String = clave.Split("-")(0).Substring(1, clave.Split("-")(0).Length - 1).ToLower().Trim()
            nombre = nombre.Replace("total", "")
            Dim primeraLetra As Char = nombre.First()
            nombre = primeraLetra.ToString().ToUpper() & nombre.Substring(1)
            If nombre.ToUpper().Trim() = "INTERESES" Then
                nombre = "Interes"
            End If

            sXMLCuotaAPagar = sXMLCuotaAPagar & " Total" & nombre & "= """ & totalCuotaConceptos(clave) & """"
            ' Concepts whose CORRIENTE value parses as False are also summed into
            ' TotalOtrosCargos.
            If Not CType(clave.Split("-")(1), Boolean) Then
                dTotalOtrosCargos += totalCuotaConceptos(clave)
            End If

        Next

        For Each clave As String In totalCuotaMoraConceptos.Keys
            ' "I" + SIGLA + "TOTAL" becomes SIGLA in upper case, giving an attribute
            ' TotalValorMora + SIGLA.
            Dim rubro As String = clave.ToUpper().Replace("TOTAL", "")
            rubro = rubro.Substring(1, rubro.Length - 1)
            sXMLCuotaAPagar = sXMLCuotaAPagar & " TotalValorMora" & rubro & "= """ & totalCuotaMoraConceptos(clave) & """"

        Next

        sXMLCuotaAPagar = sXMLCuotaAPagar & " TotalValorMora= """ & dTotalValorMora & """"
        sXMLCuotaAPagar = sXMLCuotaAPagar & " TotalDiasMora= """ & dTotalDiasMora & """"
        sXMLCuotaAPagar = sXMLCuotaAPagar & " TotalOtrosCargos= """ & dTotalOtrosCargos & """"
        ' This closes the CUOTAAPAGAR start tag. The fragments gathered in sXMLPago become its
        ' children, and values are written with default string conversion.
        sXMLCuotaAPagar = sXMLCuotaAPagar & " TotalCuota= """ & dTotalCuota & """" & " >"
        sXMLPago = sXMLPago & "</CUOTAAPAGAR>"
        sXML = sXML & sXMLCuotaAPagar & sXMLPago & "</PRESTAMO>"

        Dim xOrdenRT As New XmlDocument
        xOrdenRT.LoadXml(sXML)

        cargarXMLVentas(OCPrestamo.IdPrestamo, xOrdenRT, xventas)
        ' When SIM is true, the simulation output is returned instead, and the usura step below is
        ' skipped.
        If xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SIM']") IsNot Nothing Then
            Dim bSimulacion As Boolean = CType(xParamRTTotal.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SIM']").InnerText, Boolean)
            If bSimulacion Then
                Dim xSalidaSIM As New XmlDocument
                Dim sResp As String = OCPrestamo.simulacion(xOrdenRT, xParamRTTotal, False, False, False, "", "", xDoc, "", False, oCmdEjecutar, lError, False, False, "", 0)
                xSalidaSIM.LoadXml(sResp)
                Return xSalidaSIM
            End If
        End If

        Dim xProductoOpc As XmlDocument
        ' xProductoOpc is declared without a value, so this block always runs. XProductoO is
        ' loaded through the transactional query and cached on OCPrestamo if needed, and then its
        ' xAPLPago attribute is parsed.
        If xProductoOpc Is Nothing Then
            If OCPrestamo.XProductoO Is Nothing Then
                OCPrestamo.XProductoO = empresa_DProductosxFondoTrx(OCPrestamo.Producto, oCmdEjecutar)
            End If
            If OCPrestamo.XProductoO IsNot Nothing Then
                xProductoOpc = New XmlDocument
                xProductoOpc.LoadXml(OCPrestamo.XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
        End If
        Dim sUsura As String = "NOAPLICA"
        If xProductoOpc IsNot Nothing Then
            If xProductoOpc.SelectSingleNode("PAGOS").Attributes("USURA") IsNot Nothing Then
                sUsura = xProductoOpc.SelectSingleNode("PAGOS").Attributes("USURA").Value
            End If
        End If
        ' USURA is matched case-insensitively after trimming; a missing attribute leaves NOAPLICA,
        ' so calcularUsura is not called.
        If sUsura.ToUpper().Trim = "APLICA" Then
            OCPrestamo.calcularUsura(xOrdenRT, oCmdEjecutar, lError)
        End If

        Return xOrdenRT
    End Function

    ''' <summary>
    ''' With no command supplied, the method creates its own transaction and is the only party to
    ''' commit or roll it back and close its connection. A caller's command is left open for the
    ''' caller to finish. On success it returns the stored procedure rows as XML; on failure it
    ''' returns a RESPUESTA with ERROR 10003.
    ''' </summary>
    Public Function get_VConceptosPrestamo(ByVal sIdPrestamos As String, ByVal oCmdEjecutar As SqlCommand)
        Dim xSalida As New XmlDocument

        Dim lError As Long

        Dim oGsql As New GSQL(gsConexion)
        Dim sError As String
        Dim BTrans As Boolean = False
        Dim o As Globales = Globales.GetInstance()
        Dim osqlParam As New SqlParameter
        Dim xCaptara As New XmlDocument
        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = oGsql.crearTransaccion(lError, sError)
            BTrans = True
        End If
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETCONCEPTOS"
        ' The command may be shared with earlier calls, so old parameters are cleared before the
        ' two new ones are bound.
        oCmdEjecutar.Parameters.Clear()
        osqlParam = oCmdEjecutar.Parameters.Add("@IDKatios ", SqlDbType.VarChar)
        osqlParam.Value = gsIdKatios

        osqlParam = oCmdEjecutar.Parameters.Add("@IdPrestamo ", SqlDbType.VarChar)
        osqlParam.Value = sIdPrestamos

        Dim oRegistros As New XmlDocument
        oRegistros = oGsql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError, False)
        If lError = 0 Then
            If BTrans Then
                If Not (oCmdEjecutar.Transaction Is Nothing) Then
                    oCmdEjecutar.Transaction.Commit()
                End If
                If oCmdEjecutar.Connection.State = ConnectionState.Open Then
                    oCmdEjecutar.Connection.Close()
                End If
            End If
            Return oRegistros
        Else
            If BTrans Then
                If Not (oCmdEjecutar.Transaction Is Nothing) Then
                    oCmdEjecutar.Transaction.Rollback()
                End If
                If oCmdEjecutar.Connection.State = ConnectionState.Open Then
                    oCmdEjecutar.Connection.Close()
                End If
            End If
            ' DESCRIPCION is the numeric error code directly followed by the escaped error text,
            ' with no separator between them.
            xSalida.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
            Return xSalida
        End If
    End Function

End Class
