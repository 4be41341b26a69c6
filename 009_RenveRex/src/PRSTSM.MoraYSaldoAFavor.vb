' Applies the credit-balance and late-charge parts of a loan payment. One check confirms that
' every installment to be paid shares a single type and method. One computation returns a late
' charge from day ranges in the product configuration. One routine sends a leftover payment to
' capital or to the credit balance and posts the accounting. One applies the chosen late-charge
' methodology. The routines share the PRSTMSSALDOS balances, the oDetalle detail list and the
' product XML, which comes from XProductoO when it is set and is otherwise loaded through
' FRNLorrinix.
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Imports System.Xml
Imports ElraZo


Partial Public Class PRSTSM


    'IdDiario

    Private Function validarTipoCuotas(xDocPagos As XmlDocument, ByRef olsTipo As String, ByRef olsMetodo As String) As Boolean
        ' The outputs are cleared first, so a caller always receives the values from this call.
        ' With no CUOTAAPAGAR children, the function returns True and both outputs stay empty.
        olsTipo = String.Empty
        olsMetodo = String.Empty


        ' Each child node must carry both TIPO and METODO. The first node's values become the
        ' reference, and any later node that differs makes the function return False at once.
        For Each xNodo As XmlNode In xDocPagos.DocumentElement.SelectSingleNode("CUOTAAPAGAR").ChildNodes
            If xNodo.Attributes("TIPO") IsNot Nothing Then
                'Copie el tipo de la cuota
                If olsTipo = String.Empty Then
                    ' An empty value here still counts as "not yet set", so the next node's TIPO
                    ' becomes the reference instead.
                    olsTipo = xNodo.Attributes("TIPO").InnerText
                Else
                    'Verificamos que todos los tipos sean los mismos
                    If olsTipo <> xNodo.Attributes("TIPO").InnerText Then
                        Return False
                    End If
                End If
            Else
                ' A node without TIPO fails the whole check, even if every other node is
                ' consistent.
                Return False
            End If

            ' The same first-value and compare rule is applied to METODO, independently of TIPO.
            If xNodo.Attributes("METODO") IsNot Nothing Then
                'Copiamos el metodo de la cuota
                If olsMetodo = String.Empty Then
                    olsMetodo = xNodo.Attributes("METODO").InnerText
                Else
                    'Verificamos que todos los metodos sean los mismos
                    If olsMetodo <> xNodo.Attributes("METODO").InnerText Then
                        Return False
                    End If
                End If
            Else
                Return False
            End If
        Next


        'Validamos si no hay metodo o tipo
        'recorremos el nodo
        'si hay algun nombre diferente salimos con FALSE


        Return True
    End Function



    ''' <summary>
    ''' The result is the installment value multiplied by the VALOR of the first matching CALCULO
    ''' range, or 0 if none matches. For example, INICIO=1, FIN=30, VALOR=0.02, 15 days late and a
    ''' 100000 installment give 100000 * 0.02 = 2000.
    ''' </summary>
    Public Function calcularPorcentajeMora(iDiasMora As Integer, dValorCuota As Decimal, sNombreConcepto As String) As Decimal
        'En esta funcion vamos a calcular el porcentaje de mora
        'que aplica al dia en que estamos cancelando, por que en
        'pagos desbordantes puede variar el porcentaje, en el ciclo actual


        Dim dValor_retorno As Decimal
        ' These are declared outside the loop, so a CALCULO node missing INICIO, FIN or VALOR
        ' reuses the value left by the previous node. On the first node the missing value is 0.
        Dim dDIniciaM, dDFinM, dtmpvalor As Decimal

        Dim sbDMora As Boolean = False


        Dim fondoN As New FRNLorrinix(Me.gsIdLorrinix)
        
        Dim xProducto As XmlDocument
        
        Dim cxDocObligacion As New XmlDocument

        ' A cached product document is used when present, which avoids loading it again for every
        ' concept.
        If XProductoO Is Nothing Then
            xProducto = fondoN.empresa_DProductosxFondo(Producto)
        Else
            xProducto = XProductoO
        End If
        Dim xconfig = xProducto.SelectSingleNode("/RESPUESTA/row")

        ' The PagoCuota attribute holds a second XML document as text, and that document contains
        ' the late-charge ranges for each concept.
        cxDocObligacion.LoadXml(xconfig.Attributes("PagoCuota").InnerText)

        ' Ranges are checked in document order, and the first match returns immediately. Where
        ' ranges overlap, the earlier CALCULO node wins.
        For Each cxNodo As XmlNode In cxDocObligacion.SelectNodes("PGCUOTA/PCUOTA[@NOMBRE='" & sNombreConcepto & "']/CALCULO")

            Dim bComparaFin As Boolean = False
            Dim bComparaInicio As Boolean = False

            If cxNodo.Attributes("INICIO") IsNot Nothing Then

                dDIniciaM = CDec(cxNodo.Attributes("INICIO").Value)
                bComparaInicio = True
            End If
            If cxNodo.Attributes("FIN") IsNot Nothing Then

                dDFinM = CDec(cxNodo.Attributes("FIN").Value)
                bComparaFin = True
            End If

            If cxNodo.Attributes("VALOR") IsNot Nothing Then

                dtmpvalor = CDec(cxNodo.Attributes("VALOR").Value)
            End If


            ' With both bounds, the range is inclusive at both ends. With no FIN, only the lower
            ' bound is tested. With only FIN, only the upper bound is tested. A node with neither
            ' bound falls into the lower-bound test against the carried-over INICIO.
            If bComparaFin And bComparaInicio Then
                If iDiasMora >= dDIniciaM And iDiasMora <= dDFinM Then
                    sbDMora = True
                    dValor_retorno = dValorCuota * dtmpvalor
                    Return dValor_retorno
                End If
            ElseIf Not bComparaFin Then
                'Solo comparamos con el inicio
                If iDiasMora >= dDIniciaM Then
                    sbDMora = True
                    dValor_retorno = dValorCuota * dtmpvalor
                    Return dValor_retorno
                End If
            Else
                If iDiasMora <= dDFinM Then
                    sbDMora = True
                    dValor_retorno = dValorCuota * dtmpvalor
                    Return dValor_retorno
                End If
            End If
        Next


        ' This is reached only when no range matched, because every match returns directly.
        If Not sbDMora Then
            dValor_retorno = 0
        Else
        End If



        Return dValor_retorno

    End Function

    ''' <summary>
    ''' Moves a payment amount either into an extra capital payment or into the credit balance. It
    ''' updates PRSTMSSALDOS, records the movements in a new oDetalle, posts transaction "0806"
    ''' through aplicarContabilidadE and then procesar. A value of -1 in dSaldoFavorIn skips the
    ''' comparison with the current credit balance.
    ''' </summary>
    Public Sub aplicarSaldoAFavor(ByRef dValorPago As Decimal, iNoCuotasAFavor As Integer, bAplicaSF As Boolean, dSaldoFavorIn As Double, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, IUEmpresa As String, TDocIUEmpresa As String, xDoc As String,
                                  isCuentaOrigen As String, dFechaPago As Date, xParametros As XmlDocument, Optional bSigCuota As Boolean = False, Optional bPagCAnteriores As Boolean = False)

        'Aplicar el pago al saldo a favor
        Dim fondoN As New FRNLorrinix(Me.gsIdLorrinix)


        Dim sDescripcion As String

        ' The transactional variant receives the open command, so the configuration read runs on
        ' the same connection as the later postings.
        Dim xProducto As New XmlDocument
        If XProductoO Is Nothing Then
            xProducto = fondoN.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xProducto = XProductoO
        End If

        Dim xconfigurPagos As New XmlDocument
        Dim xconfigurTrxs As New XmlDocument


        ' The Pagos and Trxs attributes each hold an embedded XML document. Only the Trxs document
        ' is passed on to the accounting call.
        xconfigurPagos.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xconfigurTrxs.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

        Dim oParametros As New XmlDocument

        Dim slsReferencia As String = ""

        ' A missing REF node or missing xParametros is swallowed, which leaves the reference empty
        ' and selects the plain SALDOAFAVORA reference below.
        Try
            slsReferencia = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        Catch ex As Exception

        End Try

        Dim sParam As String
        If slsReferencia <> "" Then
            ' The date and amount are converted to text implicitly, so their format follows the
            ' current culture settings.
            sParam = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFechaPago & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & dValorPago & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>SALDOAFAVORA-" & slsReferencia & "</ATRIBUTO></PARAMETROS>"
        Else
            sParam = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFechaPago & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & dValorPago & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>SALDOAFAVORA</ATRIBUTO></PARAMETROS>"
        End If

        oParametros.LoadXml(sParam)
        ' The installment number for the detail entries defaults to the count already paid. Here
        ' is an example with three paid: bSigCuota alone gives 4, and bPagCAnteriores gives 1
        ' whatever bSigCuota is. The entry date is FechaInicial plus (x - 1) months.
        Dim x As Integer = PRSTMSSALDOS.Cpagadas
        If bSigCuota And Not bPagCAnteriores Then
            x = PRSTMSSALDOS.Cpagadas + 1
        ElseIf bPagCAnteriores Then
            x = 1
        End If


        ' A zero payment returns before oDetalle is replaced, so the previous detail list
        ' survives. A negative amount does not return here.
        If dValorPago = 0 Then
            Return
        End If
        oDetalle = New ADetalle

        ' Amounts above 1000 can go to capital. Amounts of 1000 or less only ever adjust the
        ' credit balance.
        If dValorPago > 1000 Then
            ' The capital route needs bAplicaSF and an amount larger than the value of the
            ' installments covered by the credit balance. For example, with 2 installments of
            ' 150000, a payment of 350000 exceeds 300000.
            If dValorPago > iNoCuotasAFavor * ValorCuotaTotal And bAplicaSF Then
                PRSTMSSALDOS.SaldoCapital = PRSTMSSALDOS.SaldoCapital - dValorPago
                If bAplicaSF Then
                    PRSTMSSALDOS.SaldoAFavor = 0
                End If
                ' An overpayment of capital turns into credit. For example, a capital of 500000
                ' and a payment of 600000 leave capital at 0 and a credit balance of 100000.
                If PRSTMSSALDOS.SaldoCapital < 0 Then
                    PRSTMSSALDOS.SaldoAFavor = PRSTMSSALDOS.SaldoCapital * -1
                    PRSTMSSALDOS.SaldoCapital = 0
                End If
                oDetalle.addValor("SaldoCapital", "DB", dValorPago, "", x, FechaInicial.AddMonths(x - 1), "", "", "0", "")
                oDetalle.addValor("SaldoCapitalR", "ACTUALIZACION", PRSTMSSALDOS.SaldoCapital, "", x, FechaInicial.AddMonths(x - 1), "", "", "0", "")
                oDetalle.addValor("SaldoAFavor", "ACTUALIZACION", CType(PRSTMSSALDOS.SaldoAFavor, Decimal), "", x, FechaInicial.AddMonths(x - 1), "", "", "0", "")
                oDetalle = oDetalle

                ' The parameters are rebuilt with the ABONOCAPITAL reference, which replaces the
                ' SALDOAFAVORA reference built earlier.
                sParam = "<PARAMETROS><ATRIBUTO ID='FPG'>" & dFechaPago & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & dValorPago & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>ABONOCAPITAL</ATRIBUTO></PARAMETROS>"

                oParametros.LoadXml(sParam)

                Dim saldofavorC As String = fondoN.get_CtivoFondo("0806", oCmdEjecutar, lError)

                ' The text before the first "-" must parse as a number, otherwise CLng throws.
                Dim scuentaSaldo = saldofavorC.Split("-")
                Dim idcuenta As Long = CLng(scuentaSaldo(0))

                oDetalle = oDetalle
                sDescripcion = Descripcion & " ABONO A CAPITAL "
                Dim oDocCont As New XmlDocument
                oDocCont = fondoN.aplicarContabilidadE("0806", sDescripcion, 0, Me.sNDUsuarioActivo, Me.sTDUsuarioActivo, Me, oCmdEjecutar, lError, "SALDOAFAVOR", xconfigurTrxs, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, dFechaPago, oParametros, Nothing, PRSTMSSALDOS.SaldoAFavor, "0")
                ' A nonzero error code is raised as an exception whose message is the code. This
                ' stops procesar from running on a failed posting.
                If lError <> 0 Then
                    Throw New Exception(lError)
                End If
                ' The journal identifier comes from the IdDiario attribute of the TRANSACCION node
                ' returned by the accounting call.
                procesar("0806", oDocCont.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

            Else
                ' When the incoming credit balance differs from the stored one, the balance is
                ' overwritten with the payment. In this over-1000 route, no detail entry or
                ' accounting is recorded. If bAplicaSF is False, nothing happens in this case.
                If dSaldoFavorIn <> -1 AndAlso dSaldoFavorIn <> PRSTMSSALDOS.SaldoAFavor Then
                    If bAplicaSF Then
                        PRSTMSSALDOS.SaldoAFavor = CType(dValorPago, Double)
                    End If
                ElseIf Not bAplicaSF AndAlso dValorPago > 0 Then
                    PRSTMSSALDOS.SaldoAFavor += dValorPago
                    oDetalle.addValor("SaldoAFavor", "CR", dValorPago, "", x, FechaInicial.AddMonths(x - 1), "", "", "0", "")
                    oDetalle = oDetalle

                    Dim sbSaldoFavor As String = fondoN.get_CtivoFondo("0806", oCmdEjecutar, lError)

                    Dim xsbSaldoFavor = sbSaldoFavor.Split("-")
                    Dim lSaldoFavor As Long = CLng(xsbSaldoFavor(0))

                    oDetalle = oDetalle
                    sDescripcion = Descripcion & " SALDO A FAVOR "
                    Dim oDocCont As New XmlDocument
                    oDocCont = fondoN.aplicarContabilidadE("0806", sDescripcion, 0, Me.sNDUsuarioActivo, Me.sTDUsuarioActivo, Me, oCmdEjecutar, lError, "SALDOAFAVOR", xconfigurTrxs, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, dFechaPago, oParametros, Nothing, PRSTMSSALDOS.SaldoAFavor, "0")
                    If lError <> 0 Then
                        Throw New Exception(lError)
                    End If
                    procesar("0806", oDocCont.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                End If
            End If
        Else
            ' For amounts of 1000 or less, the overwrite case also records an ACTUALIZACION entry
            ' and posts transaction "0806".
            If dSaldoFavorIn <> -1 AndAlso dSaldoFavorIn <> PRSTMSSALDOS.SaldoAFavor Then
                If bAplicaSF Then
                    PRSTMSSALDOS.SaldoAFavor = CType(dValorPago, Double)
                    oDetalle.addValor("SaldoAFavor", "ACTUALIZACION", dValorPago, "", x, FechaInicial.AddMonths(x - 1), "", "", "0", "")
                    oDetalle = oDetalle

                    Dim sbSaldoFavor As String = fondoN.get_CtivoFondo("0806", oCmdEjecutar, lError)

                    Dim xsbSaldoFavor = sbSaldoFavor.Split("-")
                    Dim lSaldoFavor As Long = CLng(xsbSaldoFavor(0))

                    oDetalle = oDetalle
                    sDescripcion = Descripcion & " SALDO A FAVOR "
                    Dim oDocCont As New XmlDocument
                    oDocCont = fondoN.aplicarContabilidadE("0806", sDescripcion, 0, Me.sNDUsuarioActivo, Me.sTDUsuarioActivo, Me, oCmdEjecutar, lError, "SALDOAFAVOR", xconfigurTrxs, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, dFechaPago, oParametros, Nothing, PRSTMSSALDOS.SaldoAFavor, "0")
                    If lError <> 0 Then
                        Throw New Exception(lError)
                    End If
                    procesar("0806", oDocCont.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                End If
            ElseIf Not bAplicaSF AndAlso dValorPago > 0 Then
                PRSTMSSALDOS.SaldoAFavor += dValorPago
                oDetalle.addValor("SaldoAFavor", "CR", dValorPago, "", x, FechaInicial.AddMonths(x - 1), "", "", "0", "")
                oDetalle = oDetalle

                Dim sbSaldoFavor As String = fondoN.get_CtivoFondo("0806", oCmdEjecutar, lError)

                Dim xsbSaldoFavor = sbSaldoFavor.Split("-")
                Dim lSaldoFavor As Long = CLng(xsbSaldoFavor(0))

                oDetalle = oDetalle
                sDescripcion = Descripcion & " SALDO A FAVOR "
                Dim oDocCont As New XmlDocument
                oDocCont = fondoN.aplicarContabilidadE("0806", sDescripcion, 0, Me.sNDUsuarioActivo, Me.sTDUsuarioActivo, Me, oCmdEjecutar, lError, "SALDOAFAVOR", xconfigurTrxs, IUEmpresa, TDocIUEmpresa, isCuentaOrigen, dFechaPago, oParametros, Nothing, PRSTMSSALDOS.SaldoAFavor, "0")
                If lError <> 0 Then
                    Throw New Exception(lError)
                End If
                procesar("0806", oDocCont.SelectSingleNode("RESPUESTA/TRANSACCION").Attributes("IdDiario").Value, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies late charges by methodology code, and returns False without changing anything when
    ''' the code is neither "1" nor "2". Code "1" pays charges out of dValorPago. Code "2" only adds
    ''' the charges to the balances.
    ''' </summary>
    Public Function aplicarMetodologiaMora(sMetodologiaMora As String, xNodeP As Xml.XmlNode, ByRef dValorPago As Decimal, bAplicaSF As Boolean, ByRef bPagaCuotaCompleta As Boolean, ByRef xPagoContabilidad As XmlNode, Optional ByVal isFirst As Boolean = False) As Boolean
        Dim bAplicoMetodo As Boolean = False
        Select Case sMetodologiaMora
            Case "1"
                ' Under methodology "1", ValorMoraC is paid before ValorMoraS, and each is paid in
                ' full or not at all. For example, a payment of 50000 with charges of 20000 and
                ' 10000 leaves 20000 and adds 30000 to both TotalC values.
                If dValorPago >= CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) Then
                    xPagoContabilidad.Attributes.GetNamedItem("ValorMoraC").Value = CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)
                    ' The grandparent of xPagoContabilidad holds running totals, so each paid
                    ' charge is added there as well as to the installment node.
                    xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value = CType(xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value, Double) + CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)
                    xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("ValorMoraC").Value = CType(xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("ValorMoraC").Value, Double) + CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)
                    xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value = CType(xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value, Double) + CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)
                    dValorPago -= CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)
                    If bAplicaSF Then
                        ' The credit balance is reduced by the charge but never goes below zero.
                        If PRSTMSSALDOS.SaldoAFavor >= CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) Then
                            PRSTMSSALDOS.SaldoAFavor -= CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)
                        Else
                            PRSTMSSALDOS.SaldoAFavor = 0
                        End If
                    End If
                Else
                    ' A payment that cannot cover this charge is used up entirely and the
                    ' installment is flagged as not fully paid. After this, the ValorMoraS test
                    ' passes only when that charge is 0 or less.
                    dValorPago = 0
                    If bAplicaSF Then
                        PRSTMSSALDOS.SaldoAFavor = 0
                    End If
                    bPagaCuotaCompleta = False
                End If
                If dValorPago >= CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal) Then
                    xPagoContabilidad.Attributes.GetNamedItem("ValorMoraS").Value = CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal)
                    xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value = CType(xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("TotalC").Value, Double) + CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal)
                    xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("ValorMoraS").Value = CType(xPagoContabilidad.ParentNode.ParentNode.Attributes.GetNamedItem("ValorMoraS").Value, Double) + CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal)
                    xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value = CType(xPagoContabilidad.Attributes.GetNamedItem("TotalC").Value, Double) + CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal)
                    dValorPago -= CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal)
                    If bAplicaSF Then
                        If PRSTMSSALDOS.SaldoAFavor >= CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal) Then
                            PRSTMSSALDOS.SaldoAFavor -= CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal)
                        Else
                            PRSTMSSALDOS.SaldoAFavor = 0
                        End If
                    End If
                Else
                    dValorPago = 0
                    If bAplicaSF Then
                        PRSTMSSALDOS.SaldoAFavor = 0
                    End If
                    bPagaCuotaCompleta = False
                End If
                bAplicoMetodo = True
            Case "2"
                ' Pass isFirst on the first call of a run so that the detail list starts empty.
                ' Later calls append to it.
                If isFirst Then oDetalle = New ADetalle

                ' Methodology "2" leaves dValorPago untouched. It adds each charge to IMTOTAL or
                ' ISTOTAL and records a DB entry with the installment number and due date.
                If CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) > 0 Then
                    PRSTMSSALDOS.IMTOTAL += CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)

                    oDetalle.addValor("IMTOTAL", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal), "", CType(xNodeP.Attributes.GetNamedItem("NoCuota").Value, Integer), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                End If
                ' The decimal is converted to Boolean here, so any nonzero ValorMoraS, including a
                ' negative one, is added.
                If CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal) Then
                    PRSTMSSALDOS.ISTOTAL += CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal)

                    oDetalle.addValor("ISTOTAL", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMoraS").Value, Decimal), "", CType(xNodeP.Attributes.GetNamedItem("NoCuota").Value, Integer), xNodeP.Attributes.GetNamedItem("FechaVencimiento").Value, "", "", "0", "")
                End If

                bAplicoMetodo = True
        End Select

        Return bAplicoMetodo

    End Function
End Class
