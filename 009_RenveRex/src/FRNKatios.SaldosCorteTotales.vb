' Computes a loan's balances at a cutoff date and returns them as one XML string: a SALDOSCORTE
' element whose attributes hold capital, arrears, receivables, end-of-term interest, insurance,
' guarantee and reimbursement figures, and whose content comes from getXMLLiquidacion. The product
' row supplies four embedded XML configurations (PagoCuota, PagoTotal, Pagos, xAPLPago); the loan
' XML supplies header balances and the CUOTAAPAGAR installments; sParametros and sFlags switch
' parts of the calculation on or off. The concept dictionaries are seeded from PagoCuota and
' PagoTotal before the installment loop fills them, and the loop's results then feed a strictly
' additive build-up of dValorTotal and dSaldoCorriente. The same dictionaries are handed unchanged
' to getXMLLiquidacion at the end, so any key added or removed here changes that section too.
Imports System.Xml
Imports System.Data.SqlClient
Imports PrisaDex

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the finished XML text. sParametros is loaded with LoadXml unconditionally, so it
    ''' must hold a well-formed document whose root has ATRIBUTO children (PARAMETROS, PGTO,
    ''' SegFinales, IntFinales, Capital are read by ID). sFlags is optional and only parsed when
    ''' non-empty. Without oCmdEjecutar the per-loan concept totals are not fetched, so
    ''' dTotalConceptos stays 0 and CXCIAGenerados falls back to 0. A dTasaLiquidacion of -1 keeps
    ''' the fixed default rates used by the INTERESDIF calculation.
    ''' </summary>
    Public Function saldosCorteTotales(ByVal xDocPrestamo As XmlDocument, ByVal FechaCorte As DateTime, ByVal oPrestamo As PRSTSM, Optional ByVal xAmortizacion As XmlDocument = Nothing, Optional ByVal sParametros As String = "", Optional ByVal sFlags As String = "", Optional ByVal oCmdEjecutar As SqlCommand = Nothing, Optional ByVal dTasaLiquidacion As Decimal = -1) As String
        Dim SaldosCorte As String = String.Empty
        Dim dSCapital As Double = 0
        Dim dValorMoraTotal As Double = 0
        Dim dSaldoCapitalFecha As Double = 0
        Dim dCuotaMes As Double = 0
        Dim dOtrosConceps As Double = 0
        Dim dcxcint As Double = 0
        Dim dSeguroFinales As Double = 0
        ' Fixed fraction applied to calcularCapitalInicial(False) when the SCOMPLEMENTARIOS
        ' concept is active; for a result of 10,000,000 this gives 593,000, which is rounded and
        ' added to the total and to OtrosConceptos.
        Dim dPorcentajeComplementarios As Double = 0.0593
        Dim dCapitalIntFinal As Double = 0
        ' Fixed fraction of CapitalInicial used as the starting guarantee amount; with 10,000,000
        ' of initial capital it gives 232,000 before the per-installment guarantee already paid is
        ' subtracted.
        Dim dPorcentajeAval As Double = 0.0232
        Dim dValorMoraOtros As Double = 0
        Dim dIntFinales As Double = 0

        'Flags de parametros (posicion 1 a 7)
        Dim bFlagCXC As Boolean = True
        ' Every flag starts True and can only be switched off, never back on, by an "F" in its
        ' position of the PARAMETROS string. CXC gates adding receivables, arrears-other and
        ' ISTOTAL; SegFinales gates end insurance; IntFinales gates end-of-term interest;
        ' ValorMora zeroes the ValorMora* attributes; CapitalCuotaMes gates SaldoCapitalCuotaMes;
        ' IntAnticipados gates the anticipated-interest figures.
        Dim bFlagSegFinales As Boolean = True
        Dim bFlagIntFinales As Boolean = True
        Dim bFlagValorMora As Boolean = True
        Dim bFlagParametro5 As Boolean = True
        Dim bFlagCapitalCuotaMes As Boolean = True
        Dim bFlagIntAnticipados As Boolean = True

        Dim sMetodoMora As String
        ' Default payment methodology; it is replaced by the METODOLOGIAPAGOTOTAL attribute of
        ' xAPLPago when present. Only "CUOTAMES" and "INTFINALES" are branched on anywhere below;
        ' any other value skips every methodology-specific block.
        Dim tipoPagoTotal As String = "CUOTAMES"
        Dim dCapitalPagadas As Decimal
        Dim dValorTotal As Double
        Dim sIntFinales As String = ""
        Dim dcapital As Decimal
        Dim dInteres As Decimal
        Dim dAporte As Decimal
        Dim dSeguros As Decimal
        Dim dAval As Decimal
        Dim dValorMoraC As Decimal
        Dim dValorMoraS As Decimal

        Dim xDocCuotaAnterior As New XmlDocument
        Dim xValoresAnticipado As XmlDocument
        Dim xDocProductoFondo As XmlDocument
        Dim conceptosPagoTotal As XmlDocument
        Dim xDocFlags As New XmlDocument
        Dim xNodoCuota As XmlNode
        Dim xNodoProducto As XmlNode
        Dim xDocCargosPago As XmlDocument
        Dim xDocPagos As XmlDocument
        Dim conceptosPagoTotal2 As XmlDocument
        Dim xDocParametros As XmlDocument
        Dim xDocProducto As XmlDocument
        Dim xDocAPLPago As New XmlDocument
        Dim xDocConceptosPrestamo As XmlDocument = Nothing

        Dim valorAval As Decimal = 0
        Dim dDevolucionAval As Decimal = 0
        Dim dValorIDiferir As Decimal = 0
        Dim dValoresComplementarios As Decimal = 0
        Dim dValorGLC As Decimal = 0
        ' Sentinel -1 means no installment capital was captured; it is turned into 0 just before
        ' output so the attribute never shows -1.
        Dim dSaldoCapitalCuotaMes As Decimal = -1
        Dim dOtrosDescuentos As Double = 0

        Dim bAplicaCuota As Boolean
        Dim dcxcAnticipado As Decimal
        Dim dReintegroExcedente As Decimal
        Dim dIntereseAnticipados As Decimal
        Dim dTotalReintegros As Decimal
        Dim dValorMinimoPagoTotal As Decimal
        Dim dFechaInteresFinal As Date
        Dim NodoFechaVencimiento As Date
        Dim dValorMinimoCuota As Decimal
        Dim dRangoFin As Decimal
        Dim dRangoInicio As Decimal
        Dim dRangoValor As Decimal

        Dim bIsPagoTotal As Boolean
        Dim iFlagDevolucionAval As Boolean
        Dim bCuotaActual As Boolean
        Dim flagCuotaActual As Boolean
        Dim bCuotasProcesadas As Boolean

        Dim dcxpint As Double
        Dim dDiasCXCA As Double
        Dim dDiasCXPA As Double
        Dim dInteresCuotaAnterior As Double
        Dim dInteresFinal As Double
        Dim dCXPIntIniXReintegrar As Double
        Dim dTotalOtros As Double
        Dim dSaldoCapital As Double
        Dim dSaldoFavor As Double
        Dim dSaldoCorriente As Double
        Dim dTasaEA As Double

        Dim iDiasDesembolso As Integer
        Dim iDiasIncorporacion As Integer
        Dim iDiasAnticipados As Integer
        Dim iMesesCorteMes As Integer
        Dim iDiasMora As Integer
        Dim iCuotasTranscurridas As Integer
        Dim iPeriodos As Integer
        Dim iCuotasPagadas As Integer

        Dim dCapitalMora As Decimal
        Dim dValorAportes As Decimal
        Dim dValorAvalMora As Decimal
        Dim dInteresReajuste As Decimal
        Dim dInteresIniciales As Decimal
        Dim dValorSeguro As Decimal
        Dim dValorInteresMora As Decimal
        Dim dTotalConceptos As Decimal
        Dim dInteresDiario As Decimal
        Dim dValorMoraCapital As Decimal
        Dim dTasaInteres As Decimal
        Dim dIntFinalesCorte As Decimal

        Dim fechaMes As Date
        Dim fechaMesSinco As Date
        Dim dFechaMesCorteEvaluacion As Date
        Dim dFechaMesEvaluacion As Date

        Dim sCalculoFinanciero As String
        Dim oDays360 As Days360

        ' The flags document is loaded only for a non-empty string; an unloaded document has an
        ' empty OuterXml, which is what makes the DEVOLUCIONAVAL flag check below skip cleanly.
        If Not sFlags = "" Then
            xDocFlags.LoadXml(sFlags)
        End If

        ' aConceptos holds "NOMBRE-SIGLA" pairs in upper case from PagoCuota and is the filter for
        ' which per-loan concept totals count. dPagosActivosValores collects amounts from
        ' installments whose Estado is 5 or 3, dcargosValoresMora from installments whose Estado
        ' is 4, and dcargosValores the PagoTotal charges; all three plus dCXCDicionario are passed
        ' to getXMLLiquidacion.
        Dim aConceptos As New List(Of String)
        Dim dPagosActivosValores As New Dictionary(Of String, Decimal)
        Dim dcargosValoresMora As New Dictionary(Of String, Decimal)
        Dim dcargosValores As New Dictionary(Of String, Decimal)
        Dim dCXCDicionario As New Dictionary(Of String, Decimal)
        ' dDefaultMora keeps, per extra concept, the value from the last processed installment
        ' (assigned), while dDefaultCXC sums it over all processed installments (added); their
        ' difference is the arrears of that concept excluding the current installment.
        ' dDefaultCargos sums each ValorMora* attribute and each key is written out verbatim as an
        ' attribute name.
        Dim dDefaultMora As New Dictionary(Of String, Decimal)
        Dim dDefaultCXC As New Dictionary(Of String, Decimal)
        Dim dDefaultCargos As New Dictionary(Of String, Decimal)
        xDocCargosPago = New XmlDocument
        conceptosPagoTotal2 = New XmlDocument
        dSaldoCapital = 0
        bFlagIntAnticipados = True
        dcxpint = 0
        dDiasCXPA = 0
        dDiasCXCA = 0
        iPeriodos = 0
        dTotalOtros = 0
        ' Running totals of ValorMoraC and ValorMoraS across processed installments, written out
        ' as CXPInteresCorriente and CXPInteresSeguro; a key that was never added produces '0'
        ' instead.
        Dim ConceptoCargoValores As New Hashtable

        ' Per-loan concept totals are only queried when a command object is supplied; otherwise
        ' xDocConceptosPrestamo stays Nothing and every block that reads it takes its empty path.
        If oCmdEjecutar IsNot Nothing Then
            xDocConceptosPrestamo = CType(get_VConceptosPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar), XmlDocument)
        End If
        dTotalConceptos = 0

        ' xDocProducto is used only to read the Pagos rules; it is the cached product document
        ' when the loan carries one, otherwise it is fetched through the caller's command.
        If oPrestamo.XProductoO Is Nothing Then
            xDocProducto = empresa_DProductosxFondoTrx(oPrestamo.Producto, oCmdEjecutar)
        Else
            xDocProducto = oPrestamo.XProductoO
        End If
        sCalculoFinanciero = getConfiguracionCalculoFinanciero()
        conceptosPagoTotal = New XmlDocument
        xDocProductoFondo = New XmlDocument
        iFlagDevolucionAval = False
        ' xDocProductoFondo supplies PagoCuota, PagoTotal and xAPLPago; when the loan carries
        ' XProductoO both variables refer to that same document, otherwise it is fetched without
        ' the command.
        If oPrestamo.XProductoO IsNot Nothing Then
            xDocProductoFondo = oPrestamo.XProductoO
        Else
            xDocProductoFondo = empresa_DProductosxFondo(oPrestamo.Producto)
        End If

        ' The /RESPUESTA/row node and its PagoCuota attribute are required; the attribute holds
        ' XML text, loaded twice because conceptosPagoTotal is overwritten with PagoTotal below
        ' while xDocCargosPago keeps the installment concepts for the whole method.
        xNodoProducto = xDocProductoFondo.SelectSingleNode("/RESPUESTA/row")
        conceptosPagoTotal.LoadXml(xNodoProducto.Attributes("PagoCuota").InnerText)
        xDocCargosPago.LoadXml(xNodoProducto.Attributes("PagoCuota").InnerText)

        ' Each PCUOTA with both NOMBRE and SIGLA seeds a zero entry under its upper-cased name.
        ' Dictionary.Add raises ArgumentException on a repeated key, so names must be unique
        ' within PagoCuota. Concepts whose REGLA is "MORA" also get a zero receivable entry.
        For Each xNodoPCuota As XmlNode In xDocCargosPago.SelectNodes("PGCUOTA/PCUOTA")
            If xNodoPCuota.Attributes("NOMBRE") IsNot Nothing AndAlso xNodoPCuota.Attributes("SIGLA") IsNot Nothing Then
                aConceptos.Add(xNodoPCuota.Attributes("NOMBRE").Value.Trim().ToUpper() & "-" & xNodoPCuota.Attributes("SIGLA").Value.Trim().ToUpper())
                dPagosActivosValores.Add(xNodoPCuota.Attributes("NOMBRE").Value.Trim().ToUpper(), 0)
                dcargosValoresMora.Add(xNodoPCuota.Attributes("NOMBRE").Value.Trim().ToUpper(), 0)
                If xNodoPCuota.Attributes("REGLA") IsNot Nothing AndAlso xNodoPCuota.Attributes("REGLA").Value = "MORA" Then
                    dCXCDicionario.Add(xNodoPCuota.Attributes("NOMBRE").Value.Trim().ToUpper(), 0)
                End If
            End If
        Next

        ' Sums the TOTAL of every per-loan concept whose name and sigla pair appears in PagoCuota,
        ' excluding CAPITAL, into dTotalConceptos, and merges the same amount into dCXCDicionario.
        ' The merge uses the trimmed name as it appears in the data, without upper-casing, so it
        ' only adds to a seeded entry when the name is already upper case; otherwise a new key is
        ' created.
        If xDocConceptosPrestamo IsNot Nothing Then
            If xDocConceptosPrestamo.DocumentElement IsNot Nothing Then
                For Each xNodoConceptoFondo As XmlNode In xDocConceptosPrestamo.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                    If xNodoConceptoFondo.Attributes("SIGLA") IsNot Nothing AndAlso xNodoConceptoFondo.Attributes("NOMBRE") IsNot Nothing Then
                        If xNodoConceptoFondo.Attributes("NOMBRE").Value.Trim().ToUpper() <> "CAPITAL" AndAlso aConceptos.Contains(xNodoConceptoFondo.Attributes("NOMBRE").Value.Trim().ToUpper() & "-" & xNodoConceptoFondo.Attributes("SIGLA").Value.Trim().ToUpper()) Then
                            dTotalConceptos += CDec(xNodoConceptoFondo.Attributes("TOTAL").Value)
                            If dCXCDicionario.ContainsKey(xNodoConceptoFondo.Attributes("NOMBRE").Value.Trim()) Then
                                dCXCDicionario(xNodoConceptoFondo.Attributes("NOMBRE").Value.Trim()) += CDec(xNodoConceptoFondo.Attributes("TOTAL").Value)
                            Else
                                dCXCDicionario.Add(xNodoConceptoFondo.Attributes("NOMBRE").Value.Trim(), CDec(xNodoConceptoFondo.Attributes("TOTAL").Value))
                            End If
                        End If
                    End If
                Next
            End If
        End If

        xDocParametros = New XmlDocument
        ' From here on xDocParametros.DocumentElement is dereferenced without checks, so the root
        ' element must exist.
        xDocParametros.LoadXml(sParametros)
        xNodoProducto = xDocProductoFondo.SelectSingleNode("/RESPUESTA/row")
        ' PagoTotal is loaded twice: conceptosPagoTotal drives every charge decision in this
        ' method, conceptosPagoTotal2 is only passed to getXMLLiquidacion. Both go through the
        ' same rule selection.
        conceptosPagoTotal.LoadXml(xNodoProducto.Attributes("PagoTotal").InnerText)
        conceptosPagoTotal2.LoadXml(xNodoProducto.Attributes("PagoTotal").InnerText)

        ' PagoTotal may contain several nested PGTOTAL variants; when validarReglasPagoTotal
        ' accepts one for these parameters and this loan, the whole document is reloaded with that
        ' variant's outer XML, so later lookups such as PGTOTAL/PTOTAL read only the selected
        ' variant.
        For Each xNodoRegla As XmlNode In conceptosPagoTotal.SelectNodes("/PGTOTAL/PGTOTAL")
            If validarReglasPagoTotal(xDocParametros, oPrestamo, oCmdEjecutar, xNodoRegla) Then
                conceptosPagoTotal.LoadXml(xNodoRegla.OuterXml)
            End If
        Next

        For Each xNodoRegla2 As XmlNode In conceptosPagoTotal2.SelectNodes("/PGTOTAL/PGTOTAL")
            If validarReglasPagoTotal(xDocParametros, oPrestamo, oCmdEjecutar, xNodoRegla2) Then
                conceptosPagoTotal2.LoadXml(xNodoRegla2.OuterXml)
            End If
        Next

        ' Seeds a zero entry for every PagoTotal charge by upper-cased name; as with PagoCuota, a
        ' repeated NOMBRE would raise on Add.
        For Each xNodoPTotal As XmlNode In conceptosPagoTotal.SelectNodes("PGTOTAL/PTOTAL")
            If xNodoPTotal.Attributes("NOMBRE") IsNot Nothing Then
                dcargosValores.Add(xNodoPTotal.Attributes("NOMBRE").Value.Trim().ToUpper(), 0)
            End If
        Next

        ' INTFINAL's VALOR, read only when ACTIVO parses as True, selects the rate used for
        ' end-of-term interest; "@TASAMAXIMA" and "@TASAORIGINACION" are the recognised values,
        ' anything else keeps the loan's own rate.
        If conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']") IsNot Nothing Then
            If CBool(conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']").Attributes("ACTIVO").Value) AndAlso conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']").Attributes("VALOR") IsNot Nothing Then
                sIntFinales = conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTFINAL']").Attributes("VALOR").Value
            End If
        End If

        ' Reads the APLICA attribute of the DEVOLUCIONAVAL flag of type TOTAL through CBool; a
        ' missing flag or attribute leaves the refund switch False.
        If Not xDocFlags.OuterXml.Trim() = "" Then
            If xDocFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='DEVOLUCIONAVAL' and  @TIPO='TOTAL']") IsNot Nothing Then
                If xDocFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='DEVOLUCIONAVAL' and  @TIPO='TOTAL']").Attributes("APLICA") IsNot Nothing Then
                    iFlagDevolucionAval = CBool(xDocFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='DEVOLUCIONAVAL' and  @TIPO='TOTAL']").Attributes("APLICA").Value)
                End If
            End If
        End If

        If conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='DEVOLUCIONAVAL']") IsNot Nothing Then
            If CBool(conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='DEVOLUCIONAVAL']").Attributes("ACTIVO").Value) And iFlagDevolucionAval Then
                ' Whole 30-day blocks elapsed from the next unpaid installment's date
                ' (FechaInicial plus Cpagadas months) to the cutoff, truncated by Fix; e.g. 65
                ' days gives Fix(65/30) = 2.
                iCuotasTranscurridas = CInt(Fix(DateDiff(DateInterval.Day, DateAdd("m", oPrestamo.PRSTMSSALDOS.Cpagadas, oPrestamo.FechaInicial), FechaCorte) / 30))
                ' Find returns the first charge the predicate accepts, or Nothing when the loan
                ' has no guarantee charge, in which case no refund is computed.
                Dim oCargoAval As PrestamosCargos = oPrestamo.PrestamosCargos.Find(AddressOf buscarCargoAval)
                If oCargoAval IsNot Nothing Then
                    ' Refund is the per-installment share of the guarantee charge times the
                    ' installments still ahead. Example: charge 1,200,000, Plazo 24, Cpagadas 6, 2
                    ' blocks elapsed gives 1,200,000 / 24 × (24 − 6 − 2) = 50,000 × 16 = 800,000.
                    ' It is later subtracted from the total and reported negated.
                    dDevolucionAval = oCargoAval.Valor / oPrestamo.Plazo * (oPrestamo.Plazo - oPrestamo.PRSTMSSALDOS.Cpagadas - iCuotasTranscurridas)
                    If dcargosValores.ContainsKey("DEVOLUCIONAVAL") Then
                        dcargosValores("DEVOLUCIONAVAL") += dDevolucionAval
                    Else
                        dcargosValores.Add("DEVOLUCIONAVAL", dDevolucionAval)
                    End If
                End If
            End If
        End If

        ' Total of additional concepts supplied in the parameters; it is added to the total and,
        ' when nonzero, its node is appended to the attributes near the end.
        dTotalOtros = getOtrosConceptosPagoTotal(xDocParametros, False)

        If xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PARAMETROS']") IsNot Nothing Then
            Dim sParametrosCalculo As String = xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PARAMETROS']").InnerText
            Dim iPosicion As Integer = 1
            Dim sCaracter As String
            ' Each character is matched to a flag by its position, starting at 1. Example:
            ' "TFTTTFT" turns off SegFinales (position 2) and CapitalCuotaMes (position 6).
            ' Characters other than "F" leave a flag on, positions beyond 7 are ignored, and a
            ' shorter string leaves the trailing flags on.
            For Each sCaracter In sParametrosCalculo.ToCharArray()
                Select Case iPosicion
                    Case 1
                        If sCaracter.Trim() = "F" Then bFlagCXC = False
                    Case 2
                        If sCaracter.Trim() = "F" Then bFlagSegFinales = False
                    Case 3
                        If sCaracter.Trim() = "F" Then bFlagIntFinales = False
                    Case 4
                        If sCaracter.Trim() = "F" Then bFlagValorMora = False
                    Case 5
                        If sCaracter.Trim() = "F" Then bFlagParametro5 = False
                    Case 6
                        If sCaracter.Trim() = "F" Then bFlagCapitalCuotaMes = False
                    Case 7
                        If sCaracter.Trim() = "F" Then bFlagIntAnticipados = False
                End Select
                iPosicion += 1
            Next
        End If

        If Not xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/IMTOTAL") Is Nothing Then
            ' IMTOTAL is clamped at zero and added to the CAPITAL receivable entry, which exists
            ' only if PagoCuota seeded it with REGLA MORA or this step creates it.
            dValorMoraOtros = CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/IMTOTAL").InnerText)
            If dValorMoraOtros < 0 Then
                dValorMoraOtros = 0
            End If
            If dCXCDicionario.ContainsKey("CAPITAL") Then
                dCXCDicionario("CAPITAL") += dValorMoraOtros
            Else
                dCXCDicionario.Add("CAPITAL", dValorMoraOtros)
            End If
        End If

        If Not xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/ISTOTAL") Is Nothing Then
            ' ISTOTAL is removed from dTotalConceptos below and added back through dIntFinales in
            ' the CXC figure, so it enters CXC once, as its own term.
            dIntFinales = CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/ISTOTAL").InnerText)
        End If

        If Not xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoCapital") Is Nothing Then
            dSCapital = CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoCapital").InnerText)
        End If
        If Not xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SCActual") Is Nothing Then
            dSaldoCapitalFecha = CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SCActual").InnerText)
        End If

        dcapital = 0
        dInteres = 0
        dAporte = 0
        dSeguros = 0
        iDiasMora = 0
        dAval = 0
        dValorAvalMora = 0
        dValorMoraS = 0
        dValorMoraC = 0
        dCapitalMora = 0
        dValorInteresMora = 0
        dValorSeguro = 0
        dValorAportes = 0
        bCuotaActual = False
        dValorMoraCapital = 0
        ' SaldoAFavor is required and is negated, so a credit of 20,000 becomes -20,000 and lowers
        ' the totals when added. This value is later consumed against the current installment when
        ' the cutoff precedes its due date.
        dSaldoFavor = -CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoAFavor").InnerText)
        bCuotasProcesadas = False
        bIsPagoTotal = False

        ' PGTO parsed as Boolean enables the interest adjustment for the INTFINALES methodology
        ' further down.
        If xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") IsNot Nothing Then
            bIsPagoTotal = CBool(xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText)
        End If

        dTotalConceptos -= dIntFinales

        xDocPagos = New XmlDocument
        ' The product's Pagos attribute holds a rules document whose MTAMORA rule is required. A
        ' value of "1" moves each installment's ValorMoraC into that installment's own total
        ' instead of into receivables.
        xDocPagos.LoadXml(xDocProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        sMetodoMora = xDocPagos.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value

        dCapitalPagadas = 0
        ' Starts from the installments already paid and grows by one for each processed
        ' installment that is not the next expected one; the result scales the guarantee already
        ' paid off.
        iCuotasPagadas = oPrestamo.PRSTMSSALDOS.Cpagadas
        dTasaInteres = CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/Intereses").InnerText)
        dValorTotal = 0
        dSaldoCorriente = 0
        dIntFinalesCorte = 0
        oDays360 = New Days360

        ' A cutoff before the first due date means nothing has fallen due: capital is the initial
        ' capital and every installment-derived value is zeroed. The concepts total is not added
        ' to receivables on this path.
        If FechaCorte < oPrestamo.FechaInicial Then
            dSCapital = oPrestamo.CapitalInicial
            dCapitalPagadas = 0
            dcxcint = 0
            dValorMoraOtros = 0
            dIntFinales = 0
            dCuotaMes = 0
            dValorMoraTotal = 0
            dCuotaMes = 0
            dIntFinalesCorte = 0
            dSeguroFinales = 0
        Else
            ' Concepts handled by dedicated attributes; extra PagoCuota concepts outside this list
            ' are read generically by name, and listed ones are only revisited for their matured
            ' variant.
            Dim sConceptosBase As String = "Capital,Interes,Aporte,Aval,Seguro"
            xNodoProducto = xDocProductoFondo.SelectSingleNode("/RESPUESTA/row")
            Dim xDocValorMinimo As New XmlDocument
            If xNodoProducto IsNot Nothing Then
                xDocValorMinimo = New XmlDocument
                ' xAPLPago is parsed for its VMINIMO value; when the product row is missing the
                ' document stays empty, the minimum stays 0 and every applicable installment
                ' passes the threshold.
                xDocValorMinimo.LoadXml(xNodoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
            If xDocValorMinimo.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then
                dValorMinimoCuota = CDec(xDocValorMinimo.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value)
            End If
            If xNodoProducto IsNot Nothing Then
                xDocAPLPago = New XmlDocument
                xDocAPLPago.LoadXml(xNodoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
            ' The PAGOS root is dereferenced without a check, so xAPLPago must contain it for this
            ' branch to run.
            If xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODOLOGIAPAGOTOTAL") IsNot Nothing Then
                tipoPagoTotal = xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODOLOGIAPAGOTOTAL").Value
            End If

            ' CUOTAAPAGAR must exist; an empty one takes the Else path that estimates the next due
            ' date from Cpagadas instead.
            If xDocPrestamo.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then
                For Each xNodoCuota In xDocPrestamo.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
                    ' Cutoff date with any time of day dropped, so day counts and month
                    ' comparisons work on whole dates.
                    Dim fecha As Date = CDate(Format(FechaCorte, "yyyy/MM/dd"))
                    Select Case tipoPagoTotal
                        Case "CUOTAMES"
                            ' Under CUOTAMES an installment applies if it is due on or before the
                            ' cutoff, or in the cutoff's calendar month even if later. With a
                            ' cutoff on the 10th, one due on the 25th of that month applies; one
                            ' due on the 5th of the next month does not. INTFINALES takes every
                            ' listed installment.
                            bAplicaCuota = CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value) <= FechaCorte Or (fecha.Month = CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value).Month AndAlso fecha.Year = CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value).Year)
                        Case "INTFINALES"
                            bAplicaCuota = True
                    End Select

                    If bAplicaCuota Then
                        ' Installments whose CuotaTotal is below the configured minimum are
                        ' skipped entirely and contribute to nothing.
                        If CDec(xNodoCuota.Attributes.GetNamedItem("CuotaTotal").Value) >= dValorMinimoCuota Then
                            ' The installment due exactly at FechaInicial plus Cpagadas months is
                            ' the next expected one and is not counted as paid; any other
                            ' processed installment raises the count.
                            If CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value) <> oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas) Then
                                iCuotasPagadas += 1
                            End If
                            ' The single-installment values (dcapital, dInteres, dAporte and the
                            ' rest) are overwritten on each pass, so after the loop they describe
                            ' the last processed installment and are output as the CuotaMes*
                            ' attributes; the accumulating counterparts sum over all processed
                            ' installments.
                            dcapital = CDbl(xNodoCuota.Attributes.GetNamedItem("Capital").Value)
                            dAporte = 0
                            dSeguros = 0
                            dAval = 0
                            dValorMoraS = 0
                            dCapitalMora += CDbl(xNodoCuota.Attributes.GetNamedItem("Capital").Value)
                            dValorMoraCapital += dcapital
                            If bFlagCapitalCuotaMes Then
                                dSaldoCapitalCuotaMes = dcapital
                            End If
                            ' The BUsura amount, when present, is taken off both the installment's
                            ' interest and the accumulated interest arrears.
                            dInteres = CDbl(xNodoCuota.Attributes.GetNamedItem("Interes").Value)
                            If xNodoCuota.Attributes.GetNamedItem("BUsura") IsNot Nothing Then
                                dInteres -= CDbl(xNodoCuota.Attributes.GetNamedItem("BUsura").Value)
                            End If

                            ' Keeps the largest day count across installments. The comparison
                            ' always uses calendar days, but the stored value follows the
                            ' configured method: calendar days for LINEAL and unknown methods, the
                            ' Days360 helper for FINANCIERO. The result selects the collection-fee
                            ' band.
                            If DateDiff(DateInterval.Day, CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value), fecha) > iDiasMora Then
                                Select Case sCalculoFinanciero.Trim().ToUpper()
                                    Case "LINEAL"
                                        iDiasMora = CInt(DateDiff(DateInterval.Day, CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value), fecha))
                                    Case "FINANCIERO"
                                        iDiasMora = oDays360.Days360(CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value), fecha, True)
                                    Case Else
                                        iDiasMora = CInt(DateDiff(DateInterval.Day, CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value), fecha))
                                End Select
                            End If

                            ' Last processed due date; it drives the usury-rate lookup for
                            ' end-of-term interest and the end-insurance fallback.
                            NodoFechaVencimiento = CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value)
                            dValorInteresMora += CDbl(xNodoCuota.Attributes.GetNamedItem("Interes").Value)
                            If xNodoCuota.Attributes.GetNamedItem("BUsura") IsNot Nothing Then
                                dValorInteresMora -= CDbl(xNodoCuota.Attributes.GetNamedItem("BUsura").Value)
                            End If

                            If xNodoCuota.Attributes.GetNamedItem("Aporte") IsNot Nothing Then
                                dAporte = CDbl(xNodoCuota.Attributes.GetNamedItem("Aporte").Value)
                                dValorAportes += CDbl(xNodoCuota.Attributes.GetNamedItem("Aporte").Value)
                            End If

                            If xNodoCuota.Attributes.GetNamedItem("Aval") IsNot Nothing Then
                                dAval = CDbl(xNodoCuota.Attributes.GetNamedItem("Aval").Value)
                                dValorAvalMora += CDbl(xNodoCuota.Attributes.GetNamedItem("Aval").Value)
                                If xNodoCuota.Attributes.GetNamedItem("ValorMoraAV") IsNot Nothing Then
                                    ' Guarantee arrears always go into receivables; the same
                                    ' amount is also routed by Estado to the active-payment or the
                                    ' arrears dictionary, the latter only when a MORA entry was
                                    ' seeded.
                                    dcxcint += CDec(xNodoCuota.Attributes.GetNamedItem("ValorMoraAV").Value)
                                    ' Estado values 5 or 3 route amounts into dPagosActivosValores
                                    ' and 4 into dcargosValoresMora; this split is repeated for
                                    ' every component below.
                                    If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso (CDbl(xNodoCuota.Attributes("Estado").Value) = 5 Or CDbl(xNodoCuota.Attributes("Estado").Value) = 3) Then
                                        If dPagosActivosValores.ContainsKey("VALORMORAAV") Then
                                            dPagosActivosValores("VALORMORAAV") += CDec(xNodoCuota.Attributes.GetNamedItem("ValorMoraAV").Value)
                                        Else
                                            dPagosActivosValores.Add("VALORMORAAV", CDec(xNodoCuota.Attributes.GetNamedItem("ValorMoraAV").Value))
                                        End If
                                    End If
                                    If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso CDbl(xNodoCuota.Attributes("Estado").Value) = 4 Then
                                        ' Only updated when PagoCuota seeded a MORA concept;
                                        ' otherwise this arrears amount does not reach the arrears
                                        ' dictionary.
                                        If dcargosValoresMora.ContainsKey("MORA") Then
                                            dcargosValoresMora("MORA") += CDec(xNodoCuota.Attributes.GetNamedItem("ValorMoraAV").Value)
                                        End If
                                    End If
                                End If
                            End If

                            If xNodoCuota.Attributes.GetNamedItem("Seguro") IsNot Nothing Then
                                dSeguros = CDbl(xNodoCuota.Attributes.GetNamedItem("Seguro").Value)
                                dValorSeguro += CDbl(xNodoCuota.Attributes.GetNamedItem("Seguro").Value)
                            End If

                            If xNodoCuota.Attributes.GetNamedItem("ValorMoraS") IsNot Nothing Then
                                dValorMoraS = CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value)
                                If dDefaultCargos.ContainsKey("ValorMoraS") Then
                                    dDefaultCargos("ValorMoraS") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value)
                                Else
                                    dDefaultCargos.Add("ValorMoraS", CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value))
                                End If
                                If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso (CDbl(xNodoCuota.Attributes("Estado").Value) = 5 Or CDbl(xNodoCuota.Attributes("Estado").Value) = 3) Then
                                    If dPagosActivosValores.ContainsKey("VALORMORAS") Then
                                        dPagosActivosValores("VALORMORAS") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value)
                                    Else
                                        dPagosActivosValores.Add("VALORMORAS", CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value))
                                    End If
                                End If
                                If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso CDbl(xNodoCuota.Attributes("Estado").Value) = 4 Then
                                    If dcargosValoresMora.ContainsKey("MORA") Then
                                        dcargosValoresMora("MORA") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value)
                                    End If
                                End If
                            End If

                            Dim dOtrosCuota As Decimal = 0
                            ' With method "1" the ValorMoraC amount becomes part of this
                            ' installment's total and dValorMoraC is 0, so it does not enter
                            ' receivables; any other value keeps it as receivable interest.
                            Select Case sMetodoMora
                                Case "1"
                                    dValorMoraC = 0
                                    dOtrosCuota += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value)
                                Case Else
                                    dValorMoraC = CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value)
                            End Select

                            ' ValorMoraC is read without a null check here and below, so every
                            ' processed installment must carry it.
                            If dDefaultCargos.ContainsKey("ValorMoraC") Then
                                dDefaultCargos("ValorMoraC") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value)
                            Else
                                dDefaultCargos.Add("ValorMoraC", CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value))
                            End If

                            If xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value IsNot Nothing Then
                                If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso (CDbl(xNodoCuota.Attributes("Estado").Value) = 5 Or CDbl(xNodoCuota.Attributes("Estado").Value) = 3) Then
                                    If dPagosActivosValores.ContainsKey("VALORMORAC") Then
                                        dPagosActivosValores("VALORMORAC") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value)
                                    Else
                                        dPagosActivosValores.Add("VALORMORAC", CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value))
                                    End If
                                End If
                                If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso CDbl(xNodoCuota.Attributes("Estado").Value) = 4 Then
                                    If dcargosValoresMora.ContainsKey("MORA") Then
                                        dcargosValoresMora("MORA") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value)
                                    End If
                                End If
                            End If

                            If ConceptoCargoValores.ContainsKey("ValorMoraC") Then
                                ConceptoCargoValores("ValorMoraC") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value)
                            Else
                                ConceptoCargoValores.Add("ValorMoraC", CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value))
                            End If

                            If xNodoCuota.Attributes.GetNamedItem("ValorMoraS") IsNot Nothing Then
                                If ConceptoCargoValores.ContainsKey("ValorMoraS") Then
                                    ConceptoCargoValores("ValorMoraS") += CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value)
                                Else
                                    ConceptoCargoValores.Add("ValorMoraS", CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value))
                                End If
                            End If

                            ' Capital of processed installments is treated as owed and removed
                            ' from the outstanding capital, except the installment numbered
                            ' Cpagadas when SCAK is nonzero. Example: SaldoCapital 5,000,000 with
                            ' processed capitals 200,000 and 210,000 leaves 4,590,000.
                            If oPrestamo.PRSTMSSALDOS.SCAK = 0 OrElse oPrestamo.PRSTMSSALDOS.Cpagadas <> CDbl(xNodoCuota.Attributes.GetNamedItem("NoCuota").Value) Then
                                dCapitalPagadas += dcapital
                            End If

                            ' Extra concepts with CORRIENTE='0' are read from attributes whose
                            ' name is the concept in capitalised form, e.g. COMISION becomes
                            ' Comision, and their arrears from ValorMora plus the SIGLA.
                            For Each xNodoConcepto As XmlNode In xDocCargosPago.SelectNodes("PGCUOTA/PCUOTA[@CORRIENTE='0']")
                                If Not sConceptosBase.Trim().ToUpper().Split(","c).Contains(xNodoConcepto.Attributes("NOMBRE").Value.Trim().ToUpper()) Then
                                    Dim sNombreConcepto As String = xNodoConcepto.Attributes("NOMBRE").Value.Trim().ToUpper()
                                    Dim sSiglaConcepto As String = xNodoConcepto.Attributes("SIGLA").Value.Trim().ToUpper()
                                    ' If the installment lacks one of these attributes, the
                                    ' exception is caught and the remaining steps for that concept
                                    ' are skipped; amounts already added before the failing step
                                    ' stay in place.
                                    Try
                                        sNombreConcepto = sNombreConcepto.First().ToString().ToUpper() & sNombreConcepto.Substring(1, sNombreConcepto.Length - 1).ToLower().Trim()
                                        dOtrosCuota += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreConcepto).Value)
                                        If dDefaultMora.ContainsKey(sNombreConcepto) Then
                                            ' Assignment here versus addition for dDefaultCXC:
                                            ' with three installments of 1,000 each, dDefaultMora
                                            ' holds 1,000 and dDefaultCXC 3,000, so the reported
                                            ' ValorMora and SaldoMora for that concept are 2,000.
                                            dDefaultMora(sNombreConcepto) = CDec(xNodoCuota.Attributes.GetNamedItem(sNombreConcepto).Value)
                                        Else
                                            dDefaultMora.Add(sNombreConcepto, CDec(xNodoCuota.Attributes.GetNamedItem(sNombreConcepto).Value))
                                        End If
                                        If dDefaultCXC.ContainsKey(sNombreConcepto) Then
                                            dDefaultCXC(sNombreConcepto) += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreConcepto).Value)
                                        Else
                                            dDefaultCXC.Add(sNombreConcepto, CDec(xNodoCuota.Attributes.GetNamedItem(sNombreConcepto).Value))
                                        End If
                                        If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso (CDbl(xNodoCuota.Attributes("Estado").Value) = 5 Or CDbl(xNodoCuota.Attributes("Estado").Value) = 3) Then
                                            If dPagosActivosValores.ContainsKey(sNombreConcepto.ToUpper()) Then
                                                dPagosActivosValores(sNombreConcepto.ToUpper()) += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreConcepto).Value)
                                            End If
                                        End If
                                        If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso CDbl(xNodoCuota.Attributes("Estado").Value) = 4 Then
                                            If dcargosValoresMora.ContainsKey(sNombreConcepto.ToUpper()) Then
                                                dcargosValoresMora(sNombreConcepto.ToUpper()) += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreConcepto).Value)
                                            End If
                                        End If

                                        ' The concept's arrears feed receivables and a
                                        ' dDefaultCargos entry named ValorMora plus the SIGLA,
                                        ' which becomes an attribute name, so the SIGLA must
                                        ' consist of characters valid in an XML name.
                                        dcxcint += CDec(xNodoCuota.Attributes.GetNamedItem("ValorMora" & sSiglaConcepto).Value)
                                        If dDefaultCargos.ContainsKey("ValorMora" & sSiglaConcepto) Then
                                            dDefaultCargos("ValorMora" & sSiglaConcepto) += CDec(xNodoCuota.Attributes.GetNamedItem("ValorMora" & sSiglaConcepto).Value)
                                        Else
                                            dDefaultCargos.Add("ValorMora" & sSiglaConcepto, CDec(xNodoCuota.Attributes.GetNamedItem("ValorMora" & sSiglaConcepto).Value))
                                        End If
                                        If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso (CDbl(xNodoCuota.Attributes("Estado").Value) = 5 Or CDbl(xNodoCuota.Attributes("Estado").Value) = 3) Then
                                            If dPagosActivosValores.ContainsKey("VALORMORA" & sSiglaConcepto.ToUpper()) Then
                                                dPagosActivosValores("VALORMORA" & sSiglaConcepto.ToUpper()) += CDec(xNodoCuota.Attributes.GetNamedItem("ValorMora" & sSiglaConcepto).Value)
                                            Else
                                                dPagosActivosValores.Add("VALORMORA" & sSiglaConcepto.ToUpper(), CDec(xNodoCuota.Attributes.GetNamedItem("ValorMora" & sSiglaConcepto).Value))
                                            End If
                                        End If
                                        If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso CDbl(xNodoCuota.Attributes("Estado").Value) = 4 Then
                                            If dcargosValoresMora.ContainsKey("MORA") Then
                                                dcargosValoresMora("MORA") += CDec(xNodoCuota.Attributes.GetNamedItem("ValorMora" & sSiglaConcepto).Value)
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ' Base concepts marked MADURADA="1" are read from a matured
                                    ' attribute named in capitalised form plus MAD, e.g. APORTE
                                    ' becomes AporteMAD; a missing attribute is simply skipped.
                                    If xNodoConcepto.Attributes("MADURADA") IsNot Nothing Then
                                        If xNodoConcepto.Attributes("MADURADA").Value = "1" Then
                                            Dim sNombreMadurado As String = xNodoConcepto.Attributes("NOMBRE").Value.Trim().ToUpper()
                                            Try
                                                sNombreMadurado = sNombreMadurado.First().ToString().ToUpper() & sNombreMadurado.Substring(1, sNombreMadurado.Length - 1).ToLower().Trim() & "MAD"
                                                If xNodoCuota.Attributes.GetNamedItem(sNombreMadurado) IsNot Nothing Then
                                                    dOtrosCuota += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value)
                                                    If dDefaultMora.ContainsKey(sNombreMadurado) Then
                                                        dDefaultMora(sNombreMadurado) = CDec(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value)
                                                    Else
                                                        dDefaultMora.Add(sNombreMadurado, CDec(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value))
                                                    End If
                                                    If dDefaultCXC.ContainsKey(sNombreMadurado) Then
                                                        dDefaultCXC(sNombreMadurado) += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value)
                                                    Else
                                                        dDefaultCXC.Add(sNombreMadurado, CDec(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value))
                                                    End If
                                                    If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso (CDbl(xNodoCuota.Attributes("Estado").Value) = 5 Or CDbl(xNodoCuota.Attributes("Estado").Value) = 3) Then
                                                        If dPagosActivosValores.ContainsKey(sNombreMadurado.ToUpper()) Then
                                                            dPagosActivosValores(sNombreMadurado.ToUpper()) += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value)
                                                        Else
                                                            dPagosActivosValores.Add(sNombreMadurado.ToUpper(), CDec(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value))
                                                        End If
                                                    End If
                                                    If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso CDbl(xNodoCuota.Attributes("Estado").Value) = 4 Then
                                                        If dcargosValoresMora.ContainsKey(sNombreMadurado.ToUpper()) Then
                                                            dcargosValoresMora(sNombreMadurado.ToUpper()) += CDbl(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value)
                                                        Else
                                                            dcargosValoresMora.Add(sNombreMadurado.ToUpper(), CDec(xNodoCuota.Attributes.GetNamedItem(sNombreMadurado).Value))
                                                        End If
                                                    End If
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                End If
                            Next

                            ' dCuotaMes is the last installment's total and dValorMoraTotal the
                            ' sum of all; their difference is the earlier arrears. Example: totals
                            ' 300,000 and 310,000 give CuotaMes 310,000, ValorMoraTotal 610,000
                            ' and SaldoMora 300,000.
                            dCuotaMes = dcapital + dInteres + dAporte + dSeguros + dAval + dOtrosCuota
                            dValorMoraTotal += dcapital + dInteres + dAporte + dSeguros + dAval + dOtrosCuota
                            ' Adds this installment's interest arrears (zero under MTAMORA "1")
                            ' and insurance arrears to the receivables already holding the
                            ' guarantee and concept arrears.
                            dcxcint = dcxcint + dValorMoraC + dValorMoraS
                            dSeguroFinales = oPrestamo.getCargo("SEGURO")
                            ' Last processed due date, the start of the end-of-term interest
                            ' period.
                            dFechaInteresFinal = CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value)
                            bCuotasProcesadas = True

                            If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso (CDbl(xNodoCuota.Attributes("Estado").Value) = 5 Or CDbl(xNodoCuota.Attributes("Estado").Value) = 3) Then
                                ' CAPITAL and INTERES are created if missing; AVAL, SEGURO and
                                ' APORTE are only added when PagoCuota seeded them.
                                If dPagosActivosValores.ContainsKey("CAPITAL") Then
                                    dPagosActivosValores("CAPITAL") += dcapital
                                Else
                                    dPagosActivosValores.Add("CAPITAL", dcapital)
                                End If
                                If dPagosActivosValores.ContainsKey("INTERES") Then
                                    dPagosActivosValores("INTERES") += dInteres
                                Else
                                    dPagosActivosValores.Add("INTERES", dInteres)
                                End If
                                If dPagosActivosValores.ContainsKey("AVAL") Then
                                    dPagosActivosValores("AVAL") += dAval
                                End If
                                If dPagosActivosValores.ContainsKey("SEGURO") Then
                                    dPagosActivosValores("SEGURO") += dSeguros
                                End If
                                If dPagosActivosValores.ContainsKey("APORTE") Then
                                    dPagosActivosValores("APORTE") += dAporte
                                End If
                            End If

                            If xNodoCuota.Attributes("Estado") IsNot Nothing AndAlso CDbl(xNodoCuota.Attributes("Estado").Value) = 4 Then
                                If dcargosValoresMora.ContainsKey("CAPITAL") Then
                                    dcargosValoresMora("CAPITAL") += dcapital
                                Else
                                    dcargosValoresMora.Add("CAPITAL", dcapital)
                                End If
                                If dcargosValoresMora.ContainsKey("INTERES") Then
                                    dcargosValoresMora("INTERES") += dInteres
                                Else
                                    dcargosValoresMora.Add("INTERES", dInteres)
                                End If
                                If dcargosValoresMora.ContainsKey("AVAL") Then
                                    dcargosValoresMora("AVAL") += dAval
                                End If
                                If dcargosValoresMora.ContainsKey("SEGURO") Then
                                    dcargosValoresMora("SEGURO") += dSeguros
                                End If
                                If dcargosValoresMora.ContainsKey("APORTE") Then
                                    dcargosValoresMora("APORTE") += dAporte
                                End If
                            End If
                        End If
                    End If
                Next
            Else
                ' With no installments listed, the next expected due date is estimated from
                ' Cpagadas; end insurance is charged only if that date has already been reached.
                NodoFechaVencimiento = oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas)
                If NodoFechaVencimiento <= FechaCorte Then
                    dSeguroFinales = oPrestamo.getCargo("SEGURO")
                End If
                dFechaInteresFinal = oPrestamo.FechaInicial.AddMonths(oPrestamo.PRSTMSSALDOS.Cpagadas)
            End If

            Dim sxml As String = "<CUOTAANTERIOR>"
            xDocCuotaAnterior = New XmlDocument
            ' Wraps the installment built by armarXMLPagoC for Cpagadas in a CUOTAANTERIOR root.
            ' This reference installment drives the fallback below, the end-insurance and
            ' end-interest adjustments and the discount step; if no Cuota element results, those
            ' steps are skipped.
            sxml += armarXMLPagoC(xAmortizacion, oPrestamo.PRSTMSSALDOS.Cpagadas, oPrestamo)
            sxml += "</CUOTAANTERIOR>"
            xDocCuotaAnterior.LoadXml(sxml)
            xNodoCuota = xDocCuotaAnterior.SelectSingleNode("CUOTAANTERIOR/Cuota")

            ' Used only when the loop processed nothing and an amortization table is given: a
            ' reference installment already due supplies the single-installment values.
            ' bCuotaActual then prevents those values from being subtracted out of the (still
            ' zero) arrears accumulators.
            If Not bCuotasProcesadas And xAmortizacion IsNot Nothing Then
                If xNodoCuota IsNot Nothing Then
                    If CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value) <= FechaCorte Then
                        dcapital = CDbl(xNodoCuota.Attributes.GetNamedItem("Capital").Value)
                        dInteres = CDbl(xNodoCuota.Attributes.GetNamedItem("Interes").Value)
                        If xNodoCuota.Attributes.GetNamedItem("Aporte") IsNot Nothing Then
                            dAporte = CDbl(xNodoCuota.Attributes.GetNamedItem("Aporte").Value)
                        End If
                        If xNodoCuota.Attributes.GetNamedItem("Seguro") IsNot Nothing Then
                            dSeguros = CDbl(xNodoCuota.Attributes.GetNamedItem("Seguro").Value)
                        End If
                        If xNodoCuota.Attributes.GetNamedItem("Aval") IsNot Nothing Then
                            dAval = CDbl(xNodoCuota.Attributes.GetNamedItem("Aval").Value)
                        End If
                        If xNodoCuota.Attributes.GetNamedItem("ValorMoraS") IsNot Nothing Then
                            dValorMoraS = CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraS").Value)
                        End If
                        dValorMoraC = CDbl(xNodoCuota.Attributes.GetNamedItem("ValorMoraC").Value)
                        bCuotaActual = True
                        dSeguroFinales = oPrestamo.getCargo("SEGURO")
                        dFechaInteresFinal = CDate(xNodoCuota.Attributes.GetNamedItem("FechaVencimiento").Value)
                    End If
                End If
            End If

            ' NodoFechaVencimiento is the default Date when no due date was ever assigned, hence
            ' the MinValue guard before charging end insurance.
            If dSeguroFinales = 0 And NodoFechaVencimiento <= FechaCorte And Not NodoFechaVencimiento = DateTime.MinValue Then
                dSeguroFinales = oPrestamo.getCargo("SEGURO")
            End If

            Select Case tipoPagoTotal.ToUpper().Trim()
                Case "CUOTAMES"
                    If xDocCuotaAnterior.SelectSingleNode("//CUOTAANTERIOR/Cuota") IsNot Nothing AndAlso xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SegFinales']") IsNot Nothing Then
                        Dim dSegFinalesParam As Double = CDbl(xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SegFinales']").InnerText)
                        Dim dSeguroCuotaAnterior As Double
                        If xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("Seguro") IsNot Nothing Then
                            dSeguroCuotaAnterior = CDbl(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("Seguro").Value)
                        Else
                            dSeguroCuotaAnterior = 0
                        End If
                        ' With a SegFinales parameter above zero and the cutoff not past the
                        ' reference due date, end insurance is that parameter minus the reference
                        ' installment's insurance, e.g. 45,000 − 15,000 = 30,000. Without it the
                        ' loan's SEGURO charge is used instead, clamped at zero.
                        If dSegFinalesParam > 0 Then
                            If FechaCorte <= CDate(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento").Value) Then
                                dSeguroFinales = dSegFinalesParam - dSeguroCuotaAnterior
                            End If
                        Else
                            If FechaCorte <= CDate(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento").Value) Then
                                dSeguroFinales = oPrestamo.getCargo("SEGURO") - dSeguroCuotaAnterior
                                If dSeguroFinales < 0 Then
                                    dSeguroFinales = 0
                                End If
                            End If
                        End If
                    End If
            End Select

            ' Adds the per-loan concept totals, already reduced by ISTOTAL, to the receivables.
            dcxcint += dTotalConceptos

            ' End-of-term interest is only computed under CUOTAMES, with a known start date and
            ' positive remaining capital; otherwise dIntFinalesCorte stays 0 and the
            ' parameter-based fallback further down may apply.
            If dFechaInteresFinal <> DateTime.MinValue AndAlso dSCapital - dCapitalPagadas > 0 AndAlso tipoPagoTotal IsNot Nothing AndAlso tipoPagoTotal.ToUpper().Trim() = "CUOTAMES" Then
                Dim dTasaCorte As Decimal = 0
                dTasaCorte = oPrestamo.Interes
                Select Case sIntFinales.Trim().ToUpper()
                    Case "@TASAMAXIMA"
                        ' The usury rate replaces the loan rate unless calcularUsura returns -1;
                        ' the origination variant below only replaces it when it is lower than the
                        ' loan's rate.
                        Dim dTasaMaxima As Decimal = oPrestamo.calcularUsura(xAmortizacion, NodoFechaVencimiento, oCmdEjecutar)
                        If dTasaMaxima <> -1 Then
                            dTasaCorte = dTasaMaxima
                        End If
                    Case "@TASAORIGINACION"
                        Dim dTasaOriginacion As Decimal = oPrestamo.calcularUsura(xAmortizacion, NodoFechaVencimiento, oCmdEjecutar)
                        If dTasaOriginacion < oPrestamo.Interes AndAlso dTasaOriginacion <> -1 Then
                            dTasaCorte = dTasaOriginacion
                        End If
                End Select

                Select Case sCalculoFinanciero.Trim().ToUpper()
                    Case "LINEAL"
                        ' Linear interest on the remaining capital for the days from the last due
                        ' date to the cutoff; DateDiff is negative when the cutoff is later, hence
                        ' the sign flip. Example: 4,000,000 at 2 with 15 days gives 4,000,000 ×
                        ' 0.02 / 30 × 15 = 40,000. A cutoff before that date gives a negative
                        ' result, which is treated as no interest later.
                        dIntFinalesCorte = Math.Round((dSCapital - dCapitalPagadas) * (dTasaCorte / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, dFechaInteresFinal) * -1, 0)
                    Case "FINANCIERO"
                        ' Compounds the monthly rate to an effective annual one, e.g. 2 gives
                        ' 1.02^12 − 1 ≈ 0.2682. FV with a fractional period then grows the capital
                        ' by (1 + EA)^(days/360); for 4,000,000 over 30 days that is ×1.02, so the
                        ' interest is 80,000.
                        dTasaEA = (dTasaCorte / 100 + 1) ^ 12 - 1
                        dIntFinalesCorte = Math.Round(FV(dTasaEA, oDays360.Days360(dFechaInteresFinal, FechaCorte) / 360, 0, -(dSCapital - dCapitalPagadas), DueDate.EndOfPeriod) - (dSCapital - dCapitalPagadas), 0)
                    Case Else
                        dIntFinalesCorte = Math.Round((dSCapital - dCapitalPagadas) * (dTasaCorte / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, dFechaInteresFinal) * -1, 0)
                End Select
            End If
        End If

        'Intereses anticipados
        xNodoProducto = xDocProductoFondo.SelectSingleNode("/RESPUESTA/row")
        ' Initial interest is spread evenly over the incorporation days; days from disbursement
        ' beyond those days are receivable, days short of them payable. Example: 300,000 over 30
        ' days is 10,000 per day; 35 elapsed days give 50,000 receivable, 25 give 50,000 payable
        ' and 5 DiasCXPIntAnt.
        dInteresIniciales = oPrestamo.getDtos("INTINICIALES")
        iDiasIncorporacion = oPrestamo.DiasIncorporacion
        If iDiasIncorporacion > 0 Then
            dInteresDiario = dInteresIniciales / iDiasIncorporacion
            If FechaCorte > oPrestamo.FechaInicial Then
                ' The elapsed days stop at the first due date once the cutoff has passed it;
                ' before that they run to the cutoff.
                iDiasDesembolso = CInt(DateDiff(DateInterval.Day, oPrestamo.FechaDesembolso, oPrestamo.FechaInicial))
            Else
                iDiasDesembolso = CInt(DateDiff(DateInterval.Day, oPrestamo.FechaDesembolso, FechaCorte))
            End If
            iDiasAnticipados = iDiasDesembolso - iDiasIncorporacion
            If iDiasAnticipados > 0 Then
                dDiasCXCA = iDiasAnticipados
            Else
                dDiasCXPA = -iDiasAnticipados
            End If
            dIntereseAnticipados = dInteresDiario * iDiasAnticipados
            If dIntereseAnticipados > 0 Then
                ' The key is added exactly once here. A negative amount is stored as 0 and
                ' kept, as a positive payable, in dcxpint instead.
                dCXCDicionario.Add("CXCInteresesAnticipados", dIntereseAnticipados)
            Else
                dCXCDicionario.Add("CXCInteresesAnticipados", 0)
            End If
            If dIntereseAnticipados < 0 Then
                dcxpint = -dIntereseAnticipados
            End If
        End If

        ' CXCIAGenerados is added exactly once on every path: the PAGADO amount of the CXCIA
        ' concept when the loan has it, otherwise 0.
        If xDocConceptosPrestamo IsNot Nothing Then
            If xDocConceptosPrestamo.DocumentElement IsNot Nothing Then
                If xDocConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CXCIA' and @SIGLA='CXCIA']") IsNot Nothing AndAlso xDocConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CXCIA' and @SIGLA='CXCIA']").Attributes("PAGADO") IsNot Nothing Then
                    dCXCDicionario.Add("CXCIAGenerados", CDec(xDocConceptosPrestamo.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CXCIA' and @SIGLA='CXCIA']").Attributes("PAGADO").Value))
                Else
                    dCXCDicionario.Add("CXCIAGenerados", 0)
                End If
            Else
                dCXCDicionario.Add("CXCIAGenerados", 0)
            End If
        Else
            dCXCDicionario.Add("CXCIAGenerados", 0)
        End If

        'Aval
        If conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='AVAL']") IsNot Nothing Then
            ' The guarantee applies when the AVAL charge is active and configured for the loan, or
            ' whenever the refund flag is set.
            If (CBool(conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='AVAL']").Attributes("ACTIVO").Value) AndAlso CBool(oPrestamo.getValorConfiguracion("AVAL"))) Or iFlagDevolucionAval Then
                valorAval = dPorcentajeAval * oPrestamo.CapitalInicial
            End If
        End If
        If valorAval <> 0 Then
            ' Removes the guarantee already paid (calcularCuotaE's per-installment amount times
            ' the paid count) and clamps at zero; e.g. 232,000 − 9,000 × 12 = 124,000.
            valorAval -= oPrestamo.calcularCuotaE("Aval", False, -1, -1) * iCuotasPagadas
            If valorAval < 0 Then
                valorAval = 0
            End If
        End If
        ' AVAL always ends up in the charge dictionary, with 0 when the guarantee does not apply.
        If dcargosValores.ContainsKey("AVAL") Then
            dcargosValores("AVAL") += valorAval
        Else
            dcargosValores.Add("AVAL", valorAval)
        End If

        dCXPIntIniXReintegrar = 0
        fechaMes = CDate(Format(oPrestamo.FechaInicial, "yyyy/MM/dd"))
        fechaMesSinco = CDate(Format(oPrestamo.FechaInicial, "yyyy/MM/dd"))
        dFechaMesCorteEvaluacion = CDate(Format(FechaCorte, "yyyy/MM/dd"))
        dFechaMesEvaluacion = CDate(Format(FechaCorte, "yyyy/MM/dd"))
        flagCuotaActual = False
        ' Moves the first due date forward by the number of calendar-month boundaries up to the
        ' cutoff, giving this month's due date. With the first due date on the 15th and a cutoff
        ' on the 10th, fechaMes lands on the 15th of the cutoff's month, after the cutoff.
        ' fechaMesSinco keeps the original date for the bond calculation.
        iMesesCorteMes = CInt(DateDiff(DateInterval.Month, fechaMes, dFechaMesCorteEvaluacion))
        fechaMes = fechaMes.AddMonths(iMesesCorteMes)

        ' xDocAPLPago is only reloaded on the not-before-first-due-date path; otherwise it is
        ' empty and the minimum stays 0.
        If xDocAPLPago.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then
            dValorMinimoPagoTotal = CDec(xDocAPLPago.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value)
        End If

        Select Case tipoPagoTotal.ToUpper().Trim()
            Case "CUOTAMES"
                ' When this month's installment is not yet due, an available credit above the
                ' minimum is applied to it. Example: installment 300,000 with credit 500,000
                ' leaves credit 200,000 and installment 0; with credit 200,000 it leaves credit 0
                ' and installment 100,000. In both cases dValorMoraTotal is replaced, dropping
                ' earlier arrears. End interest and insurance are zeroed regardless of credit.
                If dFechaMesCorteEvaluacion <= fechaMes Then
                    If dCuotaMes > 0 AndAlso dSaldoFavor < 0 AndAlso -dSaldoFavor > dValorMinimoPagoTotal Then
                        Dim dValor As Decimal
                        dValor = dSaldoFavor
                        If dCuotaMes <= -dValor Then
                            dSaldoFavor += dCuotaMes
                            dCuotaMes = 0
                            dValorMoraTotal = 0
                        Else
                            dSaldoFavor = 0
                            dCuotaMes += dValor
                            dValorMoraTotal = dCuotaMes
                        End If
                        flagCuotaActual = True
                    End If
                    dIntFinalesCorte = 0
                    dSeguroFinales = 0
                End If
        End Select

        ' Rounded remaining capital, never negative; it is the base of the total and is passed to
        ' getXMLLiquidacion.
        If dSCapital - dCapitalPagadas > 0 Then
            dSaldoCapital = Math.Round(dSCapital - dCapitalPagadas, 0)
        Else
            dSaldoCapital = 0
        End If

        ' The total is assembled term by term, each rounded on its own: capital, additional
        ' concepts, receivables (when enabled), the current installment and then the earlier
        ' arrears.
        dValorTotal = dSaldoCapital
        dValorTotal += dTotalOtros
        If bFlagCXC Then
            dValorTotal += Math.Round(dcxcint + dValorMoraOtros + dIntFinales, 0)
        End If
        dValorTotal += Math.Round(dCuotaMes, 0)
        dValorTotal += Math.Round(dValorMoraTotal - dCuotaMes, 0)

        ' A positive computed end interest is added directly; otherwise, under CUOTAMES, a
        ' positive IntFinales parameter acts only as a switch for calcularInteresesFinales, run on
        ' the Capital parameter (0 if absent) from one month before the reference due date to the
        ' cutoff. The reference installment's own interest is subtracted, and the result is used
        ' only if the cutoff has not passed that due date.
        If bFlagIntFinales Then
            If dIntFinalesCorte > 0 Then
                dValorTotal += Math.Round(dIntFinalesCorte, 0)
            Else
                dIntFinalesCorte = 0
                Select Case tipoPagoTotal.ToUpper().Trim()
                    Case "CUOTAMES"
                        If xDocCuotaAnterior.SelectSingleNode("//CUOTAANTERIOR/Cuota") IsNot Nothing AndAlso xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IntFinales']") IsNot Nothing Then
                            dInteresFinal = CDbl(xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IntFinales']").InnerText)
                            If dInteresFinal > 0 Then
                                If xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='Capital']") IsNot Nothing Then
                                    dCapitalIntFinal = CDbl(xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='Capital']").InnerText)
                                End If
                                dInteresFinal = calcularInteresesFinales(sCalculoFinanciero, dCapitalIntFinal, FechaCorte, CDate(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento").Value).AddMonths(-1), oPrestamo, CDbl(dTasaInteres))
                                If xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("Interes") IsNot Nothing Then
                                    dInteresCuotaAnterior = CDbl(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("Interes").Value)
                                Else
                                    dInteresCuotaAnterior = 0
                                End If
                                If dInteresFinal > 0 Then
                                    If FechaCorte <= CDate(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento").Value) Then
                                        dIntFinalesCorte = dInteresFinal - dInteresCuotaAnterior
                                        dValorTotal += Math.Round(dIntFinalesCorte, 0)
                                    End If
                                End If
                            End If
                        End If
                End Select
            End If
        End If

        Select Case tipoPagoTotal.ToUpper().Trim()
            Case "CUOTAMES"
                If xDocCuotaAnterior.DocumentElement IsNot Nothing AndAlso xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota") IsNot Nothing AndAlso xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento") IsNot Nothing AndAlso FechaCorte <= CDate(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento").Value) Then
                    ' Runs only while the cutoff has not passed the reference due date.
                    ' dOtrosDescuentos starts at 0 and is changed nowhere else in this method, so
                    ' any nonzero value reported later comes through this call.
                    conceptoPagoTotalDescontablesCCausada(dValorTotal, conceptosPagoTotal, xDocCuotaAnterior, dOtrosDescuentos)
                End If
        End Select

        ' Without a SEGFINAL concept in the selected PagoTotal, end insurance is dropped
        ' regardless of PARAMETROS position 2.
        If conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='SEGFINAL']") Is Nothing Then
            bFlagSegFinales = False
        End If
        If bFlagSegFinales Then
            dValorTotal += Math.Round(dSeguroFinales, 0)
        End If
        If bFlagSegFinales Then
            If dcargosValores.ContainsKey("SEGFINAL") Then
                dcargosValores("SEGFINAL") += dSeguroFinales
            Else
                dcargosValores.Add("SEGFINAL", dSeguroFinales)
            End If
        End If

        If bFlagIntAnticipados Then
            If dIntereseAnticipados > 0 Then
                dValorTotal += Math.Round(dIntereseAnticipados, 0)
            End If
        End If

        ' The credit is usually zero or negative, so adding it reduces the total.
        dValorTotal += Math.Round(dSaldoFavor, 0)

        'Saldo corriente
        If flagCuotaActual Then
            dSaldoCorriente = Math.Round(dSCapital - dCapitalPagadas + dCuotaMes + dSaldoFavor, 0)
        Else
            dSaldoCorriente = Math.Round(dSCapital - dCapitalPagadas + dCuotaMes + -CDbl(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/SALDOS/SaldoAFavor").InnerText), 0)
        End If
        If bFlagCXC Then
            dSaldoCorriente += Math.Round(dcxcint + dValorMoraOtros + dIntFinales, 0)
        End If

        ' Same end-interest rule as for the total; when the earlier block already produced a
        ' positive figure it is reused here, and the parameter-based recalculation only runs while
        ' it is still zero.
        If bFlagIntFinales Then
            If dIntFinalesCorte > 0 Then
                dSaldoCorriente += Math.Round(dIntFinalesCorte, 0)
            Else
                dIntFinalesCorte = 0
                Select Case tipoPagoTotal.ToUpper().Trim()
                    Case "CUOTAMES"
                        If xDocCuotaAnterior.SelectSingleNode("//CUOTAANTERIOR/Cuota") IsNot Nothing AndAlso xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IntFinales']") IsNot Nothing Then
                            dInteresFinal = CDbl(xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IntFinales']").InnerText)
                            If dInteresFinal > 0 Then
                                If xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='Capital']") IsNot Nothing Then
                                    dCapitalIntFinal = CDbl(xDocParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='Capital']").InnerText)
                                End If
                                dInteresFinal = calcularInteresesFinales(sCalculoFinanciero, dCapitalIntFinal, FechaCorte, CDate(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento").Value).AddMonths(-1), oPrestamo, CDbl(dTasaInteres))
                                If xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("Interes") IsNot Nothing Then
                                    dInteresCuotaAnterior = CDbl(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("Interes").Value)
                                Else
                                    dInteresCuotaAnterior = 0
                                End If
                                If dInteresFinal > 0 Then
                                    If FechaCorte <= CDate(xDocCuotaAnterior.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/Cuota").Attributes.GetNamedItem("FechaVencimiento").Value) Then
                                        dIntFinalesCorte = dInteresFinal - dInteresCuotaAnterior
                                        dSaldoCorriente += Math.Round(dIntFinalesCorte, 0)
                                    End If
                                End If
                            End If
                        End If
                End Select
            End If
        End If

        If bFlagSegFinales Then
            dSaldoCorriente += Math.Round(dSeguroFinales, 0)
        End If
        If bFlagIntAnticipados Then
            If dIntereseAnticipados > 0 Then
                dSaldoCorriente += Math.Round(dIntereseAnticipados, 0)
            End If
        End If

        ' The refund lowers the total but is added positively to OtrosConceptos; together with
        ' guarantee, complementary insurance, collection and differential interest this makes
        ' OtrosConceptos.
        dValorTotal -= Math.Round(dDevolucionAval, 0)
        dOtrosConceps += Math.Round(dDevolucionAval, 0)
        dValorTotal += Math.Round(valorAval, 0)
        dOtrosConceps += Math.Round(valorAval, 0)

        'Seguros complementarios
        If conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='SCOMPLEMENTARIOS']") IsNot Nothing Then
            If CBool(conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='SCOMPLEMENTARIOS']").Attributes("ACTIVO").Value) AndAlso CBool(oPrestamo.getValorConfiguracion("SCOMPLEMENTARIOS")) Then
                dValoresComplementarios = oPrestamo.calcularCapitalInicial(False) * dPorcentajeComplementarios
                dValoresComplementarios = Math.Round(dValoresComplementarios, 0)
                dValorTotal += Math.Round(dValoresComplementarios, 0)
                dOtrosConceps += Math.Round(dValoresComplementarios, 0)
                If dcargosValores.ContainsKey("SCOMPLEMENTARIOS") Then
                    dcargosValores("SCOMPLEMENTARIOS") += dValoresComplementarios
                Else
                    dcargosValores.Add("SCOMPLEMENTARIOS", dValoresComplementarios)
                End If
            End If
        End If

        'Gestion de cobranza
        If conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='GCOBRANZA']") IsNot Nothing Then
            If CBool(conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='GCOBRANZA']").Attributes("ACTIVO").Value) AndAlso CBool(oPrestamo.getValorConfiguracion("GCOBRANZA")) Then
                Dim dPorcentajeCobranza As Decimal = 0
                ' Each CALCULO node is a band (INICIO, FIN], or open-ended without FIN; a later
                ' matching band overrides an earlier one. Bounds persist between nodes when an
                ' attribute is missing. Example: bands 30–60 at 0.1 and above 60 at 0.15 give 0.1
                ' for 45 days of arrears.
                For Each xNodoCalculo As XmlNode In conceptosPagoTotal.SelectNodes("PGTOTAL/PTOTAL[@NOMBRE='GCOBRANZA']/CALCULO")
                    Dim bTieneFin As Boolean = False
                    If xNodoCalculo.Attributes("INICIO") IsNot Nothing Then
                        dRangoInicio = CDec(xNodoCalculo.Attributes("INICIO").Value)
                    End If
                    If xNodoCalculo.Attributes("FIN") IsNot Nothing Then
                        dRangoFin = CDec(xNodoCalculo.Attributes("FIN").Value)
                        bTieneFin = True
                    End If
                    If xNodoCalculo.Attributes("VALOR") IsNot Nothing Then
                        dRangoValor = CDec(xNodoCalculo.Attributes("VALOR").Value)
                    End If
                    If bTieneFin Then
                        If iDiasMora > dRangoInicio And iDiasMora <= dRangoFin Then
                            dPorcentajeCobranza = dRangoValor
                        End If
                    Else
                        If iDiasMora > dRangoInicio Then
                            dPorcentajeCobranza = dRangoValor
                        End If
                    End If
                Next
                ' The fee applies only to the earlier arrears, not the current installment; with
                ' 600,000 of arrears and 0.1 it is 60,000.
                dValorGLC = (dValorMoraTotal - dCuotaMes) * dPorcentajeCobranza
                dValorGLC = Math.Round(dValorGLC, 0)
                dOtrosConceps += Math.Round(dValorGLC, 0)
                dValorTotal += Math.Round(dValorGLC, 0)
                If dcargosValores.ContainsKey("GCOBRANZA") Then
                    dcargosValores("GCOBRANZA") += dValorGLC
                Else
                    dcargosValores.Add("GCOBRANZA", dValorGLC)
                End If
            End If
        End If

        dInteresReajuste = 0
        ' With PGTO set, the methodology is re-read and only INTFINALES acts. iPeriodos starts at
        ' 0 and is only passed to getPeriodos, so the comparison sees whatever that call leaves in
        ' it. When not already ahead of it, linear interest runs from this month's due date
        ' (stepped back a month if still ahead of the cutoff) to the cutoff: 4,000,000 at 2 for 12
        ' days is 32,000.
        If bIsPagoTotal Then
            xNodoProducto = xDocProductoFondo.SelectSingleNode("/RESPUESTA/row")
            tipoPagoTotal = "CUOTAMES"
            If xNodoProducto IsNot Nothing Then
                xDocAPLPago = New XmlDocument
                xDocAPLPago.LoadXml(xNodoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            End If
            If xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODOLOGIAPAGOTOTAL") IsNot Nothing Then
                tipoPagoTotal = xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODOLOGIAPAGOTOTAL").Value
            End If
            Select Case tipoPagoTotal
                Case "INTFINALES"
                    oPrestamo.getPeriodos(oPrestamo.FechaInicial, dFechaMesCorteEvaluacion, iPeriodos)
                    If oPrestamo.PRSTMSSALDOS.Cpagadas > iPeriodos Then
                        dInteresReajuste = 0
                    Else
                        If DateDiff(DateInterval.Day, fechaMes, dFechaMesCorteEvaluacion) < 0 Then
                            fechaMes = fechaMes.AddMonths(-1)
                        End If
                        If dFechaMesCorteEvaluacion < oPrestamo.FechaInicial Then
                            fechaMes = fechaMes.AddMonths(1)
                        End If
                        dInteresReajuste = Math.Round((dSCapital - dCapitalPagadas) * (oPrestamo.Interes / 100) / 30 * DateDiff(DateInterval.Day, fechaMes, dFechaMesCorteEvaluacion), 0)
                        If dInteresReajuste < 0 Then
                            dInteresReajuste = 0
                        End If
                        dValorTotal += dInteresReajuste
                    End If
                    ' The adjustment replaces any end interest computed before, so INTFINAL and
                    ' IntFinales report it; it is also reported as InteresTotal.
                    dIntFinalesCorte = dInteresReajuste
            End Select
        End If

        If bFlagIntFinales Then
            If dcargosValores.ContainsKey("INTFINAL") Then
                dcargosValores("INTFINAL") += dIntFinalesCorte
            Else
                dcargosValores.Add("INTFINAL", dIntFinalesCorte)
            End If
        End If

        'Interes diferencial
        If conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTERESDIF']") IsNot Nothing Then
            If CBool(conceptosPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='INTERESDIF']").Attributes("ACTIVO").Value) Then
                Dim iDiasValorPresente As Integer = 0
                ' Default liquidation rates; when dTasaLiquidacion is given both are derived from
                ' it, e.g. 1.7 gives a monthly 0.017 and an annual (1.017)^12 − 1 ≈ 0.2242.
                Dim dtasaICorrienteSCorte As Double = 0.22419735
                Dim dTasaMesLiquidacion As Double = 0.017
                If dTasaLiquidacion <> -1 Then
                    dTasaMesLiquidacion = dTasaLiquidacion / 100
                    dtasaICorrienteSCorte = (dTasaLiquidacion / 100 + 1) ^ 12 - 1
                End If
                Dim dTasaEAPrestamo As Double = (oPrestamo.Interes / 100 + 1) ^ 12 - 1
                Dim dTasaMesPrestamo As Double = oPrestamo.Interes / 100
                Dim oDays360Dif As New Days360
                Dim iCuotasFaltantes As Integer = 0
                Dim dValorPresentePrestamo As Double = 0
                Dim dValorPresenteLiquidacion As Double = 0
                Dim iCuotasMora As Integer = 0
                ' Installments in Estado 3 or 5 count as overdue; remaining installments exclude
                ' paid and overdue ones and one more when current capital is positive. Example:
                ' Plazo 24, Cpagadas 10, 2 overdue gives 11, and the valuation date is
                ' FechaInicial plus 14 months.
                iCuotasMora = xDocPrestamo.DocumentElement.SelectNodes("CUOTAAPAGAR/Cuota[@Estado='3']").Count + xDocPrestamo.DocumentElement.SelectNodes("CUOTAAPAGAR/Cuota[@Estado='5']").Count
                If CDbl(oPrestamo.PRSTMSSALDOS.SCActual) > 0 Then
                    iCuotasFaltantes = oPrestamo.Plazo - (oPrestamo.PRSTMSSALDOS.Cpagadas + iCuotasMora) - 1
                Else
                    iCuotasFaltantes = oPrestamo.Plazo - (oPrestamo.PRSTMSSALDOS.Cpagadas + iCuotasMora)
                End If
                Dim dFechaValorPresente As Date = oPrestamo.FechaInicial.AddMonths(oPrestamo.Plazo - iCuotasFaltantes + 1)
                iDiasValorPresente = oDays360Dif.Days360(FechaCorte, dFechaValorPresente, True)
                ' Each present value is (n − 1) payments of ValorCuotaTotal plus one more,
                ' discounted from the valuation date to the cutoff over days/360 years. The
                ' differential interest is the value at the liquidation rate minus the value at
                ' the loan's own rate, so it is positive when the liquidation rate is lower.
                dValorPresenteLiquidacion = (PV(dTasaMesLiquidacion, iCuotasFaltantes - 1, -oPrestamo.ValorCuotaTotal, 0, DueDate.EndOfPeriod) + oPrestamo.ValorCuotaTotal) / Math.Pow(1 + dtasaICorrienteSCorte, iDiasValorPresente / 360)
                dValorPresentePrestamo = (PV(dTasaMesPrestamo, iCuotasFaltantes - 1, -oPrestamo.ValorCuotaTotal, 0, DueDate.EndOfPeriod) + oPrestamo.ValorCuotaTotal) / Math.Pow(1 + dTasaEAPrestamo, iDiasValorPresente / 360)
                dValorIDiferir = dValorPresenteLiquidacion - dValorPresentePrestamo
                If dcargosValores.ContainsKey("INTERESDIF") Then
                    dcargosValores("INTERESDIF") += dValorIDiferir
                Else
                    dcargosValores.Add("INTERESDIF", dValorIDiferir)
                End If
            End If
        End If

        ' Added unconditionally; it is 0 when INTERESDIF is absent or inactive.
        dValorTotal += Math.Round(dValorIDiferir, 0)
        dOtrosConceps += Math.Round(dValorIDiferir, 0)

        ' Removes the last processed installment from the accumulated arrears so the ValorMora*
        ' attributes show only earlier installments; e.g. capitals 200,000 and 210,000 leave
        ' ValorMoraCapital 200,000.
        If Not bCuotaActual Then
            dCapitalMora -= dcapital
            dValorInteresMora -= dInteres
            dValorAportes -= dAporte
            dValorSeguro -= dSeguros
            dValorAvalMora -= dAval
        End If

        ' Values are concatenated into attribute text; Libranza and Documento are escaped,
        ' and only Libranza has apostrophes removed. Numbers are converted with the current
        ' culture.
        SaldosCorte = "<SALDOSCORTE"
        SaldosCorte = SaldosCorte & " Libranza='" & oPrestamo.Descripcion.TrimEnd().Replace("'", "").Replace("&", "&amp;").Replace("<", "&lt;") & "'"
        ' Sum of the rounded refund, guarantee, complementary insurance, collection fee and
        ' differential interest, written unrounded as accumulated.
        SaldosCorte = SaldosCorte & " OtrosConceptos='" & dOtrosConceps & "'"
        SaldosCorte = SaldosCorte & " Documento='" & System.Security.SecurityElement.Escape(oPrestamo.NDoc) & "'"

        ' A TERMINADO loan reports zero for every balance, including one zero attribute per
        ' dynamic concept key, and shows the rounded credit as subtotal, current balance, total
        ' and SaldoFavor.
        If oPrestamo.IdEstado.Trim().ToUpper() = "TERMINADO" Then
            SaldosCorte = SaldosCorte & " SaldoCapital='" & 0 & "'"
            SaldosCorte = SaldosCorte & " InteresInicial='" & 0 & "'"
            SaldosCorte = SaldosCorte & " SaldoCapitalFecha='" & 0 & "'"
            SaldosCorte = SaldosCorte & " InteresTotal='" & 0 & "'"
            SaldosCorte = SaldosCorte & " ValorTotalMoraCapital='" & 0 & "'"
            SaldosCorte = SaldosCorte & " ValorTotalMora='" & 0 & "'"
            SaldosCorte = SaldosCorte & " ValorMoraCapital='" & 0 & "'"
            SaldosCorte = SaldosCorte & " ValorMoraIntereses='" & 0 & "'"
            SaldosCorte = SaldosCorte & " ValorMoraSeguro='" & 0 & "'"
            SaldosCorte = SaldosCorte & " ValorMoraAporte='" & 0 & "'"
            SaldosCorte = SaldosCorte & " ValorMoraAval='" & 0 & "'"
            SaldosCorte += " CXC='0'"
            SaldosCorte = SaldosCorte & " CuotaMes='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CuotaMesCapital='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CuotaMesInteres='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CuotaMesAporte='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CuotaMesSeguro='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CuotaMesAval='" & 0 & "'"
            For Each sConcepto As String In dDefaultMora.Keys
                SaldosCorte = SaldosCorte & " CuotaMes" & sConcepto & "='" & 0 & "'"
            Next
            For Each sConcepto As String In dDefaultCXC.Keys
                SaldosCorte = SaldosCorte & " SaldoMora" & sConcepto & "='" & 0 & "'"
            Next
            SaldosCorte = SaldosCorte & " SaldoMora='" & 0 & "'"
            SaldosCorte = SaldosCorte & " SaldoCapitalCuotaMes='" & 0 & "'"
            SaldosCorte += " IntFinales='0'"
            SaldosCorte += " IntAnticipados='0'"
            SaldosCorte += " CXPIntAnt='0'"
            SaldosCorte += " DiasCXPIntAnt='0'"
            SaldosCorte += " SegFinales='0'"
            SaldosCorte += " OtrosDescuentos='0'"
            SaldosCorte = SaldosCorte & " Aval='" & 0 & "'"
            SaldosCorte = SaldosCorte & " DEVOLUCIONAVAL='" & 0 & "'"
            SaldosCorte = SaldosCorte & " SComplementarios='" & 0 & "'"
            SaldosCorte = SaldosCorte & " GCobranza='" & 0 & "'"
            SaldosCorte = SaldosCorte & " Subtotal='" & Math.Round(dSaldoFavor, 0) & "'"
            SaldosCorte = SaldosCorte & " SaldoCorriente='" & Math.Round(dSaldoFavor, 0) & "'"
            SaldosCorte = SaldosCorte & " ValorTotal='" & Math.Round(dSaldoFavor, 0) & "'"
            SaldosCorte = SaldosCorte & " FechaVencimiento='" & Format(oPrestamo.FechaInicial.AddMonths(1), "yyyy/MM/dd") & "'"
            SaldosCorte = SaldosCorte & " SaldoFavor='" & Math.Round(dSaldoFavor, 0) & "'"
            SaldosCorte = SaldosCorte & " CXPIntIniXReintegrar='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CXCIntInicial='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CXPIntPendXCausar='" & 0 & "'"
            SaldosCorte = SaldosCorte & " CXPInteresAnticipado='" & 0 & "'"
            SaldosCorte += " CXPInteresCorriente='0'"
            SaldosCorte += " CXPInteresSeguro='0'"
            SaldosCorte = SaldosCorte & " SaldoMoraAporte='" & 0 & "'"
            SaldosCorte = SaldosCorte & " SaldoMoraSeguro='" & 0 & "'"
        Else
            If Math.Round(dSCapital - dCapitalPagadas, 0) > 0 Then
                SaldosCorte = SaldosCorte & " SaldoCapital='" & Math.Round(dSCapital - dCapitalPagadas, 0) & "'"
            Else
                SaldosCorte = SaldosCorte & " SaldoCapital='" & 0 & "'"
            End If
            SaldosCorte = SaldosCorte & " InteresInicial='" & Math.Round(dInteresIniciales, 0) & "'"
            ' Capital at date comes from the loan object's own balances, not from the header
            ' values read earlier.
            SaldosCorte = SaldosCorte & " SaldoCapitalFecha='" & Math.Round(oPrestamo.PRSTMSSALDOS.SaldoCapital + oPrestamo.PRSTMSSALDOS.SCAK, 0) & "'"
            SaldosCorte = SaldosCorte & " InteresTotal='" & Math.Round(dInteresReajuste, 0) & "'"
            SaldosCorte = SaldosCorte & " ValorTotalMoraCapital='" & Math.Round(dValorMoraCapital, 0) & "'"
            ' Sum of separately rounded parts, so it can differ by one unit from rounding
            ' dValorMoraTotal directly.
            SaldosCorte = SaldosCorte & " ValorTotalMora='" & Math.Round(dValorMoraTotal - dCuotaMes, 0) + Math.Round(dCuotaMes, 0) & "'"

            If Not bFlagValorMora Then
                SaldosCorte = SaldosCorte & " ValorMoraCapital='" & 0 & "'"
                SaldosCorte = SaldosCorte & " ValorMoraIntereses='" & 0 & "'"
                SaldosCorte = SaldosCorte & " ValorMoraSeguro='" & 0 & "'"
                SaldosCorte = SaldosCorte & " ValorMoraAporte='" & 0 & "'"
                SaldosCorte = SaldosCorte & " ValorMoraAval='" & 0 & "'"
                For Each sConcepto As String In dDefaultCXC.Keys
                    SaldosCorte = SaldosCorte & " ValorMora" & sConcepto & "='" & 0 & "'"
                Next
            Else
                SaldosCorte = SaldosCorte & " ValorMoraCapital='" & dCapitalMora & "'"
                SaldosCorte = SaldosCorte & " ValorMoraIntereses='" & dValorInteresMora & "'"
                SaldosCorte = SaldosCorte & " ValorMoraSeguro='" & dValorSeguro & "'"
                SaldosCorte = SaldosCorte & " ValorMoraAporte='" & dValorAportes & "'"
                SaldosCorte = SaldosCorte & " ValorMoraAval='" & dValorAvalMora & "'"
                ' Only concepts present in both dictionaries are written; both are filled in the
                ' same step, so a concept appears here once it was read from any processed
                ' installment.
                For Each sConcepto As String In dDefaultCXC.Keys
                    If dDefaultMora.ContainsKey(sConcepto) Then
                        SaldosCorte = SaldosCorte & " ValorMora" & sConcepto & "='" & (dDefaultCXC(sConcepto) - dDefaultMora(sConcepto)) & "'"
                    End If
                Next
            End If

            If bFlagCXC Then
                SaldosCorte = SaldosCorte & " CXC='" & Math.Round(dcxcint + dValorMoraOtros + dIntFinales, 0) & "'"
            Else
                SaldosCorte += " CXC='0'"
            End If

            SaldosCorte = SaldosCorte & " CuotaMes='" & Math.Round(dCuotaMes, 0) & "'"
            SaldosCorte = SaldosCorte & " CuotaMesCapital='" & Math.Round(dcapital, 0) & "'"
            SaldosCorte = SaldosCorte & " CuotaMesInteres='" & Math.Round(dInteres, 0) & "'"
            SaldosCorte = SaldosCorte & " CuotaMesAporte='" & Math.Round(dAporte, 0) & "'"
            SaldosCorte = SaldosCorte & " CuotaMesSeguro='" & Math.Round(dSeguros, 0) & "'"
            SaldosCorte = SaldosCorte & " CuotaMesAval='" & Math.Round(dAval, 0) & "'"
            For Each sConcepto As String In dDefaultMora.Keys
                SaldosCorte = SaldosCorte & " CuotaMes" & sConcepto & "='" & dDefaultMora(sConcepto) & "'"
            Next

            SaldosCorte = SaldosCorte & " SaldoMora='" & Math.Round(dValorMoraTotal - dCuotaMes, 0) & "'"

            If dSaldoCapitalCuotaMes = -1 Then
                dSaldoCapitalCuotaMes = 0
            End If
            If bFlagCapitalCuotaMes Then
                SaldosCorte = SaldosCorte & " SaldoCapitalCuotaMes='" & Math.Round(dSaldoCapitalCuotaMes, 0) & "'"
            Else
                SaldosCorte = SaldosCorte & " SaldoCapitalCuotaMes='" & 0 & "'"
            End If

            If bFlagIntFinales Then
                SaldosCorte = SaldosCorte & " IntFinales='" & Math.Round(dIntFinalesCorte, 0) & "'"
            Else
                SaldosCorte += " IntFinales='0'"
            End If

            ' Writes each accumulated arrears key, such as ValorMoraC, ValorMoraS and ValorMora
            ' plus a SIGLA, as its own attribute with the unrounded total.
            For Each sCargo As String In dDefaultCargos.Keys
                SaldosCorte = SaldosCorte & " " & sCargo & "='" & dDefaultCargos(sCargo) & "'"
            Next

            If bFlagIntAnticipados Then
                If dIntereseAnticipados > 0 Then
                    SaldosCorte = SaldosCorte & " IntAnticipados='" & Math.Round(dIntereseAnticipados, 0) & "'"
                Else
                    SaldosCorte += " IntAnticipados='0'"
                End If
            Else
                SaldosCorte += " IntAnticipados='0'"
            End If

            If bFlagIntAnticipados Then
                If dcxpint > 0 Then
                    SaldosCorte = SaldosCorte & " CXPIntAnt='" & Math.Round(dcxpint, 0) & "'"
                Else
                    SaldosCorte += " CXPIntAnt='0'"
                End If
            Else
                SaldosCorte += " CXPIntAnt='0'"
            End If

            If bFlagIntAnticipados Then
                If dDiasCXPA > 0 Then
                    SaldosCorte = SaldosCorte & " DiasCXPIntAnt='" & Math.Round(dDiasCXPA, 0) & "'"
                Else
                    SaldosCorte += " DiasCXPIntAnt='0'"
                End If
            Else
                SaldosCorte += " DiasCXPIntAnt='0'"
            End If

            If bFlagIntAnticipados Then
                If dDiasCXCA > 0 Then
                    SaldosCorte = SaldosCorte & " DiasCXCIntAnt='" & Math.Round(dDiasCXCA, 0) & "'"
                Else
                    SaldosCorte += " DiasCXCIntAnt='0'"
                End If
            Else
                SaldosCorte += " DiasCXCIntAnt='0'"
            End If

            If bFlagSegFinales Then
                SaldosCorte = SaldosCorte & " SegFinales='" & Math.Round(dSeguroFinales, 0) & "'"
            Else
                SaldosCorte += " SegFinales='0'"
            End If

            ' Discounts are reported as a negative amount, and only when positive.
            If dOtrosDescuentos > 0 Then
                SaldosCorte = SaldosCorte & " OtrosDescuentos='" & dOtrosDescuentos * -1 & "'"
            Else
                SaldosCorte = SaldosCorte & " OtrosDescuentos='" & 0 & "'"
            End If

            SaldosCorte = SaldosCorte & " Aval='" & Math.Round(valorAval, 0) & "'"
            SaldosCorte = SaldosCorte & " DEVOLUCIONAVAL='" & -Math.Round(dDevolucionAval, 0) & "'"
            SaldosCorte = SaldosCorte & " INTERESDIF='" & Math.Round(dValorIDiferir, 0) & "'"
            SaldosCorte = SaldosCorte & " SComplementarios='" & Math.Round(dValoresComplementarios, 0) & "'"
            SaldosCorte = SaldosCorte & " GCobranza='" & Math.Round(dValorGLC, 0) & "'"
            ' Subtotal and ValorTotal carry the same rounded total.
            SaldosCorte = SaldosCorte & " Subtotal='" & Math.Round(dValorTotal, 0) & "'"
            SaldosCorte = SaldosCorte & " SaldoCorriente='" & Math.Round(dSaldoCorriente, 0) & "'"
            SaldosCorte = SaldosCorte & " ValorTotal='" & Math.Round(dValorTotal, 0) & "'"
            SaldosCorte = SaldosCorte & " FechaVencimiento='" & Format(oPrestamo.FechaInicial.AddMonths(1), "yyyy/MM/dd") & "'"
            SaldosCorte = SaldosCorte & " SaldoFavor='" & Math.Round(dSaldoFavor, 0) & "'"

            'Valores anticipados y reintegros
            dInteresIniciales = 0
            ' Anticipated values are fetched by Ctivo; DGracia overwrites the loan object's
            ' DiasIncorporacion, so the caller's object is changed and the figures below use the
            ' new value. Initial interest comes from IIniciales, or from Capitalizacion when that
            ' is zero or absent.
            xValoresAnticipado = get_ValoresAnticipados(CStr(oPrestamo.Ctivo))
            If xValoresAnticipado.SelectSingleNode("RESPUESTA/GENERALES") IsNot Nothing Then
                If xValoresAnticipado.SelectSingleNode("RESPUESTA/GENERALES").Attributes("DGracia") IsNot Nothing Then
                    oPrestamo.DiasIncorporacion = CInt(xValoresAnticipado.SelectSingleNode("RESPUESTA/GENERALES").Attributes("DGracia").Value)
                End If
                If xValoresAnticipado.SelectSingleNode("RESPUESTA/GENERALES").Attributes("IIniciales") IsNot Nothing Then
                    dInteresIniciales = CDec(xValoresAnticipado.SelectSingleNode("RESPUESTA/GENERALES").Attributes("IIniciales").Value)
                End If
                If dInteresIniciales = 0 AndAlso xValoresAnticipado.SelectSingleNode("RESPUESTA/GENERALES").Attributes("Capitalizacion") IsNot Nothing Then
                    dInteresIniciales = CDec(xValoresAnticipado.SelectSingleNode("RESPUESTA/GENERALES").Attributes("Capitalizacion").Value)
                End If
            End If

            ' Vouchers of type REINTEGRO sum into reimbursements, those of type CXC into
            ' anticipated receivables; other types and nodes lacking Valor or TipoComprobante are
            ' ignored.
            For Each xNodoReintegro As XmlNode In xValoresAnticipado.SelectNodes("RESPUESTA/GENERALES/REINTEGROS")
                If xNodoReintegro.Attributes("Valor") IsNot Nothing AndAlso xNodoReintegro.Attributes("TipoComprobante") IsNot Nothing Then
                    If xNodoReintegro.Attributes("TipoComprobante").Value.Trim().ToUpper() = "REINTEGRO" Then
                        dTotalReintegros += CDec(xNodoReintegro.Attributes("Valor").Value)
                    ElseIf xNodoReintegro.Attributes("TipoComprobante").Value.Trim().ToUpper() = "CXC" Then
                        dcxcAnticipado += CDec(xNodoReintegro.Attributes("Valor").Value)
                    End If
                End If
            Next

            ' Once the first due date has passed, the initial interest still to reimburse is the
            ' unused incorporation days times the daily amount, minus reimbursements already made.
            ' Example: 30 days, 24 elapsed under Days360, 300,000 gives 60,000; reimbursements of
            ' 80,000 leave 0 and an excess of 20,000 that moves into CXCIntInicial.
            If dFechaMesCorteEvaluacion > oPrestamo.FechaInicial And oPrestamo.DiasIncorporacion > 0 Then
                If oPrestamo.DiasIncorporacion > 0 AndAlso oPrestamo.DiasIncorporacion - oDays360.Days360(oPrestamo.FechaDesembolso, oPrestamo.FechaInicial) > 0 Then
                    dCXPIntIniXReintegrar = Math.Round((oPrestamo.DiasIncorporacion - oDays360.Days360(oPrestamo.FechaDesembolso, oPrestamo.FechaInicial)) * (dInteresIniciales / oPrestamo.DiasIncorporacion), 0)
                    If dTotalReintegros > dCXPIntIniXReintegrar Then
                        dReintegroExcedente = dTotalReintegros - dCXPIntIniXReintegrar
                        dCXPIntIniXReintegrar = 0
                    Else
                        dCXPIntIniXReintegrar -= dTotalReintegros
                    End If
                    SaldosCorte = SaldosCorte & " CXPIntIniXReintegrar='" & dCXPIntIniXReintegrar & "'"
                Else
                    SaldosCorte = SaldosCorte & " CXPIntIniXReintegrar='" & 0 & "'"
                    dCXPIntIniXReintegrar = 0
                    dReintegroExcedente = dTotalReintegros - dCXPIntIniXReintegrar
                End If
            Else
                SaldosCorte = SaldosCorte & " CXPIntIniXReintegrar='" & 0 & "'"
                dCXPIntIniXReintegrar = 0
                dReintegroExcedente = dTotalReintegros - dCXPIntIniXReintegrar
            End If

            ' Days beyond the incorporation period become receivable initial interest, plus the
            ' reimbursement excess and the anticipated receivables; e.g. 36 days against 30 at
            ' 10,000 per day adds 60,000.
            If oPrestamo.DiasIncorporacion > 0 AndAlso oDays360.Days360(oPrestamo.FechaDesembolso, oPrestamo.FechaInicial) - oPrestamo.DiasIncorporacion > 0 Then
                SaldosCorte = SaldosCorte & " CXCIntInicial='" & (Math.Round((oDays360.Days360(oPrestamo.FechaDesembolso, oPrestamo.FechaInicial) - oPrestamo.DiasIncorporacion) * (dInteresIniciales / oPrestamo.DiasIncorporacion), 0) + Math.Round(dReintegroExcedente, 0) + Math.Round(dcxcAnticipado, 0)) & "'"
            Else
                SaldosCorte = SaldosCorte & " CXCIntInicial='" & (Math.Round(dReintegroExcedente, 0) + Math.Round(dcxcAnticipado, 0)) & "'"
            End If

            ' Before the first due date, the payable initial interest still to accrue is the
            ' incorporation days not yet elapsed at the cutoff times the daily amount.
            If oPrestamo.FechaInicial > dFechaMesCorteEvaluacion Then
                If oPrestamo.DiasIncorporacion > 0 Then
                    SaldosCorte = SaldosCorte & " CXPIntPendXCausar='" & Math.Round((oPrestamo.DiasIncorporacion - oDays360.Days360(oPrestamo.FechaDesembolso, dFechaMesCorteEvaluacion)) * (dInteresIniciales / oPrestamo.DiasIncorporacion), 0) & "'"
                Else
                    SaldosCorte = SaldosCorte & " CXPIntPendXCausar='" & 0 & "'"
                End If
            Else
                SaldosCorte = SaldosCorte & " CXPIntPendXCausar='" & 0 & "'"
            End If

            If oPrestamo.DiasIncorporacion = 0 Then
                SaldosCorte = SaldosCorte & " CXPInteresAnticipado='" & 0 & "'"
            Else
                ' Same unused-day amount as CXPIntIniXReintegrar but before reimbursements and
                ' independent of the cutoff; written only when positive.
                If Math.Round((oPrestamo.DiasIncorporacion - oDays360.Days360(oPrestamo.FechaDesembolso, oPrestamo.FechaInicial)) * (dInteresIniciales / oPrestamo.DiasIncorporacion), 0) > 0 Then
                    SaldosCorte = SaldosCorte & " CXPInteresAnticipado='" & Math.Round((oPrestamo.DiasIncorporacion - oDays360.Days360(oPrestamo.FechaDesembolso, oPrestamo.FechaInicial)) * (dInteresIniciales / oPrestamo.DiasIncorporacion), 0) & "'"
                Else
                    SaldosCorte = SaldosCorte & " CXPInteresAnticipado='" & 0 & "'"
                End If
            End If

            ' Interest arrears of earlier installments, written unrounded.
            SaldosCorte = SaldosCorte & " CXCInteresCorriente='" & dValorInteresMora & "'"

            If ConceptoCargoValores.ContainsKey("ValorMoraC") Then
                SaldosCorte += String.Format(" CXPInteresCorriente='{0}'", ConceptoCargoValores("ValorMoraC"))
            Else
                SaldosCorte += " CXPInteresCorriente='0'"
            End If
            If ConceptoCargoValores.ContainsKey("ValorMoraS") Then
                SaldosCorte += String.Format(" CXPInteresSeguro='{0}'", ConceptoCargoValores("ValorMoraS"))
            Else
                SaldosCorte += " CXPInteresSeguro='0'"
            End If

            SaldosCorte = SaldosCorte & " SaldoMoraAporte='" & dValorAportes & "'"
            SaldosCorte = SaldosCorte & " SaldoMoraSeguro='" & dValorSeguro & "'"

            For Each sConcepto As String In dDefaultCXC.Keys
                If dDefaultMora.ContainsKey(sConcepto) Then
                    SaldosCorte = SaldosCorte & " SaldoMora" & sConcepto & "='" & (dDefaultCXC(sConcepto) - dDefaultMora(sConcepto)) & "'"
                End If
            Next

            If xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/Ctivo") IsNot Nothing AndAlso xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/Plazo") IsNot Nothing Then
                ' Months for the bond are the Days360 count from the original first due date to
                ' the cutoff over 30, rounded up; 45 days gives 2. Ctivo and Plazo must be in the
                ' header, otherwise only a trace is written and the bond fragment is omitted.
                iMesesCorteMes = CInt(Math.Ceiling(oDays360.Days360(fechaMesSinco, dFechaMesEvaluacion) / 30))
                SaldosCorte += calcularFianza(iMesesCorteMes, xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/Ctivo").InnerText, CInt(xDocPrestamo.DocumentElement.SelectSingleNode("ENCABEZADO/Plazo").InnerText))
            Else
                Trace.we7Trace.GetInstance.escribir(1, "SaldosCorteTotales", "Error: No encontró Nodo Ctivo, Plazo")
            End If

            If dTotalOtros <> 0 Then
                SaldosCorte += getNodoOtrosConceptos(xDocParametros, False)
            End If
        End If

        ' Closes the opening tag; getXMLLiquidacion builds the element content from the
        ' dictionaries filled above, the selected PagoTotal copy and the rounded remaining
        ' capital.
        SaldosCorte += " >"
        SaldosCorte += getXMLLiquidacion(FechaCorte, xDocCargosPago, conceptosPagoTotal2, xDocConceptosPrestamo, dPagosActivosValores, dcargosValoresMora, dcargosValores, dCXCDicionario, oPrestamo, dSaldoCapital)
        SaldosCorte += "</SALDOSCORTE>"
        Return SaldosCorte
    End Function

    ''' <summary>
    ''' Predicate for the loan's charges: the guarantee (AVAL) charge.
    ''' </summary>
    Private Function buscarCargoAval(ByVal pi_oCargo As PrestamosCargos) As Boolean
        ' UCase makes the match case-insensitive, so any capitalisation of "AVAL" qualifies.
        Return UCase(pi_oCargo.Nombre) = "AVAL"
    End Function

End Class
