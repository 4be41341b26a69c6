' Computes late-payment (mora) charges and per-concept installment amounts for a loan from layered
' XML configuration. Each method reads the product's PagoCuota document, whose PGCUOTA/PCUOTA rows
' define the concepts. A concept counts only when the caller's flags enable it and its row is
' ACTIVO. The two mora functions then apply the row's REGLA using company settings, the IMora rate
' and the shared parameters. Both mora functions share the XProductoO, Me.xConfEmpresa and
' sConceptosC caches, so whichever runs first fills sConceptosC for later calls. getPagosCuota
' instead turns each concept into a name="value" text fragment.
Imports System.Xml.Serialization
Imports Trace
Imports PrisaDex
Imports System.Xml
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports mxparser
Imports System.Math
Imports System.Text

Partial Public Class PRSTSM
#Region "Atributos"

#End Region
#Region "Funciones Antiguas"

#Region "Pagos segun Metodologia"
    'Funcion para calcular el los pagos segun su metodologia de pago
    Private Function aplPagosDMetodologia(ByVal isVencido As Boolean, ByVal xXMLConfigPagos As XmlDocument, ByVal dFechaPago As Date, ByVal dFechaPagoReal As Date, ByVal iCuotas As Integer, ByVal dDiasMora As Integer, ByVal sFlags As String, ByVal dValorCapitalCuota As Decimal, ByVal dValorInteresCuota As Decimal, ByVal oCmdEjecutar As SqlCommand) As Decimal
        ' Data-access object used for the product, company configuration, calculation mode and
        ' loan concepts; it is keyed by gsIdKatios.
        Dim gs_OCK As New FRNKatios(gsIdKatios)

        Dim xProducto As New XmlDocument
        Dim xProducto2 As New XmlDocument
        Dim xDiferidos As New XmlDocument
        ' Selects the mora formula below. "FINANCIERO" compounds the rate, while "LINEAL" and any
        ' other value use the simple daily formula.
        Dim FormaNPagoInteresDefault As String = gs_OCK.getConfiguracionCalculoFinanciero
        Dim sConfPagos As String
        ' Used only by the FINANCIERO branch, which counts days on a 30/360 basis.
        Dim oDays360 As New Days360
        Dim aplcp As Boolean = True
        ' Defaults apply when the company payment configuration lacks the matching CONFIG code. Of
        ' these flags, only aplimora changes the result of this function.
        Dim aplimora As Boolean = True
        Dim aplcmorat As Boolean = False
        ' A product document already held on the instance is reused; otherwise it is fetched with
        ' the caller's command object.
        If (XProductoO Is Nothing) Then
            xProducto = gs_OCK.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xProducto = XProductoO
        End If

        Dim xConfPago As XmlNode = xProducto.SelectSingleNode("/RESPUESTA/row")
        ' PagoCuota holds a whole XML document as text. It is parsed separately so its PCUOTA rows
        ' can be queried. A product without a /RESPUESTA/row node or PagoCuota attribute raises
        ' NullReferenceException here.
        xProducto2.LoadXml(xConfPago.Attributes("PagoCuota").InnerText)
        Dim xConfEmpresa As New XmlDocument
        ' Reuses the instance's company configuration when present, avoiding another fetch.
        If (Me.xConfEmpresa Is Nothing) Then
            xConfEmpresa = gs_OCK.empresa_Configuracionv2()
        Else
            xConfEmpresa = Me.xConfEmpresa
        End If
        Dim xConfLista As XmlNode
        xConfLista = xConfEmpresa.SelectSingleNode("/RESPUESTA/katios")
        If Not xConfLista.Attributes("XMLConfigPagos") Is Nothing Then
            ' The XMLConfigPagos attribute carries bare XML text, so an ISO-8859-1 declaration is
            ' prepended before parsing.
            sConfPagos = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" + Trim(xConfLista.Attributes("XMLConfigPagos").InnerText)
            ' The payment configuration is loaded into a new document, so a cached
            ' Me.xConfEmpresa keeps the /RESPUESTA/katios row.
            xConfEmpresa = New XmlDocument
            xConfEmpresa.LoadXml(sConfPagos)
            ' Each CONFIG node is found by CODIGO and its VALOR goes through CBool. VALOR must
            ' therefore be True, False or numeric, or an InvalidCastException is raised.
            If Not xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") Is Nothing Then
                aplcp = CBool(xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value)
            End If
            If Not xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']") Is Nothing Then
                aplimora = CBool(xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']").Attributes.GetNamedItem("VALOR").Value)
            End If
            If Not xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']") Is Nothing Then
                aplcmorat = CBool(xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']").Attributes.GetNamedItem("VALOR").Value)
            End If
        End If
        'Flags
        Dim xFlags As XmlDocument
        ' A Nothing sFlags also equals "" in VB, so xFlags stays Nothing. Every row then keeps
        ' aplica False and the function returns 0.
        If Not sFlags = "" Then
            xFlags = New XmlDocument
            xFlags.LoadXml(sFlags)
        End If
        ' sConceptosC caches the loan's concepts as text. The first call queries and stores it,
        ' and later calls re-parse the string instead of querying again.
        If sConceptosC Is Nothing Then
            xDiferidos = gs_OCK.get_VConceptosPrestamo(Me.IdPrestamo, oCmdEjecutar)
            sConceptosC = xDiferidos.OuterXml
        Else
            xDiferidos.LoadXml(sConceptosC)
        End If

        ' Each qualifying row adds to the function's own return value, which starts at 0. Rows
        ' that add nothing leave the total unchanged.
        For Each xColaDatos As XmlNode In xProducto2.SelectNodes("PGCUOTA/PCUOTA")
            Dim aplica As Boolean = False
            If Not xFlags Is Nothing Then
                ' Enabling a row requires a FLAG with the same NOMBRE and TIPO='CUOTA' whose
                ' APLICA converts to True. A missing flag leaves the row off.
                If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']") Is Nothing Then
                    aplica = CBool(xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']").Attributes("APLICA").Value)
                End If
            End If

            ' ACTIVO is read only after aplica is True; a row with no ACTIVO attribute raises an
            ' exception at that point.
            If aplica AndAlso CBool(xColaDatos.Attributes("ACTIVO").Value) Then
                If Not xColaDatos.Attributes("REGLA") Is Nothing Then
                    ' Rows without REGLA, or with a rule other than MORA or %XDIASMORA, add
                    ' nothing.
                    Select Case xColaDatos.Attributes("REGLA").Value
                        Case "MORA"
                            'Revisar en la Matriz
                            If xXMLConfigPagos.OuterXml <> "" Then
                                ' An unloaded XmlDocument has an empty OuterXml, so the check
                                ' above keeps DocumentElement from being dereferenced. The matrix
                                ' must also hold a FLAG for this concept whose MORA value is True.
                                If Not xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "']") Is Nothing Then
                                    If CBool(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "']").Attributes.GetNamedItem("MORA").Value) Then
                                        'Si es un Pago Futuro No aplica Cobro Moratorio
                                        If dFechaPago < Me.FechaInicial.AddMonths(Me.PRSTMSSALDOS.Cpagadas - 1) Then
                                            ' The cutoff is FechaInicial moved forward by one
                                            ' month less than the paid-installment count. With
                                            ' Cpagadas 3 it lies two months after FechaInicial,
                                            ' and only payment dates earlier than that are
                                            ' charged.
                                            Dim EsMora As Integer
                                            ' When ARMORA is on, an installment whose year and
                                            ' month match FechaInicial plus iCuotas months is
                                            ' exempt. The yyyyMM values are compared as numbers,
                                            ' so the day of the month is ignored. When ARMORA is
                                            ' off, every installment that reaches this point is
                                            ' charged.
                                            If aplimora Then
                                                '¿Es la cuota mes anterior?
                                                If CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(iCuotas), "yyyyMM")) Then
                                                    EsMora = 0
                                                Else
                                                    EsMora = 1
                                                End If
                                            Else
                                                EsMora = 1
                                            End If

                                            ' EsMora is an Integer, and VB treats any nonzero
                                            ' value as True here.
                                            If EsMora Then
                                                'Usar La formulacion de los Conceptos Generados del Prestamo
                                                Dim xValorAuxConcepto As XmlNode
                                                Dim VCPXF As Decimal = 0
                                                xValorAuxConcepto = xDiferidos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "' and @SIGLA='" + xColaDatos.Attributes("SIGLA").Value + "']")
                                                ' Overdue installments take the concept's stored SC
                                                ' value. Otherwise the value is recomputed by
                                                ' calcularCuotaE.
                                                If isVencido Then
                                                    If Not xValorAuxConcepto Is Nothing Then
                                                        ' The SC text is converted implicitly to Decimal.
                                                        ' When no CONCEPTOSXFONDO row matches both NOMBRE
                                                        ' and SIGLA, VCPXF stays 0 and no charge results.
                                                        VCPXF = xValorAuxConcepto.Attributes("SC").Value
                                                    End If
                                                Else
                                                    VCPXF = calcularCuotaE(xColaDatos.Attributes("NOMBRE").Value, False, -1, -1)
                                                End If
                                                Select Case FormaNPagoInteresDefault.Trim.ToUpper
                                                    Case "LINEAL"
                                                        ' The monthly IMora rate is spread over 30 days and
                                                        ' multiplied by the days from dFechaPagoReal to
                                                        ' dFechaPago. For example, VCPXF 1000, IMora 3 and
                                                        ' 10 days gives 1000 × 0.001 × 10 = 10. Zero or
                                                        ' negative results, such as a payment date before
                                                        ' the real date, are skipped.
                                                        If CDbl(Math.Round(VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago), loParametros.Decimales)) > 0 Then
                                                            aplPagosDMetodologia += CDbl(Math.Round((VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago)), loParametros.Decimales))
                                                        End If
                                                    Case "FINANCIERO"
                                                        ' Converts the monthly IMora into an effective
                                                        ' annual rate. IMora 1 gives 1.01^12 − 1 ≈ 0.126825.
                                                        Dim petasaNM As Double = ((IMora / 100) + 1) ^ 12 - 1
                                                        ' The day count is replaced by a 30/360 count
                                                        ' between the two dates. Because dDiasMora is
                                                        ' reassigned, any %XDIASMORA row later in this loop
                                                        ' receives this count instead of the caller's value.
                                                        dDiasMora = oDays360.Days360(dFechaPagoReal, dFechaPago)
                                                        ' FV with zero payments and present value −VCPXF
                                                        ' yields VCPXF × (1 + rate)^(days/360), and
                                                        ' subtracting VCPXF leaves only the interest. With
                                                        ' VCPXF 1000, IMora 1 and 30 days, (1.126825)^(1/12)
                                                        ' = 1.01, so the charge is 10. Rounding here uses
                                                        ' oloParametros.Decimales.
                                                        If Math.Round(Financial.FV(petasaNM, dDiasMora / 360, 0, -VCPXF, DueDate.EndOfPeriod) - VCPXF, oloParametros.Decimales) > 0 Then
                                                            aplPagosDMetodologia += CDbl(Math.Round(Financial.FV(petasaNM, dDiasMora / 360, 0, -VCPXF, DueDate.EndOfPeriod) - VCPXF, oloParametros.Decimales))
                                                        End If
                                                    Case Else
                                                        ' Any unrecognized calculation mode falls back to
                                                        ' the same linear formula as LINEAL.
                                                        If CDbl(Math.Round(VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago), loParametros.Decimales)) > 0 Then
                                                            aplPagosDMetodologia += CDbl(Math.Round((VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago)), loParametros.Decimales))
                                                        End If
                                                End Select
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Case "%XDIASMORA"
                            ' dcimaExc persists across the row's exceptions. An exception without
                            ' PORCENTAJE reuses the last percentage, or 0, which never triggers.
                            Dim dcimaExc As Decimal = 0
                            Dim dPagoDias As Decimal = 0
                            Dim dMoraCuota As Decimal = 0
                            If Not xColaDatos.Attributes("COBRO") Is Nothing Then
                                ' COBRO picks the base for the percentage charge: capital plus
                                ' interest, capital only, or interest only. Unknown values use
                                ' capital plus interest.
                                Select Case xColaDatos.Attributes("COBRO").Value
                                    Case "K+I"
                                        dPagoDias = Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales)
                                        ' calcularPorcentajeMora receives the day count, the
                                        ' rounded base and the concept name. dPagoDias keeps the
                                        ' same base for the exception test below.
                                        dMoraCuota = calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales), xColaDatos.Attributes("NOMBRE").Value)
                                    Case "K"
                                        dPagoDias = Math.Round(dValorCapitalCuota, loParametros.Decimales)
                                        dMoraCuota = calcularPorcentajeMora(dDiasMora, Math.Round(dValorCapitalCuota, loParametros.Decimales), xColaDatos.Attributes("NOMBRE").Value)
                                    Case "I"
                                        dPagoDias = Math.Round(dValorInteresCuota, loParametros.Decimales)
                                        dMoraCuota = calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota, loParametros.Decimales), xColaDatos.Attributes("NOMBRE").Value)
                                    Case Else
                                        dPagoDias = Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales)
                                        dMoraCuota = calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales), xColaDatos.Attributes("NOMBRE").Value)
                                End Select
                                'EXCEPCIONES
                                If Not xColaDatos.SelectSingleNode("EXCEPCIONES") Is Nothing Then
                                    ' Only the %MENORVALORCTOTAL exception is recognized, compared
                                    ' trimmed and uppercased. Other exception names are ignored.
                                    For Each xExcepcion As XmlNode In xColaDatos.SelectNodes("EXCEPCIONES/EXCEPCION")
                                        Select Case xExcepcion.Attributes("NOMBRE").Value.Trim.ToUpper
                                            Case "%MENORVALORCTOTAL"
                                                If Not xExcepcion.Attributes("PORCENTAJE") Is Nothing Then
                                                    dcimaExc = xExcepcion.Attributes("PORCENTAJE").Value
                                                End If
                                                ' Cancels the charge when the base is below the
                                                ' given share of the total installment. For example,
                                                ' ValorCuotaTotal 500 with PORCENTAJE 10 gives a
                                                ' threshold of 50, so a base of 40 is not charged.
                                                If dPagoDias < (Me.ValorCuotaTotal * (dcimaExc / 100)) Then
                                                    dMoraCuota = 0
                                                End If
                                        End Select
                                    Next
                                End If
                                ' The charge is added, possibly zeroed by an exception.
                                aplPagosDMetodologia += dMoraCuota
                            Else
                                ' Without COBRO, capital plus interest is the base and no
                                ' exceptions are checked.
                                aplPagosDMetodologia += calcularPorcentajeMora(dDiasMora, Math.Round(dValorInteresCuota + dValorCapitalCuota, loParametros.Decimales), xColaDatos.Attributes("NOMBRE").Value)
                            End If
                        Case Else

                    End Select
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Single-concept variant of aplPagosDMetodologia, evaluating only the PCUOTA row named
    ''' sNombre. Its MORA rule matches the loop above. Its %XDIASMORA rule bases the charge on saldo
    ''' capital and interest when overdue, or on dValorCuota otherwise, and ignores COBRO and
    ''' exceptions.
    ''' </summary>
    Private Function aplPagosEDMetodologia(ByVal isVencido As Boolean, ByVal xXMLConfigPagos As XmlDocument, ByVal dFechaPago As Date, ByVal dFechaPagoReal As Date, ByVal iCuotas As Integer, ByVal dDiasMora As Integer, ByVal sNombre As String, ByVal sFlags As String, ByVal dValorCuota As Decimal, ByVal oCmdEjecutar As SqlCommand) As Decimal
        Dim gs_OCK As New FRNKatios(gsIdKatios)

        Dim xProducto As New XmlDocument
        Dim xProducto2 As New XmlDocument
        Dim xDiferidos As New XmlDocument
        Dim xConfPagos As XmlNode
        Dim sConfPagos As String

        ' Same product-document reuse as aplPagosDMetodologia.
        If (XProductoO Is Nothing) Then
            xProducto = gs_OCK.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xProducto = XProductoO
        End If
        'Configuraciones empresariales
        Dim xConfEmpresa As New XmlDocument
        Dim FormaNPagoInteresDefault As String = gs_OCK.getConfiguracionCalculoFinanciero
        Dim oDays360 As New Days360
        Dim aplcp As Boolean = True
        Dim aplimora As Boolean = True
        Dim aplcmorat As Boolean = False
        ' Company configuration is read as in aplPagosDMetodologia. Only aplimora affects this
        ' result.
        If (Me.xConfEmpresa Is Nothing) Then
            xConfEmpresa = gs_OCK.empresa_Configuracionv2()
        Else
            xConfEmpresa = Me.xConfEmpresa
        End If
        Dim xConfLista As XmlNode
        xConfLista = xConfEmpresa.SelectSingleNode("/RESPUESTA/katios")
        If Not xConfLista.Attributes("XMLConfigPagos") Is Nothing Then
            sConfPagos = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" + Trim(xConfLista.Attributes("XMLConfigPagos").InnerText)
            xConfEmpresa = New XmlDocument
            xConfEmpresa.LoadXml(sConfPagos)
            If Not xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") Is Nothing Then
                aplcp = CBool(xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value)
            End If
            If Not xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']") Is Nothing Then
                aplimora = CBool(xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='ARMORA']").Attributes.GetNamedItem("VALOR").Value)
            End If
            If Not xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']") Is Nothing Then
                aplcmorat = CBool(xConfEmpresa.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='CMORAT']").Attributes.GetNamedItem("VALOR").Value)
            End If
        End If

        'Configuraciones de Pago
        xConfLista = xProducto.SelectSingleNode("/RESPUESTA/row")
        ' xConfLista now points at the product row, whose PagoCuota text supplies the concept
        ' rows.
        xProducto2.LoadXml(xConfLista.Attributes("PagoCuota").InnerText)

        'Flags
        Dim xFlags As XmlDocument
        ' An empty or Nothing sFlags leaves xFlags Nothing, so apl stays False and the result is
        ' 0.
        If Not sFlags = "" Then
            xFlags = New XmlDocument
            xFlags.LoadXml(sFlags)
        End If

        ' Shares the sConceptosC cache with aplPagosDMetodologia. Either function may be the one
        ' that fills it.
        If sConceptosC Is Nothing Then
            xDiferidos = gs_OCK.get_VConceptosPrestamo(Me.IdPrestamo, oCmdEjecutar)
            sConceptosC = xDiferidos.OuterXml
        Else
            xDiferidos.LoadXml(sConceptosC)
        End If

        ' The concept is located by the caller's name. No match leaves xConfPagos Nothing, apl
        ' False and a result of 0.
        xConfPagos = xProducto2.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" + sNombre + "']")
        Dim apl As Boolean = False
        If Not xConfPagos Is Nothing Then
            If Not xFlags Is Nothing Then
                If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xConfPagos.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']") Is Nothing Then
                    apl = CBool(xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xConfPagos.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']").Attributes("APLICA").Value)
                End If
            End If
        End If

        ' AndAlso reads ACTIVO only when apl is True, and apl can only be True when xConfPagos was
        ' found.
        If apl AndAlso CBool(xConfPagos.Attributes("ACTIVO").Value) Then
            If Not xConfPagos Is Nothing Then

                If Not xConfPagos.Attributes("REGLA") Is Nothing Then

                    Select Case xConfPagos.Attributes("REGLA").Value
                        Case "MORA"
                            'Revisar en la Matriz
                            If xXMLConfigPagos.OuterXml <> "" Then
                                If Not xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='" + xConfPagos.Attributes("NOMBRE").Value + "']") Is Nothing Then
                                    If CBool(xXMLConfigPagos.DocumentElement.SelectSingleNode("FLAG[@NOMBRE='" + xConfPagos.Attributes("NOMBRE").Value + "']").Attributes.GetNamedItem("MORA").Value) Then
                                        'Si es un Pago Futuro No aplica Cobro Moratorio
                                        If dFechaPago < Me.FechaInicial.AddMonths(Me.PRSTMSSALDOS.Cpagadas - 1) Then
                                            Dim EsMora As Integer
                                            If aplimora Then
                                                '¿Es la cuota mes anterior?
                                                If CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(iCuotas), "yyyyMM")) Then
                                                    EsMora = 0
                                                Else
                                                    EsMora = 1
                                                End If
                                            Else
                                                EsMora = 1
                                            End If

                                            If EsMora Then
                                                'Usar La formulacion de los Conceptos Generados del Prestamo
                                                Dim xValorAuxConcepto As XmlNode
                                                Dim VCPXF As Decimal = 0
                                                xValorAuxConcepto = xDiferidos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" + xConfPagos.Attributes("NOMBRE").Value + "' and @SIGLA='" + xConfPagos.Attributes("SIGLA").Value + "']")
                                                ' The base is the stored SC value when overdue (0 if
                                                ' the concept is absent), otherwise calcularCuotaE.
                                                If isVencido Then
                                                    If Not xValorAuxConcepto Is Nothing Then
                                                        VCPXF = xValorAuxConcepto.Attributes("SC").Value
                                                    End If
                                                Else
                                                    VCPXF = calcularCuotaE(xConfPagos.Attributes("NOMBRE").Value, False, -1, -1)
                                                End If
                                                Select Case FormaNPagoInteresDefault.Trim.ToUpper
                                                    Case "LINEAL"
                                                        ' Linear daily charge from IMora / 30, added only
                                                        ' when the rounded amount is positive.
                                                        If CDbl(Math.Round(VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago), loParametros.Decimales)) > 0 Then
                                                            aplPagosEDMetodologia += CDbl(Math.Round((VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago)), loParametros.Decimales))
                                                        End If
                                                    Case "FINANCIERO"
                                                        ' Compounds monthly IMora into an annual rate for
                                                        ' the FV-based calculation.
                                                        Dim petasaNM As Double = ((IMora / 100) + 1) ^ 12 - 1
                                                        ' The 30/360 reassignment matters less here because
                                                        ' no other rule runs after it in this call.
                                                        dDiasMora = oDays360.Days360(dFechaPagoReal, dFechaPago)
                                                        If Math.Round(Financial.FV(petasaNM, dDiasMora / 360, 0, -VCPXF, DueDate.EndOfPeriod) - VCPXF, oloParametros.Decimales) > 0 Then
                                                            aplPagosEDMetodologia += CDbl(Math.Round(Financial.FV(petasaNM, dDiasMora / 360, 0, -VCPXF, DueDate.EndOfPeriod) - VCPXF, oloParametros.Decimales))
                                                        End If
                                                    Case Else
                                                        ' Any other calculation mode falls back to the
                                                        ' linear formula.
                                                        If CDbl(Math.Round(VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago), loParametros.Decimales)) > 0 Then
                                                            aplPagosEDMetodologia += CDbl(Math.Round((VCPXF * (IMora / 100 / 30) * DateDiff(DateInterval.Day, dFechaPagoReal, dFechaPago)), loParametros.Decimales))
                                                        End If

                                                End Select
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        Case "%XDIASMORA"
                            ' Overdue installments use the saldo interest plus saldo capital (SCAI
                            ' + SCAK), rounded. Otherwise dValorCuota from the caller is used.
                            If isVencido Then
                                ' Assignment rather than +=, though this is the only contribution
                                ' on this path.
                                aplPagosEDMetodologia = calcularPorcentajeMora(dDiasMora, Math.Round(Me.PRSTMSSALDOS.SCAI + Me.PRSTMSSALDOS.SCAK, loParametros.Decimales), xConfPagos.Attributes("NOMBRE").Value)
                            Else
                                aplPagosEDMetodologia = calcularPorcentajeMora(dDiasMora, dValorCuota, xConfPagos.Attributes("NOMBRE").Value)
                            End If
                        Case Else

                    End Select
                End If
            End If
        End If
    End Function


#End Region

    ''' <summary>
    ''' Builds a string of name="value" fragments, one for each concept in the product's PagoCuota
    ''' rows except capital and interest. Enabled and active concepts carry their value, and the
    ''' rest carry 0.
    ''' </summary>
    Private Function getPagosCuota(ByVal isVencido As Boolean, ByVal sFlags As String, ByVal oCmdEjecutar As SqlCommand) As String
        Dim gs_OCK As New FRNKatios(gsIdKatios)
        getPagosCuota = ""

        Dim xProducto As New XmlDocument
        Dim xProducto2 As New XmlDocument
        Dim xConfPagos As XmlNode

        ' Names excluded from the output, compared uppercased after the concept name is
        ' normalized.
        Dim CopyKeyAuxArr As String = "Capital,Intereses,Interes"

        If (XProductoO Is Nothing) Then
            xProducto = gs_OCK.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xProducto = XProductoO
        End If

        'Configuraciones de Pago
        xConfPagos = xProducto.SelectSingleNode("/RESPUESTA/row")
        ' A missing product row or PagoCuota attribute raises NullReferenceException here.
        xProducto2.LoadXml(xConfPagos.Attributes("PagoCuota").InnerText)
        'Flags
        Dim xFlags As XmlDocument
        ' With no flags every concept is disabled, so every non-excluded concept is written with
        ' 0.
        If Not sFlags = "" Then
            xFlags = New XmlDocument
            xFlags.LoadXml(sFlags)
        End If

        Dim xDiferidos As New XmlDocument

        ' Loan concepts are queried only for overdue installments and are not taken from
        ' sConceptosC. When not overdue, xDiferidos stays empty and is never dereferenced.
        If isVencido Then
            xDiferidos = gs_OCK.get_VConceptosPrestamo(Me.IdPrestamo, oCmdEjecutar)
        End If

        For Each xColaDatos As XmlNode In xProducto2.SelectNodes("PGCUOTA/PCUOTA")
            Dim nombre As String = xColaDatos.Attributes("NOMBRE").Value.ToLower.Trim
            ' Lowercases and trims the name, then capitalizes the first letter. " SEGURO" becomes
            ' "Seguro". An empty name makes First throw InvalidOperationException.
            nombre = nombre.First.ToString.ToUpper & nombre.Substring(1)
            Dim apl As Boolean = False
            If Not xFlags Is Nothing Then
                If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']") Is Nothing Then
                    apl = CBool(xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']").Attributes("APLICA").Value)
                End If
            End If
            ' Capital, Intereses and Interes rows produce no fragment at all.
            If Not CopyKeyAuxArr.ToUpper.Trim.Split(","c).Contains(nombre.ToUpper.Trim) Then
                If apl AndAlso CBool(xColaDatos.Attributes("ACTIVO").Value) Then
                    If isVencido Then
                        Dim xValorAuxConcepto As XmlNode
                        ' Looks up the concept by both NOMBRE and SIGLA.
                        xValorAuxConcepto = xDiferidos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" + xColaDatos.Attributes("NOMBRE").Value + "' and @SIGLA='" + xColaDatos.Attributes("SIGLA").Value + "']")
                        If Not xValorAuxConcepto Is Nothing Then
                            Dim VCPXF As Decimal = xValorAuxConcepto.Attributes("SC").Value
                            ' Appends a leading space, the normalized name and the value in double
                            ' quotes, giving the form ` Seguro="value"`.
                            getPagosCuota = getPagosCuota & " " & nombre & "=""" & VCPXF & """"
                        Else
                            ' A concept with no stored row is still written, with 0.
                            Dim VCPXF As Decimal = 0
                            getPagosCuota = getPagosCuota & " " & nombre & "=""" & VCPXF & """"
                        End If
                    Else
                        ' When not overdue, the value comes from calcularCuotaE, as in the mora
                        ' functions.
                        Dim VCPXF As Decimal = calcularCuotaE(xColaDatos.Attributes("NOMBRE").Value, False, -1, -1)
                        getPagosCuota = getPagosCuota & " " & nombre & "=""" & VCPXF & """"
                    End If
                Else
                    ' Disabled or inactive concepts are still written, with 0. Together with the
                    ' branch above, each non-excluded row yields exactly one fragment.
                    If Not CopyKeyAuxArr.ToUpper.Trim.Split(","c).Contains(nombre.ToUpper.Trim) Then
                        getPagosCuota = getPagosCuota & " " & nombre & "=""" & 0 & """"
                    End If
                End If
            End If
        Next
        ' Each fragment starts with a space. When no fragment is written, the result is the empty
        ' string.
        Return getPagosCuota
    End Function
#End Region
End Class
