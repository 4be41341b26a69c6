' Builds the XML payment statement for one loan as of a payment date, or a simulation derived from
' it. The method reads switches from the company configuration and from the caller's ATRIBUTO
' parameters. It loads or reuses the loan object and has it compute a real-time amortization. It
' adjusts that amortization with interest, usury and dynamic-concept steps. It then assembles a
' PRESTAMO document in stages: the summary, then the CXC accounts, then a CUOTAAPAGAR block with
' one entry per installment due, then optional amortization tables, balances at cut, sales and
' flag filtering. Installment selection advances a shared installment counter through several
' phases, so their order matters.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports Renverex.we7Gen
Imports PrisaDex
Imports PrisaDex.ConstantesGenerales
Imports Renverex.seguridadConsultas.UsuarioEnKatios
Imports System.Math
Imports TRACE


Partial Public Class FRNKatios


   ''' <summary>
   ''' Returns the finished statement, the simulation result when the SIM attribute is true, or the
   ''' 10003 error document from ArmarRtaError for any exception raised inside the Try. sParametros
   ''' carries ATRIBUTO elements keyed by ID. sSaldosCuota is filled only when the caller passes a
   ''' non-Nothing string and MANUAL is false. bAdelantar requests advance installments and is
   ''' forced on by MANUAL.
   ''' </summary>
   Public Function get_OPrestamoPagoTrx(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, Optional ByRef sSaldosCuota As String = Nothing, Optional sFlagsPago As String = Nothing, Optional ByVal bAdelantar As Boolean = False) As XmlDocument

      Dim xDocResult As XmlDocument = New XmlDocument
      Dim xConf As XmlDocument = New XmlDocument
      Dim xProducto As XmlDocument
      Dim lstNombreProducto As String
      Dim strXMLpago As String = String.Empty
      Dim oGSQL As New GSQL(gsConexion)
      Dim sRes As String
      Dim xConceptosPrestamo As New XmlDocument
      Dim Cuenta As String = ""
      Dim exCuentasPagos As String = ""
      Dim G As Globales = Globales.GetInstance
      Dim spprestamo As SqlParameter = New SqlParameter
      Dim XmlCuotas As New XmlDocument
      Dim xParam As New XmlDocument
      Dim XMLParamConfigPagos As String = String.Empty
      Dim xDocPagos As New XmlDocument
      Dim nodoFondo As XmlNode
      Dim seguro As Boolean = False
      Dim totalCxC As Decimal
      Dim xDocConf As New XmlDocument
      ' This lookup and the XMLConfigPagos parsing run before the Try block. A missing katios node
      ' or malformed configuration XML therefore reaches the caller as an exception, not as the
      ' 10003 error document.
      xDocConf = empresa_Configuracionv2()


      nodoFondo = xDocConf.SelectSingleNode("/RESPUESTA/katios")


      'CONFIGURACION DE PAGOS
      Dim MCVencidas As Boolean = True
      If (Not nodoFondo.Attributes("XMLConfigPagos") Is Nothing) Then
         ' The stored attribute holds no XML declaration, so one declaring iso-8859-1 is prepended
         ' to the trimmed text before it is parsed.
         XMLParamConfigPagos = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(nodoFondo.Attributes("XMLConfigPagos").InnerText)
         xDocPagos.LoadXml(XMLParamConfigPagos)
         If Not xDocPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") Is Nothing Then
            ' MCVencidas defaults to True when the MCVENC entry is absent. VALOR is converted
            ' implicitly from String to Boolean, so "True"/"False" or a number (nonzero meaning
            ' True) are accepted, and anything else throws.
            MCVencidas = xDocPagos.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value
         End If
      End If


      Dim ConceptosCuotasCelulas As New XmlDocument


      Dim xProd As New XmlDocument
      ' -1 means no TLIQ attribute was supplied. The value is handed unchanged to
      ' saldosCorteTotales.
      Dim totalliquidacionparcial As Decimal = -1
      ' sParametros must be well-formed XML with a document element. This runs outside the Try, so
      ' a parse failure propagates as an exception.
      xParam.LoadXml(sParametros)


      'INFORMACION DEL TOTAL DE LA LIQUIDACION PARCIAL
      Try
         If Not xParam.DocumentElement.SelectSingleNode("Cuotas") Is Nothing Then
            'COMPONENTE DE CUOTAS
            XmlCuotas.LoadXml(xParam.DocumentElement.SelectSingleNode("Cuotas").OuterXml)
         Else
            ' Nothing here means no Cuotas component. XmlCuotas is only passed to the non-PVAR
            ' amortization call.
            XmlCuotas = Nothing
         End If
         'TOTAL LIQUIDACION PARCIAL
         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TLIQ']") Is Nothing Then
            totalliquidacionparcial = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TLIQ']").InnerText
         End If

         'EXTRACTO
         Dim extracto As Boolean = False
         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']") Is Nothing Then
            extracto = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']").InnerText
         End If

         'TABLA DE CONCEPTOS
         Dim Amortizacion As Boolean = False
         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']") Is Nothing Then
            Amortizacion = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']").InnerText
         End If

         'MANUAL O AUTOMATICO
         Dim ManAuto As Boolean = False
         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") Is Nothing Then
            ManAuto = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText
         End If

         'Saldos Actuales
         Dim SaldosActuales As Boolean = False
         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SALDOS']") Is Nothing Then
            SaldosActuales = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SALDOS']").InnerText
         End If

         ' Manual mode forces the advance-installment loop to run. It also suppresses the summary
         ' and the balances-at-cut sections further down.
         If ManAuto Then
            bAdelantar = True
         End If

         'SE OBTIENE EL PRESTAMO A PAGAR
         Dim oPRSTM As PRSTSM
         ' A loan already held in OCPrestamo is reused as is. Otherwise a new one is built from
         ' xDoc on the caller's command.
         If Not OCPrestamo Is Nothing Then
            oPRSTM = OCPrestamo
         Else
            oPRSTM = New PRSTSM(gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, oCmdEjecutar, lError, True)
         End If

         ' Set before any amortization call so the loan object computes with or without current
         ' balances as requested.
         oPRSTM.Saldos = SaldosActuales

        'SE OBTIENE EL PRODUCTO
        If Not oPRSTM.XProductoO Is Nothing Then
            xProd = oPRSTM.XProductoO
        Else
            xProd = empresa_DProductosxFondo(oPRSTM.Producto)
        End If

        Dim nod As XmlNode = xProd.SelectSingleNode("/RESPUESTA/row")
        ' The product's PagoCuota attribute holds a PGCUOTA/PCUOTA list of per-installment
        ' concepts. Its totals keys, the CXC matching and the matured-concept handling below all
        ' depend on it. A product row without this attribute throws and ends in the 10003 error.
        ConceptosCuotasCelulas.LoadXml(nod.Attributes("PagoCuota").InnerText)

        TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Inicio")


         'FECHA DE PAGO
         Dim FechaPagoTrx As Date = xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText

         'CONCEPTOS DE COBRO DEL PRESTAMO
         xConceptosPrestamo = get_VConceptosPrestamo(oPRSTM.IdPrestamo, oCmdEjecutar)

         'validacion para la fecha ambigua de la reliquidacion 05/03/2015
         If FechaPagoTrx = CDate("2015/03/05") Then
            Dim txFech As String = ""
         End If


         Dim liquidacionanticipada As Boolean = True

         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ARET']") Is Nothing Then
            ' Early liquidation defaults to True when ARET is absent.
            liquidacionanticipada = CBool(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='ARET']").InnerText)
         End If
         ' AMR and AMRS are mandatory. If either node is missing, InnerText is read on Nothing and
         ' the Catch returns the 10003 error.
         Dim appmorarealtrx As Boolean = CBool(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText) 'Calculo de la amortizacion con mora real
         Dim appmorarealsaldos As Boolean = CBool(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText) 'Calculo de la amortizacion con mora real en saldos

         Dim nDiasPgo As Integer = -1
         Dim inicioautomatico As Integer = -1
         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
            'para el pago de adelanto
            seguro = CBool(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText) 'calculod e seguros
         End If

         'PARA EL CASO DE ADELANTO DE PROXIMA CUOTA
         inicioautomatico = getDiasCuotaCausada(xProd, seguro)
         If inicioautomatico <> -1 Then
            oPRSTM.getPeriodosCartera(oPRSTM.FechaInicial, FechaPagoTrx.AddDays(getDiasCuotaCausada(xProd, False)), nDiasPgo)
         End If

         ' Strict liquidation stays True unless a SANCIONES flag in the parameters says otherwise.
         ' It is only read from the parameters when no flags string was passed in.
         Dim LiquidacionStrict As Boolean = True

         'ARMAR FLAGS
         Dim xFlagsPago As New XmlDocument
         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Armar Flags Inicio")
         ' A Nothing string compares equal to "" in VB, so both Nothing and an empty sFlagsPago
         ' take the parameter branch.
         If sFlagsPago <> "" Then
            xFlagsPago.LoadXml(sFlagsPago)
         Else
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
               Dim bapFlags As Boolean = False
               xFlagsPago.LoadXml(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
               Dim nodeamor As XmlNode = xFlagsPago.SelectSingleNode("ATRIBUTO/FLAG[@NOMBRE='SANCIONES']")
               If Not nodeamor Is Nothing Then
                  bapFlags = True
                  LiquidacionStrict = nodeamor.Attributes("APLICA").Value
               End If
               ' Both flag shapes are accepted. When SANCIONES appears under ATRIBUTO/FLAG and
               ' also under ATRIBUTO/FLAGS/FLAG, the nested one is read last and wins.
               nodeamor = xFlagsPago.SelectSingleNode("ATRIBUTO/FLAGS/FLAG[@NOMBRE='SANCIONES']")
               If Not nodeamor Is Nothing Then
                  bapFlags = True
                  LiquidacionStrict = nodeamor.Attributes("APLICA").Value
               End If
            End If
         End If

         'NOTA: VERIFICAR SI OCPrestamo NO VIENE DECLARADO LA PRIMERA VEZ que se entra al método
         Dim xVentas As XmlDocument
         xVentas = New XmlDocument
         xVentas = prestamo_getVentas(oPRSTM.IdPrestamo)
         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx getVentas Fin")

         'SE PASAN LAS VENTAS AL FORMULARIO
         oPRSTM.xCuotaVentaPago = New XmlDocument
         ' Reloading from OuterXml gives the loan its own document instance rather than a
         ' reference to xVentas.
         oPRSTM.xCuotaVentaPago.LoadXml(xVentas.OuterXml)

         'PARA LA EVALUACION SOBRE EL PAGO 
         oPRSTM.xXMLConfigPagos = New XmlDocument
         ' Requires XMLConfigPagos in the company configuration. Without it xDocPagos stays empty,
         ' its OuterXml is an empty string, LoadXml raises, and the Catch returns the 10003 error.
         oPRSTM.xXMLConfigPagos.LoadXml(xDocPagos.OuterXml)
         Dim Amortizacion2 As XmlDocument = New XmlDocument
         Dim xFlags As New XmlDocument
         ' Normalizes the flags into a single FLAGS root. A non-empty string is loaded directly.
         ' Otherwise the direct ATRIBUTO/FLAG children are collected, or, only if there are none,
         ' the nested ATRIBUTO/FLAGS/FLAG ones. For example, ATRIBUTO ID='FLAGS' containing
         ' FLAGS/FLAG NOMBRE='X' becomes FLAGS/FLAG NOMBRE='X'. Without a FLAGS attribute, xFlags
         ' stays empty and the flag queries below match nothing.
         If Not sFlagsPago Is Nothing Then
            If sFlagsPago <> "" Then
               xFlags.LoadXml(sFlagsPago)
            Else
               If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
                  Dim bapFlags As Boolean = False
                  Dim xFlagsDOC As New XmlDocument
                  xFlagsDOC.LoadXml(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                  Dim sret As String = ""
                  Dim nodeamor As XmlNode
                  For Each nodeamor In xFlagsDOC.SelectNodes("ATRIBUTO/FLAG")
                     bapFlags = True
                     sret &= nodeamor.OuterXml
                  Next
                  If Not bapFlags Then
                     For Each nodeamor In xFlagsDOC.SelectNodes("ATRIBUTO/FLAGS/FLAG")
                        bapFlags = True
                        sret &= nodeamor.OuterXml
                     Next
                  End If
                  xFlags.LoadXml("<FLAGS>" & sret & "</FLAGS>")
                  ' sFlagsPago is ByVal, so the normalized string only changes the local copy,
                  ' which is later handed to saldosCorteTotales.
                  sFlagsPago = xFlags.OuterXml
               End If
            End If
         Else
            If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing Then
               Dim xFlagsDOC As New XmlDocument
               xFlagsDOC.LoadXml(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
               Dim sret As String = ""
               Dim bapFlags As Boolean = False
               Dim nodeamor As XmlNode
               For Each nodeamor In xFlagsDOC.SelectNodes("ATRIBUTO/FLAG")
                  bapFlags = True
                  sret &= nodeamor.OuterXml
               Next
               If Not bapFlags Then
                  For Each nodeamor In xFlagsDOC.SelectNodes("ATRIBUTO/FLAGS/FLAG")
                     bapFlags = True
                     sret &= nodeamor.OuterXml
                  Next
               End If
               xFlags.LoadXml("<FLAGS>" & sret & "</FLAGS>")
               sFlagsPago = xFlags.OuterXml
            End If
         End If
         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Armar Flags Fin")

         ' PVAR loans use the V2 amortization, which takes neither the Cuotas component nor the
         ' insurance switch.
         Select Case oPRSTM.IdTipoPrestamo
            Case "PVAR"
               Amortizacion2 = oPRSTM.getAmortizacionRealTrxV2(appmorarealtrx, appmorarealsaldos, FechaPagoTrx, oCmdEjecutar, xFlags, LiquidacionStrict, xVentas, extracto, ManAuto, Amortizacion, xParam, liquidacionanticipada)
            Case Else
               Amortizacion2 = oPRSTM.getAmortizacionRealTrx(appmorarealtrx, appmorarealsaldos, FechaPagoTrx, oCmdEjecutar, xFlags, LiquidacionStrict, xVentas, extracto, ManAuto, Amortizacion, xParam, liquidacionanticipada, XmlCuotas, seguro)
         End Select


         oPRSTM.xAmortizacionRPago = New XmlDocument

         ' The loan keeps its own parsed copy of the amortization. The later interest and renaming
         ' steps work on Amortizacion2 itself.
         oPRSTM.xAmortizacionRPago.LoadXml(Amortizacion2.OuterXml)


         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Armar cuota a pagar Inicio")
         ' The starting installment is the paid count, with a minimum of 1. For example, 0 or 1
         ' paid gives 1, and 5 paid gives 5. The cut date is the loan start date plus that many
         ' months.
         Dim numerocuota As Integer = 1
         If oPRSTM.PRSTMSSALDOS.Cpagadas > 1 Then
            numerocuota = oPRSTM.PRSTMSSALDOS.Cpagadas
         End If
         Dim fechadecorte As Date = oPRSTM.FechaInicial.AddMonths(numerocuota)


         ' Loads the product's payment rules from its xAPLPago attribute, fetching the product row
         ' on the transaction if the loan lacks it. Once loaded, the PAGOS element must exist.
         ' Usury applies only when its USURA attribute reads APLICA, case-insensitive and trimmed.
         If xProducto Is Nothing Then
            If oPRSTM.XProductoO Is Nothing Then
               oPRSTM.XProductoO = empresa_DProductosxFondoTrx(oPRSTM.Producto, oCmdEjecutar)
            End If
            If Not oPRSTM.XProductoO Is Nothing Then
               xProducto = New XmlDocument
               xProducto.LoadXml(oPRSTM.XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
         End If
         Dim UsaUsura As String = "NOAPLICA"
         If Not xProducto Is Nothing Then
            If Not xProducto.SelectSingleNode("PAGOS").Attributes("USURA") Is Nothing Then
               UsaUsura = xProducto.SelectSingleNode("PAGOS").Attributes("USURA").Value
            End If
         End If
         If UsaUsura.ToUpper.Trim = "APLICA" Then
            ' Order matters: the usury methodology runs first, then standard interest, then
            ' dynamic concepts, then renaming. All of them receive the same Amortizacion2 object,
            ' so whatever each one changes is what the later steps and armarXMLPago read.
            calcularInteresesCSMetodologiaUsura(Amortizacion2, xParam, numerocuota, fechadecorte, oPRSTM, oCmdEjecutar)
         End If


         calcularInteresesCS(Amortizacion2, xParam, numerocuota, fechadecorte, oPRSTM, oCmdEjecutar)

         calcularConceptosDinamicos(Amortizacion2, xParam, oPRSTM)
         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Reemplazar Nombres Inicio")
         reemplazarNombres(Amortizacion2)
         reemplazarNombresEncabezados(Amortizacion2)
         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Reemplazar Nombres Fin")


         'EMPIEZA A ARMAR EL XML CORRESPONDIENTE PARA LA SIMULACION 
         strXMLpago = ""
         strXMLpago = strXMLpago & "<PRESTAMO>"
         If Not ManAuto Then
            ' Only the summary's inner nodes are appended, so its own root element does not nest
            ' inside PRESTAMO.
            strXMLpago = strXMLpago & oPRSTM.generarXMLResumen(oCmdEjecutar, extracto).DocumentElement.InnerXml
         End If
         ' The CXC total starts from the capital balance. Non-capital concepts configured in
         ' PagoCuota are added to it in the loop below.
         totalCxC += oPRSTM.PRSTMSSALDOS.IMTOTAL

         'ESTA ESTRUCTURA SE IRA LLENANDO CON LOS PAGOS DE LOS CONCEPTOS DE LA CELULA POR CADA CUOTA
         For Each nod In xConceptosPrestamo.DocumentElement.SelectNodes("CONCEPTOSXFONDO")

            If Not nod.Attributes("NOMBRE") Is Nothing AndAlso Not nod.Attributes("SIGLA") Is Nothing Then
               ' The loan's names are trimmed and upper-cased before matching but the
               ' configuration's are not, so PCUOTA NOMBRE and SIGLA must already be upper case to
               ' match.
               If ConceptosCuotasCelulas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & nod.Attributes("NOMBRE").Value.Trim.ToUpper & "' and @SIGLA='" & nod.Attributes("SIGLA").Value.Trim.ToUpper & "']") Is Nothing = False Then
                  Select Case nod.Attributes("NOMBRE").Value
                     Case "CAPITAL"
                        ' Capital is always written with the literal name CAPITAL and sign C,
                        ' whatever SIGLA the concept carries.
                        exCuentasPagos = exCuentasPagos + "<CUENTA NOMBRE='" & "CAPITAL" & "' SIGLA='" & "C" & "' VALOR='" & oPRSTM.PRSTMSSALDOS.IMTOTAL & "' PAGO='" & 0 & "' NSALDO='" & oPRSTM.PRSTMSSALDOS.IMTOTAL & "' />"
                     Case Else
                        exCuentasPagos = exCuentasPagos + "<CUENTA NOMBRE='" & nod.Attributes("NOMBRE").Value & "' SIGLA='" & nod.Attributes("SIGLA").Value & "' VALOR='" & nod.Attributes("TOTAL").Value & "' PAGO='" & 0 & "' NSALDO='" & nod.Attributes("TOTAL").Value & "' />"
                        totalCxC += nod.Attributes("TOTAL").Value
                  End Select

               Else
                  If nod.Attributes("NOMBRE").Value.Contains("CXC") AndAlso nod.Attributes("NOMBRE").Value.Trim.ToUpper <> "CXCSF" Then
                     exCuentasPagos = exCuentasPagos + "<CUENTA NOMBRE='" & nod.Attributes("NOMBRE").Value & "' SIGLA='" & nod.Attributes("SIGLA").Value & "' VALOR='" & nod.Attributes("TOTAL").Value & "' PAGO='" & 0 & "' NSALDO='" & nod.Attributes("TOTAL").Value & "'/>"
                  End If

               End If

            Else

               If nod.Attributes("NOMBRE").Value.Contains("CXC") AndAlso nod.Attributes("NOMBRE").Value.Trim.ToUpper <> "CXCSF" Then
                  exCuentasPagos = exCuentasPagos + "<CUENTA NOMBRE='" & nod.Attributes("NOMBRE").Value & "' SIGLA='" & nod.Attributes("SIGLA").Value & "' VALOR='" & nod.Attributes("TOTAL").Value & "' PAGO='" & 0 & "' NSALDO='" & nod.Attributes("TOTAL").Value & "'/>"
               End If

            End If

         Next

         'CONCEPTOS DEL PRESTAMO 
         Cuenta = Cuenta & "<CXC TOTAL='" & totalCxC & "'>"

         'CUENTAS CONCEPTOS DEL PAGO PARTE QUE NO ES CUOTAS
         Cuenta = Cuenta & exCuentasPagos

         ' The CXC TOTAL attribute is written before its children but after the loop, so it
         ' includes every configured concept summed above.
         Cuenta = Cuenta & "</CXC>"
         strXMLpago = strXMLpago & Cuenta


         'SACA LAS CUOTAS A PAGAR QUE SI SE PUEDE 
         'UNA CUOTA POR CADA CICLO

         Dim xCuotaPagos As String = String.Empty
         ' The header is built as an open attribute string. Totals are appended only after every
         ' installment has been rendered, because armarXMLPago accumulates them ByRef-style into
         ' the counters passed to it.
         Dim xCuotaEncabezado As String = " <CUOTAAPAGAR "

         Dim dTotalCuota As Double = 0
         Dim dTotalCuotasMora As Double = 0
         Dim dTotalValor As Decimal
         Dim dTotalValorMora As Decimal
         Dim dTotalDiasMora As Decimal
         Dim dTotalDiasTotales As Decimal
         Dim dTotalOtrosCargos As Double
         Dim bCorriente As Boolean = True

         ' One accumulator per configured concept, keyed dTotal + NOMBRE + "-" + CORRIENTE. For
         ' example, NOMBRE INTERESES with CORRIENTE 1 gives dTotalINTERESES-1, plus
         ' dTotalINTERESESMAD-1 when MADURADA is 1. A duplicate NOMBRE/CORRIENTE pair in PagoCuota
         ' makes Add throw.
         Dim dTotales As New Dictionary(Of String, Double)
         Dim dTotalesMora As New Dictionary(Of String, Double)
         For Each nodesecC As XmlNode In ConceptosCuotasCelulas.SelectNodes("PGCUOTA/PCUOTA")
            dTotales.Add("dTotal" & nodesecC.Attributes("NOMBRE").Value & "-" & nodesecC.Attributes("CORRIENTE").Value, 0)
            If Not nodesecC.Attributes("MADURADA") Is Nothing Then
               If nodesecC.Attributes("MADURADA").Value = "1" Then
                  dTotales.Add("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value, 0)
               End If
            End If
         Next
         'DEFINICION DE LOS TOTALES DE LOS CONCEPTOS DE MORA
         For Each nodflagFMR As XmlNode In xFlags.SelectNodes("FLAGS/FLAG[@TIPO='CUOTA']")
            If nodflagFMR.Attributes("NOMBRE").Value <> "CAPITAL" Then
               If Not ConceptosCuotasCelulas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & nodflagFMR.Attributes("NOMBRE").Value & "' and @REGLA='MORA']") Is Nothing Then
                  Dim nodM As XmlNode = ConceptosCuotasCelulas.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & nodflagFMR.Attributes("NOMBRE").Value & "' and @REGLA='MORA']")
                  If Not nodflagFMR.Attributes("MORA") Is Nothing Then
                     dTotalesMora.Add("I" & nodM.Attributes("SIGLA").Value & "TOTAL", 0)
                  End If

               End If
            End If
         Next

         ' A nonzero current balance means there is a pending overdue/current installment. It is
         ' rendered first, the counter moves on, and bCorriente records that the current
         ' installment was already taken.
         If oPRSTM.PRSTMSSALDOS.SCActual <> 0 Then
            'Cuotas de mora + corriente
            xCuotaPagos &= armarXMLPago(Amortizacion2, numerocuota, oPRSTM, dTotalCuota, dTotalCuotasMora, dTotalValor, dTotalValorMora, dTotalDiasMora, dTotalDiasTotales, dTotales, dTotalesMora, xParam, False)
            numerocuota = numerocuota + 1
            bCorriente = False
         End If


         ' The cut date is recomputed for the advanced counter so the catch-up loop compares
         ' against the next installment.
         fechadecorte = oPRSTM.FechaInicial.AddMonths(numerocuota)
         ' Matured-concept keys are re-ensured around every armarXMLPago call. This guarantees
         ' they exist for the header, whatever that call does to the dictionary.
         For Each nodesecC As XmlNode In ConceptosCuotasCelulas.SelectNodes("PGCUOTA/PCUOTA[@MADURADA='1']")
            If Not dTotales.ContainsKey("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value) Then
               dTotales.Add("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value, 0)
            End If
         Next

         'validacion para el siguiente ciclo si paga mas de una cuota
         While DateDiff(DateInterval.Day, fechadecorte, FechaPagoTrx) > 0

            ' While the payment date is past the cut date, each later installment is rendered only
            ' if the current amortization has it in state 1, 3 or 4. The counter still advances
            ' when no such node exists. For example, a payment 10 days after the third month's cut
            ' date renders installment 3, and stops once the cut date reaches or passes the
            ' payment date.
            Dim nodfm As XmlNode = Amortizacion2.SelectSingleNode("PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota='" & numerocuota & "' and (@Estado='3' or @Estado='1' or  @Estado='4' )]")
            'NO SE PUEDE IDENTIFICAR EL DIA EN EL QUE INICIA PUEDE SER MESES ADELANTE
            If (Not nodfm Is Nothing) Then
               xCuotaPagos &= armarXMLPago(Amortizacion2, numerocuota, oPRSTM, dTotalCuota, dTotalCuotasMora, dTotalValor, dTotalValorMora, dTotalDiasMora, dTotalDiasTotales, dTotales, dTotalesMora, xParam, False)
            End If
            numerocuota = numerocuota + 1
            fechadecorte = oPRSTM.FechaInicial.AddMonths(numerocuota)
            bCorriente = False

            For Each nodesecC As XmlNode In ConceptosCuotasCelulas.SelectNodes("PGCUOTA/PCUOTA[@MADURADA='1']")
               If Not dTotales.ContainsKey("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value) Then
                  dTotales.Add("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value, 0)
               End If
            Next
         End While
         For Each nodesecC As XmlNode In ConceptosCuotasCelulas.SelectNodes("PGCUOTA/PCUOTA[@MADURADA='1']")
            If Not dTotales.ContainsKey("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value) Then
               dTotales.Add("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value, 0)
            End If
         Next
         ' With MCVencidas on, a loan with nothing paid that is still at installment 1 always
         ' renders that installment. Otherwise, if no overdue installment was rendered, the
         ' counter first steps past the current one.
         If MCVencidas Then
            If oPRSTM.PRSTMSSALDOS.Cpagadas = 0 AndAlso numerocuota = 1 Then
               xCuotaPagos &= armarXMLPago(Amortizacion2, numerocuota, oPRSTM, dTotalCuota, dTotalCuotasMora, dTotalValor, dTotalValorMora, dTotalDiasMora, dTotalDiasTotales, dTotales, dTotalesMora, xParam, False)
            Else
               If bCorriente Then
                  numerocuota = numerocuota + 1
                  fechadecorte = oPRSTM.FechaInicial.AddMonths(numerocuota)
               End If
               'PARA EL PAGO DE CORRIENTES QUE NO TIENE SALDO DE MORA
               If FechaPagoTrx <= (oPRSTM.FechaInicial.AddMonths(numerocuota - 1)) AndAlso Not oPRSTM.PRSTMSSALDOS.Cpagadas = 0 Then
               Else
                  xCuotaPagos &= armarXMLPago(Amortizacion2, numerocuota, oPRSTM, dTotalCuota, dTotalCuotasMora, dTotalValor, dTotalValorMora, dTotalDiasMora, dTotalDiasTotales, dTotales, dTotalesMora, xParam, False)
               End If

            End If
            ' Advances past the installment just considered even when it was skipped, so the
            ' advance loop starts after it.
            numerocuota += 1

         Else
            'PARA EL PAGO INICIAL Y QUE SON 0 (CERO) NO SE GIRARAN COMO PAGO
            If DateDiff(DateInterval.Day, fechadecorte, FechaPagoTrx) = 0 Then
               xCuotaPagos &= armarXMLPago(Amortizacion2, numerocuota, oPRSTM, dTotalCuota, dTotalCuotasMora, dTotalValor, dTotalValorMora, dTotalDiasMora, dTotalDiasTotales, dTotales, dTotalesMora, xParam, False)
               numerocuota += 1
            End If
         End If

         For Each nodesecC As XmlNode In ConceptosCuotasCelulas.SelectNodes("PGCUOTA/PCUOTA[@MADURADA='1']")
            If Not dTotales.ContainsKey("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value) Then
               dTotales.Add("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value, 0)
            End If
         Next
         'PARA EL CASO DE PAGO ADELANTADO
         If nDiasPgo > 0 Or bAdelantar Then
            If bAdelantar Then
               nDiasPgo = numerocuota + 1
            End If
            For i As Integer = numerocuota To nDiasPgo
               xCuotaPagos &= armarXMLPago(Amortizacion2, numerocuota, oPRSTM, dTotalCuota, dTotalCuotasMora, dTotalValor, dTotalValorMora, dTotalDiasMora, dTotalDiasTotales, dTotales, dTotalesMora, xParam, False)
               numerocuota += 1
               For Each nodesecC As XmlNode In ConceptosCuotasCelulas.SelectNodes("PGCUOTA/PCUOTA[@MADURADA='1']")
                  If Not dTotales.ContainsKey("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value) Then
                     dTotales.Add("dTotal" & nodesecC.Attributes("NOMBRE").Value & "MAD-" & nodesecC.Attributes("CORRIENTE").Value, 0)
                  End If
               Next
            Next
         End If


         Dim sumcapital As Double
         ' With insurance payment on, the capital of every amortization installment from the
         ' counter onward is added to TotalCuota. The XPath >= converts the NoCuota attribute and
         ' the quoted literal to numbers before comparing.
         If seguro Then
            Dim xPAth1 As XPath.XPathExpression
            Dim xNavigator1 As XPath.XPathNavigator
            xNavigator1 = Amortizacion2.CreateNavigator()
            xPAth1 = xNavigator1.Compile("sum(//AmortizacionAlDia/Cuota[@NoCuota>='" & numerocuota & "']/@Capital)")
            sumcapital = xNavigator1.Evaluate(xPAth1)
            dTotalCuota += sumcapital
         End If

         'EL TOTAL DE CTUOTAS
         xCuotaEncabezado &= " TotalCuotasMora= """ & dTotalCuotasMora & """"

         ' Turns each key into a header attribute name. For example, dTotalINTERESES-1 becomes
         ' TotalINTERESES, then totalintereses, then intereses, then Intereses, and finally the
         ' special case Interes, giving TotalInteres. A matured key such as dTotalSEGUROMAD-0
         ' becomes TotalSeguromad.
         For Each sClave As String In dTotales.Keys
            Dim sClaveBase As String = sClave.Split("-"c)(0)
            Dim sConcepto As String = sClaveBase.Substring(1, sClave.Split("-"c)(0).Length - 1).ToLower.Trim
            ' Replace removes every occurrence of "total", including any inside the concept name
            ' itself.
            sConcepto = sConcepto.Replace("total", "")
            sConcepto = CStr(sConcepto.First).ToUpper & sConcepto.Substring(1)

            If sConcepto.ToUpper.Trim = "INTERESES" Then
               sConcepto = "Interes"
            End If

            xCuotaEncabezado &= " Total" & sConcepto & "= """ & dTotales(sClave) & """"
            ' The part after the dash is the concept's CORRIENTE value. Concepts whose value
            ' converts to False, such as "0", are also summed into TotalOtrosCargos.
            If Not CBool(sClave.Split("-"c)(1)) Then
               dTotalOtrosCargos += dTotales(sClave)
            End If

         Next

         For Each sClave As String In dTotalesMora.Keys
            Dim sConcepto As String = sClave.ToUpper.Replace("TOTAL", "")
            sConcepto = sConcepto.Substring(1, sConcepto.Length - 1)
            xCuotaEncabezado &= " TotalValorMora" & sConcepto & "= """ & dTotalesMora(sClave) & """"

         Next
         xCuotaEncabezado &= " TotalValorMora= """ & dTotalDiasMora & """"
         xCuotaEncabezado &= " TotalDiasMora= """ & dTotalDiasTotales & """"


         xCuotaEncabezado &= " TotalOtrosCargos= """ & dTotalOtrosCargos & """"
         ' TotalCuota is the last attribute and also closes the CUOTAAPAGAR start tag. The
         ' installment entries follow it, then the closing tag.
         xCuotaEncabezado &= " TotalCuota= """ & dTotalCuota & """ >"

         xCuotaPagos &= "</CUOTAAPAGAR>"

         strXMLpago = strXMLpago & xCuotaEncabezado & xCuotaPagos

         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Armar cuota a pagar Fin")
         If extracto Then
            TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Agregar estructura de extracto Inicio")
            ' The statement option appends the day-to-date amortization table after the
            ' installments.
            strXMLpago = strXMLpago & Amortizacion2.SelectSingleNode("PRESTAMO/AmortizacionAlDia").OuterXml
            TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Agregar estructura de extracto Fin")
         End If

         If Amortizacion Then
            ' The amortization option appends the initial amortization table.
            strXMLpago = strXMLpago & Amortizacion2.SelectSingleNode("PRESTAMO/AmortizacionInicial").OuterXml
         End If

         strXMLpago = strXMLpago & "</PRESTAMO>"


         Dim xDocFinal As New XmlDocument
         ' The assembled string goes through reemplazarCaracteresXML before parsing, because
         ' concept names and values were concatenated into attributes unescaped.
         xDocFinal.LoadXml(reemplazarCaracteresXML(strXMLpago))


         Dim xProduct As XmlDocument
         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Aplicacion de usura Inicio")

         ' Repeats the product lookup so usury can be applied to the finished document. The
         ' earlier usury step only adjusted interest inside the amortization.
         If xProduct Is Nothing Then
            If oPRSTM.XProductoO Is Nothing Then
               oPRSTM.XProductoO = empresa_DProductosxFondoTrx(oPRSTM.Producto, oCmdEjecutar)
            End If
            If Not oPRSTM.XProductoO Is Nothing Then
               xProduct = New XmlDocument
               xProduct.LoadXml(oPRSTM.XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
         End If
         Dim UsaU As String = "NOAPLICA"
         If Not xProduct Is Nothing Then
            If Not xProduct.SelectSingleNode("PAGOS").Attributes("USURA") Is Nothing Then
               UsaU = xProduct.SelectSingleNode("PAGOS").Attributes("USURA").Value
            End If
         End If

         If UsaU.ToUpper.Trim = "APLICA" Then
            oPRSTM.calcularUsura(xDocFinal, oCmdEjecutar, lError)
         End If

         TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Aplicacion de usura Fin")


         'SE LLENAN LOS SALDOS
         '#########################################################################################################
         If Not ManAuto Then
            TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx SaldosCorteTotales Inicio")
            Dim Saldoscorte As New XmlDocument
            Saldoscorte.LoadXml(saldosCorteTotales(xDocFinal, FechaPagoTrx, oPRSTM, Amortizacion2, sParametros, sFlagsPago, oCmdEjecutar, totalliquidacionparcial))
            ' sSaldosCuota is ByRef but filled only when the caller passed a non-Nothing string. A
            ' caller wanting the balances must pass something like an empty string to opt in.
            If Not sSaldosCuota Is Nothing Then
               sSaldosCuota = Saldoscorte.OuterXml
            End If

            'se agrega las cuentas de saldos
            xDocFinal.DocumentElement.AppendChild(xDocFinal.ImportNode(Saldoscorte.DocumentElement, True))
            TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx SaldosCorteTotales Fin")
         End If


         'SE AGREGA EL COMPONENTE DE VENTAS A LA RESPUESTA
         cargarXMLVentas(oPRSTM.IdPrestamo, xDocFinal, xVentas)

         'SE LE APLICA EL XML DE LOS FLAGS PARA QUE SOLO DEVUELBAN
         'los que piden
         aplicaConceptosSegunFLAGS(xDocFinal, xParam)

         If Not xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SIM']") Is Nothing Then
            TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Aplicar simulacion Inicio")
            ' When SIM is true, the simulation built from the finished statement is returned
            ' instead. The closing trace below is then not written.
            If CBool(xParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SIM']").InnerText) Then
               Dim xDocFinal2 As New XmlDocument
               Dim sTempSim As String
               sTempSim = oPRSTM.simulacion(xDocFinal, xParam, False, False, False, "", "", xDoc, "", False, oCmdEjecutar, lError)
               xDocFinal2.LoadXml(reemplazarCaracteresXML(sTempSim))
               Return xDocFinal2
            End If
            TRACE.we7Trace.GetInstance.escribir(1, "Libranza " & oPRSTM.Ctivo, "get_OPrestamoPagoTrx Aplicar simulacion Fin")
         End If
         Return xDocFinal

      Catch ex As Exception
         ' Every failure inside the Try, including missing mandatory attributes and XML parse
         ' errors, becomes error 10003 carrying the exception message. lError is not set on this
         ' path.
         Return G.ArmarRtaError("10003", ex.Message)
      End Try

   End Function


End Class
