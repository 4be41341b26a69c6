Imports PrisaDex
Imports System.Xml
Imports System.Configuration.ConfigurationManager
Imports System.Data.SqlClient
Imports Trace
Imports ElraZo
Partial Public Class ABCuotas
    Implements MetodPago
    ''' <summary>
    ''' Adds one installment header's details into three per-account totals: signed values, debits
    ''' and credits, all keyed by NombreCuenta. Repeated accounts accumulate across details and
    ''' across calls.
    ''' </summary>
    Public Function totalizarxTipoCuota(ByVal xNodeEncabezado As XmlNode, ByRef hmDetalles As Dictionary(Of String, Double), ByRef hmDetallesDB As Dictionary(Of String, Double), ByRef hmDetallesCR As Dictionary(Of String, Double), ByVal bTermino As Boolean) As String

        Try

            'lValorSin Saldo, el valor del movimiento que se hizo la primera vez la cuota, sin saldos
            Dim lValor As Double = 0

            ' With bTermino the whole installment value counts as paid. Otherwise only the paid
            ' part counts, VALOR minus SALDO. Example: VALOR 100000 and SALDO 30000 add 70000 to
            ' TOTALPAGADO.
            If bTermino Then
                lValor = xNodeEncabezado.Attributes("VALOR").Value
            Else
                lValor = xNodeEncabezado.Attributes("VALOR").Value - xNodeEncabezado.Attributes("SALDO").Value
            End If


            'Totalizar la salidad
            If Not hmDetalles.ContainsKey("TOTALPAGADO") Then
                hmDetalles.Add("TOTALPAGADO", lValor)
            Else
                hmDetalles.Item("TOTALPAGADO") = hmDetalles.Item("TOTALPAGADO") + lValor
            End If


            ' The debit and credit maps always get a TOTALPAGADO key with 0, so readers can look
            ' it up without checking for it first.
            If Not hmDetallesCR.ContainsKey("TOTALPAGADO") Then
                hmDetallesCR.Add("TOTALPAGADO", 0)
            End If

            If Not hmDetallesDB.ContainsKey("TOTALPAGADO") Then
                hmDetallesDB.Add("TOTALPAGADO", 0)
            End If

            Dim dValor As Double
            For Each Nodo As XmlNode In xNodeEncabezado.SelectNodes("DETALLE")

                'Ignorar los nodos de impuesto
                If Not Nodo.Attributes("IMPUESTO") Is Nothing _
                    AndAlso Nodo.Attributes("IMPUESTO").Value > 0 Then
                    ' Details with IMPUESTO above 0 are left out of all three totals. A detail
                    ' without the IMPUESTO attribute counts as non-tax.
                    Continue For

                End If

                If Not hmDetallesDB.ContainsKey(Nodo.Attributes("NombreCuenta").Value) Then
                    hmDetallesDB.Add(Nodo.Attributes("NombreCuenta").Value, Nodo.Attributes("Debito").Value)
                Else
                    hmDetallesDB(Nodo.Attributes("NombreCuenta").Value) = hmDetallesDB(Nodo.Attributes("NombreCuenta").Value) + Nodo.Attributes("Debito").Value
                End If

                If Not hmDetallesCR.ContainsKey(Nodo.Attributes("NombreCuenta").Value) Then
                    hmDetallesCR.Add(Nodo.Attributes("NombreCuenta").Value, Nodo.Attributes("Credito").Value)
                Else
                    hmDetallesCR(Nodo.Attributes("NombreCuenta").Value) = hmDetallesCR(Nodo.Attributes("NombreCuenta").Value) + Nodo.Attributes("Credito").Value
                End If


                If Not hmDetalles.ContainsKey(Nodo.Attributes("NombreCuenta").Value) Then
                    'Los abonos los ingresa con SIGNO NEGANTIVO, los Intereses CXC deben ser positivos
                    If Nodo.Attributes("Credito").Value > 0 Then
                        ' Credit lines enter the signed total as negatives, so a credited Valor of
                        ' 5000 adds -5000 while a debit line adds +5000.
                        dValor = (Nodo.Attributes("Valor").Value * -1)
                    Else
                        dValor = Nodo.Attributes("Valor").Value
                    End If

                    hmDetalles.Add(Nodo.Attributes("NombreCuenta").Value, dValor)
                Else
                    'Los abonos los ingresa con SIGNO NEGANTIVO, los Intereses CXC deben ser positivos
                    If Nodo.Attributes("Credito").Value > 0 Then
                        dValor = (Nodo.Attributes("Valor").Value * -1)
                    Else
                        dValor = Nodo.Attributes("Valor").Value
                    End If

                    hmDetalles.Item(Nodo.Attributes("NombreCuenta").Value) = hmDetalles.Item(Nodo.Attributes("NombreCuenta").Value) + dValor
                End If

            Next

        Catch ex As Exception
            ' Any error, such as a missing attribute or a non-numeric value, returns "". Totals
            ' already added before the error stay in the dictionaries.
            Return ""
        End Try


    End Function
    ''' <summary>
    ''' Builds a FONDEADOR element with the funder's name and collection account id, looked up by
    ''' document type and number joined with "-". Returns "" when either part is empty, when no
    ''' funder is found, or on any error.
    ''' </summary>
    Public Function getNodoFondeador(ByVal oRNegocio As FRNKatios) As String
        Try

            Dim oFdor As New Fondeador
            Dim sCadenaFdor As String = ""
            If oPrstm.NDocFondeador <> "" And oPrstm.TDocFondeador <> "" Then
                oFdor = oRNegocio.get_FondeadoreXDocumento(oPrstm.TDocFondeador & "-" & oPrstm.NDocFondeador)
                If Not oFdor Is Nothing Then
                    sCadenaFdor = "<FONDEADOR NOMBRE='" & System.Security.SecurityElement.Escape(oFdor.Nombre) & "' IDCUENTA='" & oFdor.FDCuentaRecaudo & "' />"
                    Return sCadenaFdor
                End If
            End If

            Return ""
        Catch ex As Exception
            Return ""
        End Try

    End Function
    Public Function estadoCuenta(ByRef xParametros As Xml.XmlDocument, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, lIdiario As Long) As Xml.XmlDocument Implements MetodPago.estadoCuenta
        Dim oRNegocio = New FRNKatios(oPrstm.IdKatios)

        Return pagarCEstadoCuenta(xParametros, oCmdEjecutar, lError, lIdiario)

    End Function
    Public Function simular(ByRef xDoc As Xml.XmlDocument, ByVal xParametros As Xml.XmlDocument, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As Xml.XmlDocument Implements MetodPago.simular

        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Entro")

        ' FPG is required. A missing node or a value that is not a date throws here, and nothing
        ' in this method catches it.
        Dim dFechaFuturaPag As DateTime = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText


        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo & " Pago Fecha " & xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText(), "Pago")


        ''META las condicones pre es la sin fecha siempre menor a la FechaFUTURA

        'Este componente se usa para hallar el estado de la operacion, en Meta es lo mismo de una meta

        'Identificar la fecha futura que será el parametro xmlParametros
        'con las cuotas vencidades desde la última afectada a la fecha del pago

        gdValorPago = -1
        ' Clears the per-call state before branching, with -1 meaning no installment payment, so
        ' values from an earlier simulation do not carry into this one.
        xAmortizacionT = Nothing
        ''Estado de pago, evaluar la fecha solo por seguridad, el estaodo lo determina la aplicación o cliente envia por parametro

        Dim xResult As XmlDocument = New XmlDocument

        ' A payment date before the loan's start date always takes the pre path, whatever the
        ' balances are.
        If dFechaFuturaPag < oPrstm.FechaInicial Then


            xResult = preS(xDoc, xParametros, oCmdEjecutar, lError)

        Else
            'Solo se hace un pago adelantado, la devolución no aplica en este componente, para el devolver se hará el estado

            If Math.Round(oPrstm.PRSTMSSALDOS.SaldoCapital, 0) = 0 And Math.Round(oPrstm.PRSTMSSALDOS.SCAK, 0) = 0 Then
                ' Both balances are rounded to whole units, so a residue below 0.5 counts as paid
                ' off. Under the default round-half-to-even, exactly 0.5 also rounds to 0.
                ' Example: SaldoCapital 0.4 and SCAK 0 go to postS.
                xResult = postS(xDoc, xParametros, oCmdEjecutar, lError)

            Else
                xResult = duranteS(xDoc, xParametros, oCmdEjecutar, lError)
            End If

        End If

        ' Callers always get a document with a RESPUESTA root, even when a branch returns Nothing
        ' or an empty document.
        If xResult Is Nothing Then
            'Caso que no salga con ningun resultado, result
            xResult = New XmlDocument
            xResult.LoadXml("<RESPUESTA></RESPUESTA>")
        ElseIf xResult.OuterXml = "" Then
            xResult.LoadXml("<RESPUESTA></RESPUESTA>")
        End If

        ' Cleared again after the branch so the amortization document is not kept between calls.
        xAmortizacionT = Nothing

        Return xResult
    End Function

    ''' <summary>
    ''' The order of steps matters. The owed-balance step changes dValorPagoParcial first, then
    ''' payoff, capital prepayments, future installments, the partial tax and the credit balance run
    ''' in turn. Each step receives the previous step's result document. If no policy or flag
    ''' enables any step, the result is Nothing.
    ''' </summary>
    Private Overloads Function pre(ByRef xParametros As Xml.XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, lIdiario As Long) As Xml.XmlDocument Implements MetodPago.pre
        Dim dSaldoAFavor As Decimal = Nothing
        Dim bAplicarSaldo As Boolean = True
        Dim bUsoSaldoAFavor As Boolean = False
        Dim dValorSaldoAFavor As Decimal = 0
        Dim dValorSCTParcial As Decimal = -1

        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Pre Entro")

        ' VLR is required. A missing node or a non-numeric value throws.
        Dim dValorPagoParcial As Decimal = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        Dim oResult As XmlDocument

        'Miro si utiliza saldo a favor
        If (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']") IsNot Nothing) AndAlso CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) Then
            'se reemplaza el valor del pago por el saldo a favor 
            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            ' With ASFCUOTA the credit balance becomes the payment. dValorSCTParcial keeps that
            ' same amount, and -1 means no credit balance is being used.
            dValorPagoParcial = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
            bUsoSaldoAFavor = True
            dValorSCTParcial = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
        End If

        If validarPolitica("PRE", "SCONTRA", xParametros, oCmdEjecutar) Then

            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica disminución de saldo en contra Entro")
            ' Starts a new detail object for this run, replacing any previous one held by the
            ' loan.
            oPrstm.oDetalle = New ADetalle

            'Disminuir el saldo a favor en la cantidad abonada
            'Pagar las cuotas vencidas.. relacionadas al valor del pago
            'Imputar el saldo en contra y mover el dinero para el saldo a favor. 

            'Retirar el dinero del SALDO A FAVOR
            'Cambiar el valor del pago + el saldo a favor
            If oPrstm.PRSTMSSALDOS.SaldoAFavor < 0 AndAlso Not bUsoSaldoAFavor Then

                ' A negative SaldoAFavor is a balance owed, and it is covered before anything
                ' else. If the payment is at most that amount, all of it goes to the balance and
                ' nothing is left for the later steps. Otherwise the whole balance is covered and
                ' the rest goes on. Example: SaldoAFavor -30000 and payment 50000 cover 30000 and
                ' leave 20000; a payment of 20000 leaves 0.
                If Convert.ToDouble(dValorPagoParcial) <= (-oPrstm.PRSTMSSALDOS.SaldoAFavor) Then
                    'El pago es menor al saldo a favor... El pago se toma nada más
                    oResult = aumentarSaldoAFavor(xParametros, dValorPagoParcial, oCmdEjecutar, lError, lIdiario)
                    dValorPagoParcial = 0
                Else 'Caso donde el saldo a favor disminuye y el pago suma.
                    dValorSaldoAFavor = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
                    'Aumentar consumiendo
                    oResult = aumentarSaldoAFavor(xParametros, -oPrstm.PRSTMSSALDOS.SaldoAFavor, oCmdEjecutar, lError, lIdiario)
                    dValorPagoParcial = dValorPagoParcial + dValorSaldoAFavor
                End If

            End If

            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
        End If

        'Aplica el pago total de la operación

        If validarPolitica("PRE", "PTOTAL", xParametros, oCmdEjecutar) Then
            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Aplicar pago total Entro")

            oResult = aplicarPagoTotal(xParametros, dValorPagoParcial, bUsoSaldoAFavor, dValorSCTParcial, oResult, oCmdEjecutar, lError, lIdiario, False, False)

            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología  Aplicar pago total Salio")

        End If

        ' Unlike the other steps, this one depends only on the ABCAPITAL flag and is not checked
        ' against a policy.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")

                oResult = aplicarAbonoACapital(xParametros, dValorPagoParcial, bUsoSaldoAFavor, dValorSCTParcial, oResult, oCmdEjecutar, lError, lIdiario, False, False)
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If
        End If

        'Aplica el abono a capital de las cuotas vencidas
        If validarPolitica("PRE", "APFCAPITAL", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
                oResult = aplicarAbonoACapital(xParametros, dValorPagoParcial, bUsoSaldoAFavor, dValorSCTParcial, oResult, oCmdEjecutar, lError, lIdiario, False, False)
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If

        End If


        'Aplica el pago de cuotas futuras
        If validarPolitica("PRE", "APAGOFUT", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Entro")
                oResult = pagarC(xParametros, "FUTURAS", dValorPagoParcial, bAplicarSaldo, oCmdEjecutar, lError, lIdiario)

                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Salio")
            End If
        End If

        'Si debe el impuesto parcial
        If dValorImpuestoParcial > 0 Then
            ' A pending partial tax replaces the remaining payment as the amount sent to the
            ' ASFAVOR step, and becomes the gdValorPago flag value. The field is reset to 0 so it
            ' is used by one pre call only. preEstadoCuenta has no such step.
            dValorPagoParcial = dValorImpuestoParcial
            gdValorPago = dValorImpuestoParcial
            dValorImpuestoParcial = 0
        End If

        'Aplica saldo a favor
        If validarPolitica("PRE", "ASFAVOR", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Entro")
                oResult = aumentarSaldoAFavor(xParametros, dValorPagoParcial, bUsoSaldoAFavor, dValorSCTParcial, oResult, oCmdEjecutar, lError, lIdiario, bAplicarSaldo, False)

                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
            End If
        End If

        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Pre Salio")

        Return oResult

    End Function


    Private Overloads Function preEstadoCuenta(ByRef xParametros As Xml.XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, lIdiario As Long) As Xml.XmlDocument Implements MetodPago.preEstadoCuenta
        Dim dSaldoAFavor As Decimal = Nothing
        Dim bAplicarSaldo As Boolean = True
        Dim bUsoSaldoAFavor As Boolean = False
        Dim dValorSaldoAFavor As Decimal = 0
        Dim dValorSCTParcial As Decimal = -1

        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Pre Entro")

        ' Here VLR must be present, because its lookup is not null-checked. This variant
        ' also has no full-payoff step.
        Dim dValorPagoParcial As Decimal = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)
        Dim oResult As XmlDocument

        'Miro si utiliza saldo a favor
        If (xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']") IsNot Nothing) AndAlso CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value) Then
            'se reemplaza el valor del pago por el saldo a favor 
            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas utiliza valor de saldo a favor")
            dValorPagoParcial = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
            bUsoSaldoAFavor = True
            dValorSCTParcial = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
        End If

        If validarPolitica("PRE", "SCONTRA", xParametros, oCmdEjecutar) Then

            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica disminución de saldo en contra Entro")
            'Disminuir el saldo a favor en la cantidad abonada
            'Pagar las cuotas vencidas.. relacionadas al valor del pago
            'Imputar el saldo en contra y mover el dinero para el saldo a favor. 

            'Retirar el dinero del SALDO A FAVOR
            'Cambiar el valor del pago + el saldo a favor
            If oPrstm.PRSTMSSALDOS.SaldoAFavor < 0 AndAlso Not bUsoSaldoAFavor Then

                If Convert.ToDouble(dValorPagoParcial) <= (-oPrstm.PRSTMSSALDOS.SaldoAFavor) Then
                    'El pago es menor al saldo a favor... El pago se toma nada más
                    oResult = aumentarSaldoAFavor(xParametros, dValorPagoParcial, oCmdEjecutar, lError, lIdiario)
                    dValorPagoParcial = 0
                Else 'Caso donde el saldo a favor disminuye y el pago suma.
                    dValorSaldoAFavor = CDec(oPrstm.PRSTMSSALDOS.SaldoAFavor)
                    'Aumentar consumiendo
                    oResult = aumentarSaldoAFavor(xParametros, -oPrstm.PRSTMSSALDOS.SaldoAFavor, oCmdEjecutar, lError, lIdiario)
                    dValorPagoParcial = dValorPagoParcial + dValorSaldoAFavor
                End If

            End If

            we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
        End If

        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']") Is Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ABCAPITAL']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")

                oResult = aplicarAbonoACapital(xParametros, dValorPagoParcial, bUsoSaldoAFavor, dValorSCTParcial, oResult, oCmdEjecutar, lError, lIdiario, False, False)
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If
        End If

        'Aplica el abono a capital de las cuotas vencidas
        If validarPolitica("PRE", "APFCAPITAL", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APFCAPITAL']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Entro")
                oResult = aplicarAbonoACapital(xParametros, dValorPagoParcial, bUsoSaldoAFavor, dValorSCTParcial, oResult, oCmdEjecutar, lError, lIdiario, False, False)
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica abono a capital PREFUTURAS Salio")
            End If

        End If


        'Aplica el pago de cuotas futuras
        If validarPolitica("PRE", "APAGOFUT", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='APAGOFUT']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Entro")
                oResult = pagarC(xParametros, "FUTURAS", dValorPagoParcial, bAplicarSaldo, oCmdEjecutar, lError, lIdiario)

                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Pago de cuotas FUTURAS Salio")
            End If
        End If


        'Aplica saldo a favor
        If validarPolitica("PRE", "ASFAVOR", xParametros, oCmdEjecutar) AndAlso xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']") IsNot Nothing Then
            If CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFAVOR']").Attributes("APLICA").Value) Then
                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Entro")
                oResult = aumentarSaldoAFavor(xParametros, dValorPagoParcial, bUsoSaldoAFavor, dValorSCTParcial, oResult, oCmdEjecutar, lError, lIdiario, bAplicarSaldo, False)

                we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Aplica saldo a favor Salio")
            End If
        End If

        we7Trace.GetInstance.escribir(1, "Libranza " & oPrstm.Ctivo, "Pago Metodología Barrido de cuotas Estado Pre Salio")

        Return oResult

    End Function

End Class
