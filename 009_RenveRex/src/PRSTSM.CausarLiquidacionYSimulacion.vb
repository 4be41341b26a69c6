' Posts one period of accrual for a loan, posts a liquidation with its forgiven amount, simulates
' a payment, and validates a payment moment. causar and liquidacion follow the same path: they
' reserve a consecutive range from the fund for their movement type, replace the shared oDetalle
' with a fresh one holding an EValor header and value lines, and then call procesar on the
' caller's SqlCommand. causar also reads and updates loan state on the instance: the PRSTMSSALDOS
' counters, the comma-separated Parametros markers and the cached product document XProductoO.
' simulacion and validarMomento wrap this loan in an ABCuotas payment method and delegate to it.
Imports System.Xml
Imports System.Xml.Serialization

Imports PrisaDex
Imports ElraZo

Imports System.Management
Imports System.Random
Imports System.Web



Imports System.Web.HttpContext

Partial Public Class PRSTSM


#Region "Propiedades"


#End Region


#Region "Metodos"

#Region "Causar"
    ''' <summary>
    ''' Accrues one period as movement 5005. It reads the payment-quota configuration and the loan's
    ''' concept totals, then creates the header. The caused-quota counter advances only when the
    ''' charge date shows the next period is due. Past the estimated end of the credit, the MDORG
    ''' methodology may add matured insurance and guarantee charges as CONCEPTO elements, which
    ''' procesar receives inside the closed CONCEPTOS list.
    ''' </summary>
    Public Function causar(lIddiario As Long, dFechaPago As Date, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "causar()", "Inicio")
        Dim lConsecutivoInicial, lConsecutivoFinal As Long
        Dim dCargo As Date
        Dim dSc As Decimal
        Dim dTotal As Decimal
        Dim Scxfondo As Integer
        Dim cAcum As Integer = 0
        Dim cPendientes As Integer
        Dim sDetalleConceptos As String
        Dim oCuotas As MetodPago

        ' Fund access object keyed by this loan's IdKatios; it supplies product configuration,
        ' concept totals and consecutive ranges.
        Dim copxFondo As New FRNKatios(IdKatios)
        Dim sError As String
        Dim sCtivoEnca As String = ""
        Dim sTpodoc As String
        Dim sNumDoc As String
        Dim sSql As String
        Dim sTpoMov As String = "5005"
        Dim xDetallePago As String


        sDetalleConceptos = "<CONCEPTOS>"


        Dim xDoc As New XmlDocument
        Dim xConceptos As New XmlDocument
        Dim XProducto As New XmlDocument
        Dim xDocdPcuota As New XmlDocument
        Dim xParamPcuota As New XmlDocument
        Dim xDocHec As New XmlDocument

        cPendientes = 0
        ' cAcum is the paid-quota count; added to the pending quotas, it gives the month offset
        ' from FechaInicial used below as the estimated end of the credit.
        cAcum = PRSTMSSALDOS.Cpagadas

        ' Payment-date parameters use the yyyy/MM/dd format, and getFlagsDefecto supplies the
        ' flags.
        xDetallePago = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFechaPago.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='EXTRACTO'>0</ATRIBUTO>"
        xDetallePago += "<ATRIBUTO ID='FLAGS'>" & getFlagsDefecto(0, False, Nothing, 0, Nothing) & "</ATRIBUTO>"
        xDetallePago += "</PARAMETROS>"
        xParamPcuota.LoadXml(xDetallePago)
        XProducto = copxFondo.empresa_DProductosxFondo(Producto)

        ' The product document is kept on the instance the first time, so simulacion can reuse it
        ' instead of reading it again.
        If XProductoO is Nothing Then
            XProductoO = XProducto
        End If

        ' dCargo is handed to paraCausar before the test below, which treats the default Date
        ' value as no charge date.
        paraCausar(XProductoO, copxFondo, dCargo)

        xConceptos = copxFondo.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)
        Dim xnFondo As XmlNode
        xnFondo = XProducto.SelectSingleNode("/RESPUESTA/row")
        ' The PagoCuota attribute of the product row holds a separate XML document (root PGCUOTA)
        ' with the quota concepts and the accrual methodology. getCertificadoaldia later receives
        ' this same row through xnFondo, so xnFondo must not be reassigned before that call.
        xDocdPcuota.LoadXml(xnFondo.Attributes.GetNamedItem("PagoCuota").Value)
        '//obtengo el consecutivo de la tabla MVMNTSCBLES
        'Obtenemos el consecutivo para la tabla de MVMNTSCBLES con el tipo de movimiento Credito Cargo e Interes Corriente. Este tipo de movimiento es propio 
        'del negocio
        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Traer consecutivos encabezado de causacion Inicio")
        ' The fund returns the reserved range as text "initial-final". Both parts are split on the
        ' dash and converted to Long, so a value without a dash fails at index 1.
        sCtivoEnca = copxFondo.get_CtivoFondo(sTpoMov, oCmdEjecutar, lError)
        lConsecutivoInicial = sCtivoEnca.Split("-")(0)
        lConsecutivoFinal = sCtivoEnca.Split("-")(1)
        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Traer consecutivos encabezado de causacion Fin")

        'Creamos detalle de EValores con el consecutivo Inicial obtenido en el punto 3.
        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear detalle de credito")
        ' oDetalle is shared with procesar; replacing it drops lines from any earlier movement, so
        ' only this accrual is posted.
        oDetalle = New ADetalle

        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear encabezado de causacion Inicio")

        ' The header value is 0 and carries the paid-quota count and the diary id. The final
        ' consecutive comes before the initial one in this argument list.
        oDetalle.addEValor(1, sTpoMov, 0, 0, PRSTMSSALDOS.Cpagadas, "CAUSACION", lIddiario, IdPrestamo, lConsecutivoFinal, lConsecutivoInicial)


        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear encabezado de causacion Fin")

        ' Accrual advances when no charge date is set, or when the charge date lies after
        ' FechaInicial plus the months already caused. Example: with 5 caused quotas, a charge
        ' date past FechaInicial+5 months allows the sixth. A charge date on or before that skips
        ' the maturity block as well, because that block is nested here.
        If (dCargo <> #12:00:00 AM# AndAlso dCargo > FechaInicial.AddMonths(PRSTMSSALDOS.Ccausadas)) Or dCargo = #12:00:00 AM# Then
            Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Aumentar cuotas causadas Ccausadas actual =" & CStr(Me.PRSTMSSALDOS.Ccausadas) & " Ccausadas final = " & (Me.PRSTMSSALDOS.Ccausadas + 1))
            ' The in-memory counter and the posted Ccausadas line both move by 1, so they stay
            ' equal.
            Me.PRSTMSSALDOS.Ccausadas += 1
            oDetalle.addValor("Ccausadas", "DB", 1, "", 1, IdPrestamo, NDoc, TDoc, "0", "")

            Dim cAcumula As Integer

            Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Validar si aplica el corte aplica maduradas")

            Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Fecha Estimada Fin Crédito = " & FechaInicial.AddMonths(cAcum + getCuotasPendientes()).ToString("yyyy/MM/dd") & " Fecha de causacion = " & dFechaPago.ToString("yyyy/MM/dd"))

            ' Maturity applies only to loans not in TERMINADO state whose payment date reaches
            ' FechaInicial + (paid + pending) months. The date may fall on or after that point, or
            ' in the same calendar month, compared as yyyyMM numbers.
            If Not Me.IdEstado.Trim().ToUpper() = "TERMINADO" And (dFechaPago >= FechaInicial.AddMonths(cAcum + getCuotasPendientes()) Or CLng(Format(dFechaPago, "yyyyMM")) = CLng(Format(FechaInicial.AddMonths(cAcum + getCuotasPendientes()), "yyyyMM"))) Then

                ' cAcumula counts the calendar-month boundaries between the estimated end and the
                ' payment date. Example: an estimated end three months before the payment gives 3.
                ' A payment in the same month gives 0, so it adds no matured charges unless the
                ' dates are equal.
                cAcumula = DateDiff(DateInterval.Month, FechaInicial.AddMonths(cAcum + getCuotasPendientes()), dFechaPago)

                ' An exact date match would count 0 months; forcing 1 makes a payment exactly on
                ' the estimated end charge one period.
                If FechaInicial.AddMonths(cAcum + getCuotasPendientes()) = dFechaPago Then
                    cAcumula = 1
                End If

                If cAcumula > 0 Then
                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "El credito ya se encuentra madurado así que buscará metodología para saber como calcular maduracion de conceptos")
                    ' Both the METODOLOGIA node and its ID attribute must exist; otherwise nothing
                    ' matures and only the trace records it.
                    If xDocdPcuota.SelectSingleNode("PGCUOTA/CAUSACION/METODOLOGIA") IsNot Nothing AndAlso xDocdPcuota.SelectSingleNode("PGCUOTA/CAUSACION/METODOLOGIA").Attributes("ID") IsNot Nothing Then
                        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Metodologia = " & xDocdPcuota.SelectSingleNode("PGCUOTA/CAUSACION/METODOLOGIA").Attributes("ID").Value.Trim().ToUpper)
                        ' Only MDORG is handled; any other ID, after trimming and uppercasing,
                        ' adds nothing.
                        Select Case xDocdPcuota.SelectSingleNode("PGCUOTA/CAUSACION/METODOLOGIA").Attributes("ID").Value.Trim().ToUpper()
                            Case "MDORG"
                                Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Comienza a recorrer los conceptos madurados para aplicar las politicas implicitas en esta causacion")
                                Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Validar si el seguro aplica madurada")
                                'Si el concepto esta madurado... entonces realizara todos los pologicos
                                If Not xDocdPcuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='SEGURO' and @MADURADA='1']") Is Nothing And (Me.Parametros.Trim() = "" Or Not Me.Parametros.Trim().Split(",").Contains("SM")) Then
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "El seguro aplica madurada")
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "La politica es la siguiente. Si la deuda es <= a 4 cuotas de seguro, no se debe cobrar seguro adicional ")
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Traer certificado a la fecha para saber el valor de la deuda")
                                    ' A certificate as of the payment date gives the outstanding
                                    ' debt in PRSTMSSaldosCertificacion/@ValorTotal.
                                    xDocHec = getCertificadoaldia(dFechaPago, xnFondo, oCmdEjecutar, lError, -1, -1, False, "", "", -1)
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Valor de la deuda = " & xDocHec.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value & " , Valor del seguro =" & getCargo("SEGURO"))
                                    ' Matured insurance is charged only when the debt exceeds four
                                    ' insurance quotas. Example: a quota of 10000 gives a
                                    ' threshold of 40000, so a debt of 35000 skips the charge and
                                    ' marks SM instead. The attribute text is converted implicitly
                                    ' to a number for the comparison.
                                    If xDocHec.DocumentElement.SelectSingleNode("//PRSTMSSaldosCertificacion").Attributes.GetNamedItem("ValorTotal").Value > 4 * getCargo("SEGURO") Then
                                        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Cobra maduracion de seguro por periodos pendientes")
                                        ' The loan's existing SEGUROMAD concept, if any; its TOTAL
                                        ' is what has already been charged as matured insurance.
                                        xnFondo = xConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SEGUROMAD']")
                                        dTotal = 0
                                        dSc = 0
                                        If Not xnFondo Is Nothing Then
                                            dTotal = xnFondo.Attributes("TOTAL").Value
                                            dSc = xnFondo.Attributes("SC").Value
                                        End If
                                        ' Only the shortfall up to cAcumula quotas is charged.
                                        ' Example: 3 months and a quota of 10000 give a target of
                                        ' 30000; a TOTAL of 12000 gives dSc 18000. A TOTAL of
                                        ' 30000 or more gives 0, and nothing is added.
                                        If dTotal < cAcumula * getCargo("SEGURO") Then
                                            dSc = (cAcumula * getCargo("SEGURO")) - dTotal
                                            If Not xnFondo Is Nothing Then
                                                ' For an existing concept, the new SC and TOTAL are
                                                ' the old values plus dSc, and PAGADO is carried
                                                ' over; a new concept starts with PAGADO 0. These
                                                ' elements reach procesar at the end.
                                                sDetalleConceptos = sDetalleConceptos & "<CONCEPTO NOMBRE='SEGUROMAD' SIGLA='SM' SC='" & (xnFondo.Attributes("SC").Value + dSc) & "' PAGADO='" & xnFondo.Attributes("PAGADO").Value & "' TOTAL='" & (xnFondo.Attributes("TOTAL").Value + dSc) & "'  />"
                                            Else
                                                sDetalleConceptos = sDetalleConceptos & "<CONCEPTO NOMBRE='SEGUROMAD' SIGLA='SM' SC='" & dSc & "' PAGADO='" & 0 & "' TOTAL='" & dSc & "'  />"
                                            End If
                                            ' The same amount is posted both as the SCASM balance
                                            ' and as the ISMTOTAL total.
                                            oDetalle.addValor("SCASM", "DB", dSc, "", dSc, IdPrestamo, NDoc, TDoc, "0", "")

                                            oDetalle.addValor("ISMTOTAL", "DB", dSc, "", dSc, IdPrestamo, NDoc, TDoc, "0", "")
                                        Else
                                            dSc = 0
                                        End If


                                        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "El valor que se debe cobrar de seguro es =" & dSc)
                                    Else
                                        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "No cobra maduracion de seguro por periodos pendientes , adicional a esto se marca el crédito para que no lo aplique de aquí en adelante")
                                        ' A low debt turns off matured insurance from now on. SM
                                        ' is appended both as an ACTUALIZACION line (new value,
                                        ' then old) and in memory. An empty Parametros becomes
                                        ' ",SM", whose split still contains SM.
                                        oDetalle.addValor("Parametros", "ACTUALIZACION", Parametros & ",SM", Parametros, "0", IdPrestamo, NDoc, TDoc, "0", "")
                                        Me.Parametros = Parametros & ",SM"
                                    End If
                                Else
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "El seguro no aplica madurada")
                                    ' Any path that does not evaluate insurance maturity also
                                    ' appends SM when the list does not hold it yet.
                                    If Me.Parametros.Trim() = "" Or Not Me.Parametros.Trim().Split(",").Contains("SM") Then
                                        oDetalle.addValor("Parametros", "ACTUALIZACION", Parametros & ",SM", Parametros, "0", IdPrestamo, NDoc, TDoc, "0", "")
                                        Me.Parametros = Parametros & ",SM"
                                    End If

                                End If

                                Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Validar si la fianza aplica madurada")
                                ' The guarantee uses the same gating with AVAL and the AVM marker.
                                ' It runs after the insurance block, whose SM marker does not
                                ' affect it.
                                If Not xDocdPcuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='AVAL' and @MADURADA='1']") Is Nothing And (Me.Parametros.Trim() = "" Or Not Me.Parametros.Trim().Split(",").Contains("AVM")) Then
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "La fianza aplica madurada")
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "La politica es la siguiente. Sólo debe cobrarse cuando el sistema realice una reliquidación y valide que lo que el cliente ha pagado en fianza no alcanza a cubrir el 2% + IVA")
                                    xnFondo = xConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='AVAL']")
                                    If Not xnFondo Is Nothing Then
                                        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Valor total pagado de fianza = " & xnFondo.Attributes("TOTAL").Value & " , % FIANZA 2.32 =" & 0.0232 * Me.CapitalInicial)

                                        ' The guarantee matures only when the AVAL total charged
                                        ' is below 2.32% of the initial capital and the AVAL quota
                                        ' is positive. Example: a capital of 1,000,000 gives a
                                        ' threshold of 23200, so a TOTAL of 20000 with a quota of
                                        ' 5000 goes on.
                                        If xnFondo.Attributes("TOTAL").Value < 0.0232 * Me.CapitalInicial AndAlso getCargo("AVAL") > 0 Then
                                            xnFondo = xConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='AVALMAD']")
                                            dTotal = 0
                                            dSc = 0
                                            If Not xnFondo Is Nothing Then
                                                dTotal = xnFondo.Attributes("TOTAL").Value
                                                dSc = xnFondo.Attributes("SC").Value
                                            End If
                                            ' Same shortfall rule as for insurance, measured
                                            ' against cAcumula AVAL quotas on the AVALMAD concept,
                                            ' posting SCAAVM and IAVMTOTAL.
                                            If dTotal < cAcumula * getCargo("AVAL") Then
                                                dSc = (cAcumula * getCargo("AVAL")) - dTotal
                                                If Not xnFondo Is Nothing Then
                                                    sDetalleConceptos = sDetalleConceptos & "<CONCEPTO NOMBRE='AVALMAD' SIGLA='AVM' SC='" & (xnFondo.Attributes("SC").Value + dSc) & "' PAGADO='" & xnFondo.Attributes("PAGADO").Value & "' TOTAL='" & (xnFondo.Attributes("TOTAL").Value + dSc) & "'  />"
                                                Else
                                                    sDetalleConceptos = sDetalleConceptos & "<CONCEPTO NOMBRE='AVALMAD' SIGLA='AVM' SC='" & dSc & "' PAGADO='" & 0 & "' TOTAL='" & dSc & "'  />"
                                                End If
                                                oDetalle.addValor("SCAAVM", "DB", dSc, "", dSc, IdPrestamo, NDoc, TDoc, "0", "")

                                                oDetalle.addValor("IAVMTOTAL", "DB", dSc, "", dSc, IdPrestamo, NDoc, TDoc, "0", "")
                                            Else
                                                dSc = 0
                                            End If

                                            Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "El valor que se debe cobrar de fianza es =" & dSc)
                                        Else

                                            Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "La fianza no aplica madurada se marca para no retomarla mas")
                                            ' When the AVAL total already reaches the threshold,
                                            ' or the AVAL quota is not positive, AVM is recorded
                                            ' so later accruals skip this check.
                                            oDetalle.addValor("Parametros", "ACTUALIZACION", Parametros & ",AVM", Parametros, "0", IdPrestamo, NDoc, TDoc, "0", "")
                                            Me.Parametros = Parametros & ",AVM"
                                        End If
                                    Else
                                        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "La fianza no aplica madurada se marca para no retomarla mas")
                                        ' With no AVAL concept on the loan, guarantee maturity
                                        ' also ends with the AVM marker.
                                        oDetalle.addValor("Parametros", "ACTUALIZACION", Parametros & ",AVM", Parametros, "0", IdPrestamo, NDoc, TDoc, "0", "")
                                        Me.Parametros = Parametros & ",AVM"
                                    End If
                                Else
                                    Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "La fianza no aplica madurada")
                                End If
                        End Select
                    Else
                        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "No hay metodologia de causacion configurada")
                    End If
                End If
            End If
        End If
        ' The root is closed even when no concept was added, so procesar always receives a
        ' CONCEPTOS element.
        sDetalleConceptos = sDetalleConceptos & "</CONCEPTOS>"

        ' Posts the oDetalle header and value lines, plus the concept list, as movement 5005 on
        ' the caller's command; errors come back through lError.
        procesar(sTpoMov, lIddiario, oCmdEjecutar, lError, True, True, sDetalleConceptos, "", Nothing, False)

        Trace.we7Trace.GetInstance.escribir(0, "causar()", "Fin")

    End Function
#End Region

#Region "Liquidar"
    ''' <summary>
    ''' Posts a liquidation as movement 5022. It reserves consecutives, creates a header whose value
    ''' is the forgiven amount (Condonacion) and an update line with the liquidation id, then
    ''' processes with no concept list.
    ''' </summary>
    Public Function liquidacion(lIddiario As Long, dFechaPago As Date, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, oPrestamoLiq As PrisaDex.PrstmsLiquidacion) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "liquidacion()", "Inicio")
        Dim lConsecutivoInicial, lConsecutivoFinal As Long

        Dim copxFondo As New FRNKatios(IdKatios)
        Dim sError As String
        Dim sCtivoEnca As String = ""
        Dim sTpodoc As String
        Dim sNumDoc As String
        Dim sSql As String
        Dim sTpoMov As String = "5022"

        'Obtenemos el consecutivo para la tabla de MVMNTSCBLES con el tipo de movimiento para encabezado de Liquidación. Este tipo de movimiento es propio 
        'del negocio
        Trace.we7Trace.GetInstance.escribir(0, "liquidacion()", "Traer consecutivos encabezado de liquidacion Inicio")
        sCtivoEnca = copxFondo.get_CtivoFondo(sTpoMov, oCmdEjecutar, lError)
        lConsecutivoInicial = sCtivoEnca.Split("-")(0)
        lConsecutivoFinal = sCtivoEnca.Split("-")(1)
        Trace.we7Trace.GetInstance.escribir(0, "liquidacion()", "Traer consecutivos encabezado de liquidacion Fin")

        'Creamos detalle de EValores con el consecutivo Inicial obtenido en el punto 3.
        Trace.we7Trace.GetInstance.escribir(0, "liquidacion()", "Crear detalle de credito")
        oDetalle = New ADetalle


        Trace.we7Trace.GetInstance.escribir(0, "liquidacion()", "Crear encabezado de liquidacion Inicio")
        ' As in causar, lConsecutivoFinal comes before lConsecutivoInicial in this call.
        oDetalle.addEValor(1, sTpoMov, oPrestamoLiq.Condonacion, 0, PRSTMSSALDOS.Cpagadas, "GENERACION CONDONACION", lIddiario, IdPrestamo, lConsecutivoFinal, lConsecutivoInicial)
        ' Records the generating liquidation id on the loan as an update line with zero amounts.
        oDetalle.addValor("IDGenLiquidacion", "Actualizacion", oPrestamoLiq.Liquidacion, "", "0", IdPrestamo, NDoc, TDoc, "0", "")
        Trace.we7Trace.GetInstance.escribir(0, "liquidacion()", "Crear encabezado de liquidacion Fin")

        procesar(sTpoMov, lIddiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
        Trace.we7Trace.GetInstance.escribir(0, "liquidacion()", "Fin")

    End Function
#End Region

#Region "Simulacion"
    ''' <summary>
    ''' Simulates a payment without posting it. It builds an ATRIBUTOS document from the caller's
    ''' parameters and session data, then returns the XML text produced by ABCuotas.simular.
    ''' xParametros must contain ATRIBUTO nodes with ID VLR and FPG; REF and PGTO are optional.
    ''' Caller strings are concatenated as they are, so they must keep the assembled text
    ''' well-formed or LoadXml throws.
    ''' </summary>
    Public Function simulacion(ByRef xDocPago As XmlDocument, _
                               ByVal xParametros As XmlDocument, _
                               ByVal bAplicaSF As Boolean, _
                               ByVal isAbonoCapital As Boolean, _
                               ByVal isPostPagoSaldo As Boolean, _
                               ByVal IUEmpresa As String, _
                               ByVal TDocIUEmpresa As String, _
                               ByVal xDoc As String, _
                               ByVal isCuentaOrigen As String, _
                               ByVal isPostPago As Boolean, _
                               ByVal oCmdEjecutar As SqlClient.SqlCommand, _
                               ByRef lError As Long, _
                               Optional bPagoPuente As Boolean = False, _
                               Optional bPagoCAnteriores As Boolean = False, _
                               Optional ByVal sFlagsPago As String = "", _
                               Optional ByVal lIdDiario As Long = 0) As String

        Dim sAplicaSaldo As Integer
        Dim oMetPago As MetodPago
        Dim sTipoPrdcto As String
        Dim bRta As Boolean = False
        Dim xDocPconcepto As XmlDocument
        Dim xDocNomina As XmlDocument
        Dim xDocSimulacion As XmlDocument
        Dim xNodoRow As XmlNode
        Dim XpathFlagDefecto As String
        Dim FlagDefecto As String
        Dim xDocAPLPago As XmlDocument


        ' xDocAPLPago is a fresh local here, so the product's payment configuration is always
        ' loaded.
        If xDocAPLPago Is Nothing Then

            Dim xprodfondo As New FRNKatios(IdKatios)
            Dim xDocProducto As New XmlDocument
            Dim xDocC As New XmlDocument

            xDocAPLPago = New XmlDocument
            ' The product document cached by causar is used when present; otherwise it is read
            ' inside the caller's transaction.
            If XProductoO Is Nothing Then
                xDocProducto = xprodfondo.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
            Else
                xDocProducto = XProductoO
            End If

            xNodoRow = xDocProducto.SelectSingleNode("/RESPUESTA/row")
            ' xAPLPago is an XML document stored as an attribute of the product row; its PAGOS
            ' root may carry METODO.
            xDocAPLPago.LoadXml(xNodoRow.Attributes("xAPLPago").Value)
        End If


        sTipoPrdcto = ""
        If Not xDocAPLPago Is Nothing Then
            If Not xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODO") Is Nothing Then
                sTipoPrdcto = xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODO").Value
            End If
        End If

        ' The simulation uses the quota-based method over this loan instance, with tracing on.
        oMetPago = New ABCuotas(Me)
        oMetPago.bTrace = True

        Dim xDocSimular As New XmlDocument

        Dim sConfSimula As String = ""

        sConfSimula = "<ATRIBUTOS>"

        ' The VLR and FPG nodes are copied whole from the caller's parameters.
        sConfSimula = sConfSimula & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").OuterXml
        sConfSimula = sConfSimula & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").OuterXml
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""NDOCACT"">" & sNDUsuarioActivo & "</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""TDOCACT"">" & sTDUsuarioActivo & "</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""IUEMP"">" & IUEmpresa & "</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""TDOCIUEMP"">" & TDocIUEmpresa & "</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""CORIGEN"">" & isCuentaOrigen & "</ATRIBUTO>"
        ' A missing REF becomes a single-space value.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then
            sConfSimula = sConfSimula & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").OuterXml
        Else
            sConfSimula = sConfSimula & "<ATRIBUTO ID=""REF""> </ATRIBUTO>"
        End If
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""CORIGEN"">" & isCuentaOrigen & "</ATRIBUTO>"

        sConfSimula = sConfSimula & "<ATRIBUTO ID=""URLSTOR"">" & sUrlStorage & "</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""MANUAL"">" & 1 & "</ATRIBUTO>"
        ' POSTPA is written as 1 or 0; MANUAL, AMR, AMRS and ASNC are fixed at 1.
        If isPostPago Then
            sConfSimula = sConfSimula & "<ATRIBUTO ID=""POSTPA"">" & 1 & "</ATRIBUTO>"
        Else
            sConfSimula = sConfSimula & "<ATRIBUTO ID=""POSTPA"">" & 0 & "</ATRIBUTO>"
        End If
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""XDOC"">" & xDoc & "</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""AMR"">1</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""AMRS"">1</ATRIBUTO>"
        sConfSimula = sConfSimula & "<ATRIBUTO ID=""ASNC"">1</ATRIBUTO>"

        ' PGTO takes only the inner text of the caller's node and defaults to 0.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") Is Nothing Then
            sConfSimula = sConfSimula & "<ATRIBUTO ID=""PGTO"">" & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText & "</ATRIBUTO>"
        Else
            sConfSimula = sConfSimula & "<ATRIBUTO ID=""PGTO"">" & 0 & "</ATRIBUTO>"
        End If

        Dim sCAplicaSaldo As Integer
        sCAplicaSaldo = 0
        ' bAplicaSF becomes the 0/1 APLICA value of the ASFCUOTA flag.
        If bAplicaSF Then
            sCAplicaSaldo = 1
        End If

        ' When the caller passes flags, the ASFCUOTA flag goes first inside FLAGS and the caller's
        ' flags follow. Otherwise getFlagsDefecto builds the defaults, and it also receives
        ' isAbonoCapital.
        If sFlagsPago <> "" Then
            XpathFlagDefecto = "<FLAG  NOMBRE=""ASFCUOTA"" APLICA=""" & sCAplicaSaldo & """ />"""
            sConfSimula = sConfSimula & "<ATRIBUTO ID=""FLAGS"">" & XpathFlagDefecto & sFlagsPago & "</ATRIBUTO>"

        Else
            FlagDefecto = getFlagsDefecto(sCAplicaSaldo, isAbonoCapital, Nothing, 0, Nothing)
            sConfSimula = sConfSimula & "<ATRIBUTO ID=""FLAGS"">" & FlagDefecto & "</ATRIBUTO>"

        End If

        sConfSimula = sConfSimula & "</ATRIBUTOS>"

        xDocSimular.LoadXml(sConfSimula)

        xDocSimulacion = New XmlDocument
        ' simular receives xDocPago by reference together with the assembled attributes, and it
        ' reports errors through lError.
        xDocSimulacion = oMetPago.simular(xDocPago, xDocSimular, oCmdEjecutar, lError)


        Return xDocSimulacion.OuterXml


    End Function

#End Region

    ''' <summary>
    ''' Checks a payment moment for this loan by delegating to ABCuotas.validarMomento with tracing
    ''' off. The company payment configuration (XMLConfPago) is loaded first, with each level
    ''' checked for Nothing. The call always passes False and Nothing as its last two arguments.
    ''' </summary>
    Public Function validarMomento(sMomento As String, ByRef xParametros As XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional bSAF As Boolean = False)

        Dim sXMLConfPago As String
        Dim sAplicaSaldo As Integer
        Dim oMetPago As MetodPago
        Dim sTipoPrdcto As String
        Dim bRta As Boolean = False
        Dim xDocPconcepto As XmlDocument
        Dim xDocNomina As XmlDocument
        Dim xDocSimulacion As XmlDocument
        Dim xNodoRow As XmlNode
        Dim xDocAPLPago As XmlDocument

        If xDocAPLPago Is Nothing Then

            Dim xprodfondo As New FRNKatios(IdKatios)
            Dim xDocProducto As New XmlDocument

            ' The configuration here comes from the associated company for IdKatios, not from the
            ' product row as in simulacion.
            xDocProducto = xprodfondo.empresa_AsociadaConfiguracion(IdKatios)
            If Not xDocProducto Is Nothing Then
                If Not xDocProducto.DocumentElement.SelectSingleNode("katios") Is Nothing Then
                    If Not xDocProducto.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago") Is Nothing Then
                        sXMLConfPago = xDocProducto.DocumentElement.SelectSingleNode("katios").Attributes("XMLConfPago").Value
                        xDocAPLPago = New XmlDocument
                        xDocAPLPago.LoadXml(sXMLConfPago)


                    End If
                End If
            End If
        End If

        sTipoPrdcto = ""
        If Not xDocAPLPago Is Nothing Then
            If Not xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODO") Is Nothing Then
                sTipoPrdcto = xDocAPLPago.SelectSingleNode("PAGOS").Attributes("METODO").Value
            End If
        End If

        'Obtener instancia de la metodología de pago
        oMetPago = New ABCuotas(Me)
        oMetPago.bTrace = False

        ' xParametros is passed by reference, so the delegate may replace the caller's document.
        Return oMetPago.validarMomento(sMomento, xParametros, oCmdEjecutar, bSAF, False, Nothing)

    End Function

#End Region

  

End Class
