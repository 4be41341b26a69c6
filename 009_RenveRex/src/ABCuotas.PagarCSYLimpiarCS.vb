' Adds two installment-processing routines to ABCuotas. Each walks the CUOTAAPAGAR children of a
' payment XML and passes each installment to a mora step and then a concept-sweeping step. Both
' read process parameters and flags from the ATRIBUTO nodes of xParametros and load the product's
' payment rules. Either one may replace the payment amount with the loan's credit balance when the
' ASFCUOTA flag applies. pagarCS validates rules per installment and stores each processed
' installment number in the field iCuotaS; limpiarCS only handles installments numbered above
' iCuotaS, so running it after pagarCS on the same instance continues past the last installment
' pagarCS processed.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports Trace
Partial Public Class ABCuotas
    Implements MetodPago


#Region "Propiedades"
#End Region

    ''' <summary>
    ''' Sweeps due installments in document order while the payment amount stays positive.
    ''' dValorPago and bPagaCuotaCompleta are ByRef, so the caller sees whatever values the helpers
    ''' leave in them, and the final amount is also stored in gdValorPago.
    ''' </summary>
    Private Function pagarCS(ByVal xPago As XmlDocument, ByVal xParametros As XmlDocument, ByVal sTipo As String, ByRef dValorPago As Decimal, ByRef bPagaCuotaCompleta As Boolean, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, Optional ByVal xContabilidadP As XmlDocument = Nothing) As XmlDocument
        'Inicializaciones
        Dim oKatios As New FRNKatios(oPrstm.IdKatios) With {.OCPrestamo = oPrstm}
        ' xParametros must carry an ATRIBUTO for every ID read here, because each lookup result is
        ' read directly. FPG goes through CDate, and POSTPA goes through CBool, which accepts
        ' True/False or a numeric string.
        Dim dFechaProceso As Date = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        Dim sDocumentoActiv As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Dim sTipoDocumentoActiv As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        Dim sIUEmpresa As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim sTipoDocumentoEmp As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sOrigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim sUriStoreD As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='URLSTOR']").InnerText
        Dim bEsPostPago As Boolean = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText)
        Dim xPagoS As XmlDocument
        Dim sXMLParam As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='XDOC']").InnerText
        Dim oDetalleINT As New ADetalle
        Dim lError1 As Long
        Dim serr1 As String
        Dim sMetodoP As String = ""
        Dim sXMLDatos As String = ""
        Dim sErrorP As String = ""
        Dim sValorRemanenteP As String
        Dim bReglasValidas As Boolean
        Dim sIdModal As String
        Dim xPrestamoProducto As XmlDocument
        Dim xReglasV As XmlDocument
        Dim xTransaccionesV As XmlDocument
        Dim xContabilidadV As New XmlDocument
        ' Default installment type, replaced by the configured load type when that is non-empty.
        Dim sTipoCuota As String = "VENTAS"


        Dim sValorMoraVencidas As String
        Dim bAplicaSFCuota As Boolean = False
        Dim iNoCuotasSaldoAFavor As Integer
        Dim iCuotasPagadas As Integer
        Dim xAmortizacion As XmlNode
        Dim dValorPagoI As Decimal

        Dim asFlags As String
        Dim oPrstmNov As XmlNode
        Dim bNuevaNovedad As Boolean
        Dim iErr As Integer

        Dim oGlobales As Globales


        'Se realiza el pago del crédito enviando un parámetros en el XML (Valores, Cuotas y Numero de Cuota Pagadas)
        '----------------------------------------------------------------------
        'Requerimiento Paso todas las reglas de negocio para pagar una cuota?
        '----------------------------------------------------------------------

        dFechaProceso = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        xPrestamoProducto = New XmlDocument

        ' A product XML already cached on the loan is reused; otherwise it is fetched through the
        ' caller's command.
        If (oPrstm.XProductoO Is Nothing) Then
            xPrestamoProducto = oKatios.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xPrestamoProducto = oPrstm.XProductoO

        End If
        'Capturo las reglas de negocio de pagos
        xReglasV = New XmlDocument
        xTransaccionesV = New XmlDocument
        ' The Pagos and Trxs attributes hold XML text, parsed here into separate documents; the
        ' rule lookups below read Regla elements by ID.
        xReglasV.LoadXml(xPrestamoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xTransaccionesV.LoadXml(xPrestamoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
        If Not (xContabilidadP Is Nothing) Then
            xContabilidadV = xContabilidadP
        End If
        ' MTAMORA stays a raw string and is handed to the mora methodology as is. NOCUOTASAFAVOR
        ' must be integer text, or CInt throws.
        sValorMoraVencidas = xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
        iNoCuotasSaldoAFavor = CInt(xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='NOCUOTASAFAVOR']").Attributes.GetNamedItem("Valor").Value)

        ' APLICASFCUOTA is optional; when absent the flag stays False.
        If Not (xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']") Is Nothing) Then
            bAplicaSFCuota = CBool(xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']").Attributes.GetNamedItem("Valor").Value)
        End If

        ' The configuration getter is called twice, once to test for empty and once to take the
        ' value.
        If Not (oKatios.getConfiguracionCargueTipoCuota() = "") Then sTipoCuota = oKatios.getConfiguracionCargueTipoCuota() 'Se usa para armar XML de Cuota con la Misma estructura

        'Requerimiento 2206
        asFlags = "<FLAGS>"

        ' Builds the flag list as XML text, e.g. two FLAG nodes give "<FLAGS><FLAG …/><FLAG
        ' …/></FLAGS>", and no flags give "<FLAGS></FLAGS>"; the string goes to the mora
        ' methodology.
        For Each oFlags As XmlNode In xParametros.DocumentElement.SelectNodes("ATRIBUTO[@ID='FLAGS']/FLAG")
            asFlags &= oFlags.OuterXml
        Next


        asFlags &= "</FLAGS>"


        oGlobales = Globales.GetInstance()

        ' The ASFCUOTA flag with an APLICA attribute must exist. When it is true, the caller's
        ' amount is discarded for the loan's credit balance: a passed 500 with a balance of 120
        ' sweeps with 120, and the caller's variable becomes 120.
        If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")

            bAplicaSFCuota = True
            dValorPago = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
            'Se deja el valor de pago igual al calculado por la fachada para la validacion de las reglas
            dValorPagoI = dValorPago

        Else
            ' Overwrites the product rule read above, so in pagarCS only the ASFCUOTA flag decides
            ' whether the credit balance applies.
            bAplicaSFCuota = False
        End If
        '----------------------
        'Iniciar el pago
        '----------------------
        bPagaCuotaCompleta = True

        iCuotasPagadas = 0   'Variable que indica cuantas cuotas alcanzó a pagar con el VALOR DE PAGO

        ' The paid-installment counter starts from Cpagadas, except when SCActual is zero, where
        ' it stays 0.
        If Not (oPrstm.PRSTMSSALDOS.SCActual = 0) Then
            iCuotasPagadas = oPrstm.PRSTMSSALDOS.Cpagadas
        End If

        'Se decide hacer aqui y no en la capa de presentacion para que se pueda aprobar los saldos con un valor pago suficiente
        xPagoS = New XmlDocument
        ' xPagoS becomes the caller's own xPago object, not a copy; the document created just
        ' above is dropped.
        xPagoS = xPago


        ' With a zero or negative amount no installment is touched, and the payment document
        ' returns as received.
        If (dValorPago > 0) Then
            Dim bHaycuotaPagar As Boolean = xPagoS.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0
            If (bHaycuotaPagar) Then
                ' Uses the class-level lsTipo and lsMetodo together with the resolved installment
                ' type.
                validarTipoCuotas(xPagoS, lsTipo, lsMetodo, sTipoCuota)
                Dim xParamPFC As New XmlDocument
                Dim iCuotasXPagarNoPagadas, iNoCuotasPagadas As Integer
                iNoCuotasPagadas = oPrstm.PRSTMSSALDOS.Cpagadas
                iCuotasXPagarNoPagadas = oPrstm.PRSTMSSALDOS.Cpagadas 'Aplica para pagar cuotas a futuro si el valor de pago lo permite.
                bPagaCuotaCompleta = True
                ' Publishes the payment document in a class field so the helpers can reach it.
                xAmortizacionT = xPagoS
                For Each oNodoC As XmlNode In xPagoS.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
                    ' A fresh detail object per installment keeps one installment's details from
                    ' carrying into the next.
                    oPrstm.oDetalle = New ADetalle
                    bNuevaNovedad = False

                    'buscara la novedad
                    sIdModal = ""
                    ' Each installment node needs integer text in Estado and NoCuota, or CInt
                    ' throws.
                    iErr = CInt(oNodoC.Attributes.GetNamedItem("Estado").Value)


                    ' Rules are checked against the amount as it stands at this installment, after
                    ' earlier installments were processed.
                    bReglasValidas = validarReglas(oNodoC, bAplicaSFCuota, bEsPostPago, dValorPago, sTipo, oCmdEjecutar)
                    ' The amount is tested again for every installment. Once it reaches zero, the
                    ' loop keeps iterating but processes nothing more.
                    If (bReglasValidas And dValorPago > 0) Then
                        Dim dvalorP As Decimal = dValorPago
                        ' Records the number of the installment being processed; limpiarCS later
                        ' skips every installment up to this number.
                        iCuotaS = CInt(oNodoC.Attributes.GetNamedItem("NoCuota").Value)

                        ' Mora is applied before the concepts are swept, both working on the same
                        ' amount and amortization node.
                        aplicarMetodologiaMoraC(sValorMoraVencidas, oNodoC, dValorPago, bAplicaSFCuota, bPagaCuotaCompleta, xAmortizacion, oCmdEjecutar, True, asFlags)

                        'Pago de Conceptos
                        barrerConceptosC(bAplicaSFCuota, iCuotasPagadas, bPagaCuotaCompleta, oNodoC, dValorPago, xAmortizacion, oCmdEjecutar, False)
                        ' Keeps gdValorPago in step with the amount after each processed
                        ' installment.
                        gdValorPago = dValorPago

                    End If
                Next

            End If
        End If
        ' Set again after the loop so gdValorPago holds the amount even when no installment was
        ' processed.
        gdValorPago = dValorPago

        Return xPagoS
    End Function


    ''' <summary>
    ''' Same parameter contract as pagarCS, but it has no positive-amount gate and no rule
    ''' validation, calls the CS variants of the mora and concept helpers, and leaves gdValorPago
    ''' unchanged.
    ''' </summary>
    Private Function limpiarCS(ByVal xPago As XmlDocument, ByVal xParametros As XmlDocument, ByVal sTipo As String, ByRef dValorPago As Decimal, ByRef bPagaCuotaCompleta As Boolean, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, Optional ByVal xContabilidadP As XmlDocument = Nothing) As XmlDocument
        'Inicializaciones
        Dim oKatios As New FRNKatios(oPrstm.IdKatios) With {.OCPrestamo = oPrstm}
        Dim dFechaProceso As Date = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
        Dim sDocumentoActiv As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        Dim sTipoDocumentoActiv As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText
        Dim sIUEmpresa As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim sTipoDocumentoEmp As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim sOrigen As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim sUriStoreD As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='URLSTOR']").InnerText
        Dim bEsPostPago As Boolean = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText)
        Dim xPagoS, xContabilidadV As XmlDocument
        Dim sXMLParam As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='XDOC']").InnerText
        Dim oDetalleINT As New ADetalle
        Dim lError1 As Long
        Dim serr1 As String
        Dim sMetodoP As String = ""
        Dim sXMLDatos As String = ""
        Dim sErrorP As String = ""
        Dim sTipoCuota As String = "VENTAS"
        Dim sValorRemanenteP As String
        Dim sIdModal As String
        Dim xPrestamoProducto As XmlDocument
        Dim xReglasV As XmlDocument
        Dim xTransaccionesV As XmlDocument


        Dim sValorMoraVencidas As String
        Dim bAplicaSFCuota As Boolean = False
        Dim iNoCuotasSaldoAFavor As Integer
        Dim iCuotasPagadas As Integer
        Dim xAmortizacion As XmlNode

        Dim asFlags As String
        Dim dValorRemanente As Decimal
        Dim oPrstmNov As XmlNode
        Dim bNuevaNovedad As Boolean
        Dim iErr As Integer

        Dim oGlobales As Globales


        'Se realiza el pago del crédito enviando un parámetros en el XML (Valores, Cuotas y Numero de Cuota Pagadas)
        '----------------------------------------------------------------------
        'Requerimiento Paso todas las reglas de negocio para pagar una cuota?
        '----------------------------------------------------------------------

        If Not (oKatios.getConfiguracionCargueTipoCuota() = "") Then sTipoCuota = oKatios.getConfiguracionCargueTipoCuota() 'Se usa para armar XML de Cuota con la Misma estructura

        If (oPrstm.XProductoO Is Nothing) Then
            xPrestamoProducto = oKatios.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xPrestamoProducto = oPrstm.XProductoO

        End If
        'Capturo las reglas de negocio de pagos
        xReglasV = New XmlDocument
        xTransaccionesV = New XmlDocument
        ' Starts empty and is replaced by the caller's accounting document when one is given.
        xContabilidadV = New XmlDocument
        xReglasV.LoadXml(xPrestamoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xTransaccionesV.LoadXml(xPrestamoProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)
        If Not (xContabilidadP Is Nothing) Then
            xContabilidadV = xContabilidadP
        End If
        sValorMoraVencidas = xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='MTAMORA']").Attributes.GetNamedItem("Valor").Value
        iNoCuotasSaldoAFavor = CInt(xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='NOCUOTASAFAVOR']").Attributes.GetNamedItem("Valor").Value)

        ' Unlike pagarCS, no else branch follows the flag check below, so a true APLICASFCUOTA
        ' product rule survives when the ASFCUOTA flag is false.
        If Not (xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']") Is Nothing) Then
            bAplicaSFCuota = CBool(xReglasV.DocumentElement.SelectSingleNode("Regla[@ID='APLICASFCUOTA']").Attributes.GetNamedItem("Valor").Value)
        End If

        dValorRemanente = -1

        'Requerimiento 2206
        asFlags = "<FLAGS>"

        For Each oFlags As XmlNode In xParametros.DocumentElement.SelectNodes("ATRIBUTO[@ID='FLAGS']/FLAG")
            asFlags &= oFlags.OuterXml
        Next


        asFlags &= "</FLAGS>"


        oGlobales = Globales.GetInstance()

        ' When APLICA is true, the amount becomes the credit balance and the caller's ByRef
        ' variable changes with it.
        If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) Then
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")

            bAplicaSFCuota = True
            dValorPago = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
        End If
        '----------------------
        'Iniciar el pago
        '----------------------
        bPagaCuotaCompleta = True

        iCuotasPagadas = 0   'Variable que indica cuantas cuotas alcanzó a pagar con el VALOR DE PAGO

        ' Same starting count as in pagarCS: Cpagadas, or 0 when SCActual is zero.
        If Not (oPrstm.PRSTMSSALDOS.SCActual = 0) Then
            iCuotasPagadas = oPrstm.PRSTMSSALDOS.Cpagadas
        End If

        'Se decide hacer aqui y no en la capa de presentacion para que se pueda aprobar los saldos con un valor pago suficiente
        xPagoS = New XmlDocument
        ' The returned document is the caller's xPago object itself.
        xPagoS = xPago

        ' Runs whatever the amount, so installments can be processed here even with a zero
        ' payment.
        Dim bHaycuotaPagar As Boolean = xPagoS.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes.Count > 0
        If (bHaycuotaPagar) Then
            validarTipoCuotas(xPagoS, lsTipo, lsMetodo, sTipoCuota)
            Dim xParamPFC As New XmlDocument
            Dim iCuotasXPagarNoPagadas, iNoCuotasPagadas As Integer
            iNoCuotasPagadas = oPrstm.PRSTMSSALDOS.Cpagadas
            iCuotasXPagarNoPagadas = oPrstm.PRSTMSSALDOS.Cpagadas 'Aplica para pagar cuotas a futuro si el valor de pago lo permite.
            bPagaCuotaCompleta = True
            xAmortizacionT = xPagoS
            For Each oNodoC As XmlNode In xPagoS.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
                ' Only installments numbered above iCuotaS are processed: with iCuotaS = 3 and
                ' nodes 2, 3, 4, 5, only 4 and 5 run. iCuotaS is not updated here, so every later
                ' node qualifies.
                If (iCuotaS < CInt(oNodoC.Attributes.GetNamedItem("NoCuota").Value)) Then
                    oPrstm.oDetalle = New ADetalle
                    bNuevaNovedad = False

                    'buscara la novedad
                    sIdModal = ""
                    iErr = CInt(oNodoC.Attributes.GetNamedItem("Estado").Value)

                    Dim dvalorP As Decimal = dValorPago


                    ' Mora comes before concepts, as in pagarCS, but through the CS variants, with
                    ' the same flags string.
                    aplicarMetodologiaMoraCS(sValorMoraVencidas, oNodoC, dValorPago, bAplicaSFCuota, bPagaCuotaCompleta, xAmortizacion, oCmdEjecutar, True, asFlags)


                    'Pago de Conceptos
                    barrerConceptosCS(bAplicaSFCuota, iCuotasPagadas, bPagaCuotaCompleta, oNodoC, dValorPago, xAmortizacion, oCmdEjecutar, False)

                End If
            Next

        End If
        ' Returns the same object the caller passed in as xPago.
        Return xPagoS
    End Function

End Class
