' Applies a loan payment during the DURANTE state by sweeping installments in a fixed order:
' overdue (VENCIDAS), then current (ACTUALES), then future (FUTURAS). Each group runs only when
' its policy passes validarPolitica and its flag in xParametros says APLICA. The XmlDocument
' returned by each pagarCS call is handed to the next call, so results build up across groups. The
' other methods compute the Gac concept for one installment: they take the Gac share out of the
' by-reference payment amount, record it in oPrstm.oDetalle and return a CONCEPTO XML fragment.
' All of them rely on the shared oPrstm loan object held by the class.
Imports PrisaDex

Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' Returns the document built up by the pagarCS calls, or xDoc when only the saldo-a-favor step
    ''' assigns it; it stays Nothing when no step runs. valorAbonar is the amount handed to each
    ''' pagarCS call, and the flag checks below can override it before each group is paid.
    ''' </summary>
    Private Function duranteS(ByVal xDoc As XmlDocument, ByVal xParametros As XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As XmlDocument
        Dim bPago, aplicoSFCuota As Boolean
        Dim tmp2 As XmlDocument
        Dim valorAbonar As Decimal
        Dim cantCuotas As Integer
        Dim xAtr As XmlAttribute
        Dim xCuota As XmlNode
        bPago = True
        aplicoSFCuota = False
        valorAbonar = -1
        Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Estado DURANTE Entro")
        ' InnerText is converted implicitly to Decimal, so a VLR attribute that is not numeric
        ' raises here before any installment is touched.
        valorAbonar = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText
        'Verificar si el barrido de cuotas va a tener dentro del Flag de Saldos a Favor
        Dim bSFCuota As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value

        ' When ASFCUOTA applies, the loan's saldo a favor replaces the VLR amount entirely; the
        ' two are not added. For example, VLR 200000 with a saldo a favor of 50000 sends 50000 to
        ' the sweep.
        If bSFCuota Then
            Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            valorAbonar = oPrstm.PRSTMSSALDOS.SaldoAFavor
            aplicoSFCuota = True
        End If
        'Consultar si Aplica Abonos a Capital para manejarlo en el modelo General (Barrido de cuotas)
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']") IsNot Nothing Then
            ' Unlike the flags that follow, ABCAPITAL is not gated by validarPolitica; only the
            ' flag's presence and its APLICA value matter.
            Dim bAporteCapital As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']").Attributes("APLICA").Value
            If bAporteCapital Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
                valorAbonar = 0
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If
        End If
        ' AndAlso short-circuits, so the APVCAPITAL flag is looked up only after the policy
        ' passes. Setting valorAbonar to 0 here happens before the VENCIDAS payment, and nothing
        ' in this method restores the earlier value for later groups.
        If validarPolitica("DURANTE", "APVCAPITAL", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APVCAPITAL']") IsNot Nothing Then
            Dim bAporteVCapital As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APVCAPITAL']").Attributes("APLICA").Value
            If bAporteVCapital Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREVENCIDAS Entro")
                valorAbonar = 0
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREVENCIDAS Salio")
            End If
        End If
        'Pago de cuotas correspondientes a vencidas 
        If validarPolitica("DURANTE", "APAGOVEN", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOVEN']") IsNot Nothing Then
            Dim bPagoVen As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOVEN']").Attributes("APLICA").Value
            If bPagoVen Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Pago de cuotas VENCIDAS Entro")
                ' The first group passes Nothing as the prior result document; later groups chain
                ' tmp2 forward.
                tmp2 = pagarCS(xDoc, xParametros, "VENCIDAS", valorAbonar, bPago, oCmdEjecutar, lError, Nothing)
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Pago de cuotas VENCIDAS Salio")
            End If
        End If
        'Consultar si se va a definir en el pago algun aporte a capital (Aplica para modelo barrido de cuotas) y entre las vencidas
        If validarPolitica("DURANTE", "APACAPITAL", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APACAPITAL']") IsNot Nothing Then
            Dim bAporteCapital As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APACAPITAL']").Attributes("APLICA").Value
            If bAporteCapital Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREACTUALES Entro")
                valorAbonar = 0
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREACTUALES Salio")
            End If
        End If
        If validarPolitica("DURANTE", "APAGOACT", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOACT']") IsNot Nothing Then
            Dim bPagoAct As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOACT']").Attributes("APLICA").Value
            If bPagoAct Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Pago de cuotas ACTUALES Entro")
                ' If VENCIDAS did not run, tmp2 is still Nothing at this point and is passed as
                ' such.
                tmp2 = pagarCS(xDoc, xParametros, "ACTUALES", valorAbonar, bPago, oCmdEjecutar, lError, tmp2)
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Pago de cuotas ACTUALES Salio")
            End If
        End If

        ' This flag has the same effect as the earlier capital flags but sits right before the
        ' FUTURAS sweep, so it affects only the future installments.
        If validarPolitica("DURANTE", "APFCAPITAL", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']") IsNot Nothing Then
            Dim bAporteFCapital As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']").Attributes("APLICA").Value
            If bAporteFCapital Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
                valorAbonar = 0
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")

            End If
        End If
        If validarPolitica("DURANTE", "APAGOFUT", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']") IsNot Nothing Then
            Dim bPagoFut As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']").Attributes("APLICA").Value
            If bPagoFut Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Entro")
                tmp2 = pagarCS(xDoc, xParametros, "FUTURAS", valorAbonar, bPago, oCmdEjecutar, lError, tmp2)
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Salio")
            End If
        End If
        ' The saldo a favor step also requires CUOTAAPAGAR in xDoc to have child installments,
        ' because the balance is attached to the last of them.
        If validarPolitica("DURANTE", "ASFAVOR", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']") IsNot Nothing AndAlso xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").HasChildNodes Then
            Dim bSaldoFavor As Boolean = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']").Attributes("APLICA").Value
            If bSaldoFavor Then
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica saldo a favor Entro")
                'Agregar saldo a Favor si es que lo hay
                If tmp2 Is Nothing Then
                    ' xDoc becomes the result when no payment step produced a document, so the
                    ' caller still gets the original payment document back.
                    tmp2 = xDoc
                End If
                If tmp2.OuterXml = "" Then
                    tmp2 = xDoc
                Else
                    If xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0 Then
                        xAtr = tmp2.CreateAttribute("SAFavor")
                        ' The attribute holds whatever valorAbonar is at this point. For example,
                        ' VLR 150000 with no capital flag gives SAFavor 150000, while any capital
                        ' flag that applied gives 0.
                        xAtr.Value = valorAbonar
                        ' This selects the last child of CUOTAAPAGAR, i.e. the most recent
                        ' installment in document order.
                        xCuota = xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Item(xDoc.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count - 1)
                        xCuota.Attributes.Append(xAtr)
                    End If
                End If
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
            End If
        End If
        ' limpiarCS runs on every path, even when no group was paid, and always with the FUTURAS
        ' label.
        limpiarCS(tmp2, xParametros, "FUTURAS", valorAbonar, bPago, oCmdEjecutar, lError, Nothing)
        Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "Libranza " + CStr(oPrstm.Ctivo), "Pago Metodología Barrido de cuotas Estado DURANTE Salio")
        Return tmp2
    End Function

    ''' <summary>
    ''' The function has no declared return type, so it returns Object. Depending on the path it
    ''' returns a CONCEPTO fragment, "NOAPLICA" when the Gac flag or rule is missing, or "" for an
    ''' unknown rule or any exception. dValorPago is reduced only just before a fragment is
    ''' returned.
    ''' </summary>
    Public Function aplicarConceptoGAC(ByVal xCuota As XmlNode, ByRef dValorPago As Double, ByVal bAplicaSFCuota As Boolean, ByVal sFlags As String, _
     ByVal oPrestamo As PRSTSM, ByVal oRNegocio As FRNKatios, ByVal dPAGADO As Double, ByVal xParametros As XmlDocument)
        Try
            Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "aplicarConceptosDinamicosAntesMora Entro")
            Dim bAplicaGACCuota As Boolean = False
            Dim bAporteABCapital As Boolean = False
            Dim valorAPagar As Double = 0
            Dim valorAPagarABCapital As Double = 0
            Dim xFlags As XmlDocument
            Dim reglaBase As String = ""
            Dim cntDiasMora As Integer = 0
            Dim reglaAplicacionGAC As String = ""
            Dim operacionGAC As String = "*"
            Dim oDias360 As New PrisaDex.Days360
            Dim pdfecha As Date

            ' xFlags stays Nothing when sFlags is empty or Nothing, which later sends the method
            ' down the "NOAPLICA" branch.
            If sFlags IsNot Nothing AndAlso sFlags <> "" Then
                xFlags = New XmlDocument
                xFlags.LoadXml(sFlags)
            End If
            ' Without an FPG attribute, pdfecha keeps the default Date value, so the day counts
            ' below are measured against that date.
            If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") IsNot Nothing Then
                pdfecha = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
            End If
            'Tipo de regla sobre la que se esta calculando las mora. Posibles: [FINANCIERO]
            Select Case reglaBase.Trim.ToUpper
                ' FINANCIERO counts actual calendar days from the due date to the payment date;
                ' the count is negative when the payment comes before the due date.
                Case "FINANCIERO"
                    If xCuota.Attributes("FechaVencimiento") IsNot Nothing AndAlso IsDate(xCuota.Attributes("FechaVencimiento").Value) Then
                        cntDiasMora = DateDiff(DateInterval.Day, CDate(xCuota.Attributes("FechaVencimiento").Value), pdfecha)
                    End If
                Case "LINEAL"
                    If xCuota.Attributes("FechaVencimiento") IsNot Nothing AndAlso IsDate(xCuota.Attributes("FechaVencimiento").Value) Then
                        cntDiasMora = oDias360.Days360(CDate(xCuota.Attributes("FechaVencimiento").Value), pdfecha, True)
                    End If
                Case Else
                    ' All other rules count days with the Days360 routine from the PrisaDex
                    ' library instead of the calendar.
                    If xCuota.Attributes("FechaVencimiento") IsNot Nothing AndAlso IsDate(xCuota.Attributes("FechaVencimiento").Value) Then
                        cntDiasMora = oDias360.Days360(CDate(xCuota.Attributes("FechaVencimiento").Value), pdfecha, True)
                    End If
            End Select
            If xFlags IsNot Nothing Then
                If xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='GAC']/@APLICA") IsNot Nothing Then
                    ' The APLICA text is converted implicitly to Boolean, so only values such as
                    ' "True" or "False" are accepted; anything else raises and is caught by the
                    ' method's Catch.
                    bAplicaGACCuota = xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='GAC']/@APLICA").Value
                End If
                ' The rule and the operation come from the product's PagoCuota configuration for
                ' the GAC sigla; either one is "" when it is not configured.
                reglaAplicacionGAC = getAtributo(oRNegocio, "GAC", "REGLA")
                operacionGAC = getAtributo(oRNegocio, "GAC", "OPERACION")
            Else
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "No hay flags para retomar si aplica ")
            End If
            If bAplicaGACCuota And reglaAplicacionGAC <> "" Then
                Dim sConcepto As String = "Gac"
                Select Case reglaAplicacionGAC
                    Case "CTOTAL"
                        ' VCuota is the installment total minus its current Gac amount, i.e. the
                        ' base that the Gac is calculated on.
                        Dim VCuota As Double = getValorCuotaRestConcepto(xCuota, "Gac")
                        Dim vPagoMayVC As Boolean = validacionVPagoMayVCuota(dValorPago, xCuota, "Gac")
                        If vPagoMayVC Then
                            ' When the payment covers the whole installment, the Gac is calculated
                            ' on the installment base with the "*" operation.
                            valorAPagar = oRNegocio.calcularGAC(VCuota, cntDiasMora, oPrestamo, "*")
                        Else
                            'calculo del valor sobre el valor del pago

                            valorAPagar = oRNegocio.calcularGAC(dValorPago, cntDiasMora, oPrestamo, "/")
                            If valorAPagar > 0 Then
                                'Debido a que se calcula dentro de los factores externos algunos atributos basados en la cuota 
                                valorAPagar = dValorPago - valorAPagar
                            End If
                        End If
                        'resta
                        If valorAPagar > 0 Then
                            ' This takes the Gac share out of the caller's payment, leaving the
                            ' rest for the other concepts. In the example above, dValorPago goes
                            ' from 110 to 100.
                            dValorPago = dValorPago - valorAPagar
                        End If
                        'Valor total a pagar vs. lo que se esta aplicando dentroV
                        Return addInConceptos(sConcepto.ToUpper, oRNegocio.getSiglaByNombreConcepto(oPrestamo, sConcepto.ToUpper), valorAPagar, dPAGADO)
                    Case "MIGR"
                        ' MIGR uses the Gac amount already stored on the installment instead of
                        ' recalculating it. For example, a stored Gac of 30 against a payment of
                        ' 20 charges 20 and leaves dValorPago at 0.
                        valorAPagar = getValorGACMGR(xCuota)
                        If valorAPagar > dValorPago Then
                            valorAPagar = dValorPago
                        End If
                        ' Unlike CTOTAL, the stored Gac value is subtracted capped at dValorPago,
                        ' with no greater-than-zero test.
                        dValorPago = dValorPago - valorAPagar
                        Return addInConceptos(sConcepto.ToUpper, oRNegocio.getSiglaByNombreConcepto(oPrestamo, sConcepto.ToUpper), valorAPagar, dPAGADO)
                End Select
            Else
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "No esta predido el flag para aplicar el concepto GAC")
                ' A rule other than CTOTAL or MIGR skips both cases and falls through to the final
                ' Return "" below.
                Return "NOAPLICA"
            End If
            Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "aplicarConceptosDinamicosAntesMora Salio")
            Return ""
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "Error Exception. " + ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Looks up one attribute of a PCUOTA entry, by sigla, in the product's PagoCuota XML and
    ''' returns "" when it is absent or when any step fails.
    ''' </summary>
    Public Function getAtributo(ByVal oRNegocio As FRNKatios, ByVal sSigla As String, ByVal sAtributo As String) As String

        Try
            Dim docProductos As XmlDocument = New XmlDocument
            Dim docPagoCuota As XmlDocument = New XmlDocument
            Dim nPCuota As XmlNode
            Dim valor As String = ""
            ' A product document already cached on the loan is preferred. Otherwise it is fetched
            ' through oRNegocio on each call and is not stored back.
            If Me.oPrstm.XProductoO Is Nothing Then
                docProductos = oRNegocio.empresa_DProductosxFondo(Me.oPrstm.Producto)
            Else
                docProductos = Me.oPrstm.XProductoO
            End If
            ' Only the first row of the RESPUESTA document is read; its PagoCuota attribute holds
            ' a second XML document as text, which is parsed separately.
            nPCuota = docProductos.SelectSingleNode("/RESPUESTA/row")
            docPagoCuota.LoadXml(nPCuota.Attributes("PagoCuota").InnerText)
            If docPagoCuota.SelectSingleNode("/PGCUOTA/PCUOTA[@SIGLA='" + sSigla + "']/@" + sAtributo) IsNot Nothing Then
                valor = docPagoCuota.SelectSingleNode("/PGCUOTA/PCUOTA[@SIGLA='" + sSigla + "']/@" + sAtributo).InnerText
            End If
            getAtributo = valor
        Catch ex As Exception
            getAtributo = ""
        End Try
    End Function
    ''' <summary>
    ''' Missing Gac gives 0, and a value that is not numeric also ends as 0 through the Catch, so
    ''' MIGR then charges nothing.
    ''' </summary>
    Private Function getValorGACMGR(ByVal xCuota As XmlNode) As Double
        Try
            Dim valor As Double = 0
            If xCuota.Attributes("Gac") IsNot Nothing Then
                valor = xCuota.Attributes("Gac").Value
            End If
            getValorGACMGR = valor
        Catch ex As Exception
            getValorGACMGR = 0
        End Try
    End Function
    ''' <summary>
    ''' Dispatches by concept name, ignoring case. GAC is the only concept handled; any other name
    ''' returns "NOAPLICA", and an exception (such as a Nothing name) returns "".
    ''' </summary>
    Public Function aplicarConceptosDinamicos(ByVal xCuota As XmlNode, ByRef dValorPago As Double, ByVal bAplicaSFCuota As Boolean, ByVal sFlags As String, ByVal oPrestamo As PRSTSM, ByVal oRNegocio As FRNKatios, _
          ByVal sConcepto As String, ByVal dPAGADO As Double, ByVal xParametros As XmlDocument) As String
        Try
            Select Case sConcepto.ToUpper
                Case "GAC"
                    Return aplicarConceptoGAC(xCuota, dValorPago, bAplicaSFCuota, sFlags, oPrestamo, oRNegocio, dPAGADO, xParametros)
                Case Else
                    Return "NOAPLICA"
            End Select
        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' The concept is recorded as a debit under the sigla with "PAGADO" appended, and dValorGAC is
    ''' passed in two amount positions. The returned element reports the accumulated paid amount,
    ''' with SC and TOTAL fixed at 0.
    ''' </summary>
    Public Function addInConceptos(ByVal sNombre As String, ByVal sSigla As String, ByVal dValorGAC As Double, ByVal dPAGADO As Double) As String
        Dim xStr As String = ""
        oPrstm.oDetalle.addValor(sSigla + "PAGADO", "DB", dValorGAC, "", dValorGAC, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, 0, "")
        ' PAGADO adds this charge to what was already paid; for example, a Gac of 10 with dPAGADO
        ' 40 writes "50". CStr formats with the current culture, so the decimal separator follows
        ' the machine's settings.
        xStr += "<CONCEPTO NOMBRE=""" + sNombre + """ SIGLA=""" + sSigla + """ SC=""" + CStr(0) + """ PAGADO=""" + CStr(dValorGAC + dPAGADO) + """ TOTAL=""" + CStr(0) + """  />"
        Return xStr
    End Function
    ''' <summary>
    ''' Returns True only when the payment is strictly greater than CuotaTotal minus the given
    ''' concept. For example, CuotaTotal 500 and Gac 20 give 480, so a payment of 480 returns False
    ''' and 481 returns True.
    ''' </summary>
    Public Function validacionVPagoMayVCuota(ByVal vPago As Double, ByVal xCuota As XmlNode, ByVal sConcepto As String) As Boolean
        Try
            Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "validacionVPagoMayVCuota", "Entro")
            Dim VCuota As Double = 0
            ' Without a CuotaTotal attribute the answer is False. If CuotaTotal is present but the
            ' concept attribute is missing, reading .Value raises and the Catch also returns
            ' False.
            If xCuota.Attributes("CuotaTotal") IsNot Nothing Then
                VCuota = xCuota.Attributes("CuotaTotal").Value
                VCuota = VCuota - xCuota.Attributes(sConcepto).Value
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "Calculo de valor cuota: " + CStr(VCuota))
                'Verificar si el valor de la cuota es menor al valor del pago 
                If vPago > VCuota Then
                    Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "El valor del pago fue mayor al valor de la cuota : " + CStr(vPago) + ">" + CStr(VCuota))
                    Return True
                End If
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "aplicarConceptosDinamicosAntesMora", "El valor del pago fue menor al valor de la cuota : " + CStr(vPago) + "<" + CStr(VCuota))
                Return False
            End If
            Return False
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "validacionVPagoMayVCuota", "Error: Exception: " + ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same subtraction as validacionVPagoMayVCuota but returns the amount instead of
    ''' comparing it: 0 when CuotaTotal is missing or when any read or conversion fails.
    ''' </summary>
    Public Function getValorCuotaRestConcepto(ByVal xCuota As XmlNode, ByVal sConcepto As String) As Double
        Try
            Dim VCuota As Double = 0
            If xCuota.Attributes("CuotaTotal") IsNot Nothing Then
                VCuota = xCuota.Attributes("CuotaTotal").Value
                VCuota = VCuota - xCuota.Attributes(sConcepto).Value
                Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "getValorCuotaRestConcepto", "Calculo de valor cuota: " + CStr(VCuota))
            End If
            Return VCuota
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(TiposTrace.enumTipoLinea.liProceso, "getValorCuotaRestConcepto", "Error: Exception: " + ex.Message)
            Return 0
        End Try
    End Function
End Class
