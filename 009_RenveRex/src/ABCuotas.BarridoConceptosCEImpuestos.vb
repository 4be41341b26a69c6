' Settles one installment node against a payment amount, and works out the taxes tied to each
' charge of a loan installment. The payment order comes from the product's PagoCuota XML, whose
' PCUOTA entries are sorted by numeric ORDEN. barrerConceptosC walks those entries, lowers the
' ByRef payment as each charge is covered, and writes the paid amounts back onto the installment
' node's attributes. barrerConceptosCS walks the same list but sets every charge to zero. The tax
' helpers read Impuesto children of an installment node and either return a rounded total or add
' one line per tax to oPrstm.oDetalle, so that collector must exist first (bFirst creates it).
Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration.ConfigurationManager
Imports System.Math
Imports System.Exception
Imports System.Web
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports System.Drawing.Graphics
Imports PrisaDex
Imports System.Xml
Imports System.Globalization.CultureInfo
Imports mxparser
Imports System.Xml.XPath


Partial Public Class ABCuotas

    Implements MetodPago

    'add attrib to nodes
    Function barrerConceptosC(bAplicaSF As Boolean, ByVal iCuotaPendiente As Integer, ByRef bPagaCuotaCompleta As Boolean, ByVal xNodeP As XmlNode, ByRef dValorPago As Decimal, ByRef xPagoContabilidad As XmlNode, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional ByVal bFirst As Boolean = False) As XmlDocument
        ' Applies dValorPago to the charges of xNodeP in product order and leaves any remainder in
        ' a SAFavor attribute. xNodeP must already carry Interes, Capital and OtrosConceptos, plus
        ' one attribute per other configured charge. GetNamedItem returns Nothing for a missing
        ' attribute, so reading .Value on it throws.
        Dim xDQuery As New XmlDocument
        Dim xConceptosF As XmlDocument
        Dim xNodeNew As XPath.XPathExpression
        Dim xNodeNewIterator As XPath.XPathNodeIterator
        Dim oLorrinix As FRNLorrinix
        Dim xPNav As XPath.XPathNavigator
        Dim sConceptos As String
        Dim xNew As XmlAttribute
        Dim xObjNew As Object

        ' With bFirst the detail collector starts empty; later calls without it keep adding to the
        ' same ADetalle.
        If bFirst Then
            oPrstm.oDetalle = New ADetalle
        End If

        Dim sConcepto As String
        Dim sKey As String

        Dim dPagadoC As Decimal = 0
        Dim dSC As Decimal = 0
        Dim dSaldoC As Decimal = 0

        Dim xPagoCNew As XmlDocument
        Dim XNCNew As XmlNode

        Dim xProductoP As XmlDocument
        Dim xProductoT As XmlDocument
        Dim xProductoN As XmlNode

        Dim sDQueryPGC As String

        xProductoP = New XmlDocument
        xProductoT = New XmlDocument
        xConceptosF = New XmlDocument

        oLorrinix = New FRNLorrinix(oPrstm.IdLorrinix)

        ' Per-loan charge totals, searched below by NOMBRE and SIGLA for the SC, PAGADO and TOTAL
        ' figures.
        xConceptosF = oLorrinix.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)

        sConceptos = "<CONCEPTOS>"

        ' A product document already held on oPrstm is reused; otherwise it is fetched through the
        ' caller's command.
        If oPrstm.XProductoO Is Nothing Then
            xProductoT = oLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)

        Else
            xProductoT = oPrstm.XProductoO
        End If
        xProductoN = xProductoT.SelectSingleNode("/RESPUESTA/row")
        ' The PagoCuota attribute holds XML as text, so it is parsed into a separate document
        ' before it can be navigated.
        xProductoP.LoadXml(xProductoN.Attributes.GetNamedItem("PagoCuota").InnerText)

        sDQueryPGC = ""

        xPNav = xProductoP.CreateNavigator()

        xNodeNew = xPNav.Compile("PGCUOTA/PCUOTA")

        ' The sort key is typed as Number, so ORDEN "10" follows "2" rather than preceding it as a
        ' text sort would.
        xNodeNew.AddSort("@ORDEN", XmlSortOrder.Ascending, XmlCaseOrder.UpperFirst, String.Empty, XmlDataType.Number)

        xNodeNewIterator = xPNav.Select(xNodeNew)

        ' OtrosConceptos is rebuilt from zero on each call, so repeated calls on one node do not
        ' add up.
        xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value = 0
        For Each xObjNew In xNodeNewIterator
            'change current node
            xPagoCNew = New XmlDocument
            ' Each navigator item is copied into its own small document so the XmlNode attribute
            ' API can be used on it; the copy is read-only and changes go to xNodeP only.
            xPagoCNew.LoadXml("<RESPUESTA>" & xObjNew.OuterXML & "</RESPUESTA>")
            XNCNew = xPagoCNew.SelectSingleNode("RESPUESTA/PCUOTA")
            sConcepto = XNCNew.Attributes.GetNamedItem("NOMBRE").Value
            sKey = ""

            Select Case sConcepto.ToUpper.Trim

                Case "SANCIONES"
                    Dim sSConcepto As String = sConcepto.ToLower.Trim
                    Dim sCConcepto As Char = sSConcepto.First
                    ' The attribute key is the lowercased, trimmed name with its first letter
                    ' raised, e.g. " SANCIONES" becomes "Sanciones". An empty NOMBRE makes First
                    ' throw.
                    sKey = sCConcepto.ToString.ToUpper & sSConcepto.Substring(1)

                    Dim XNcc As XmlNode

                    dPagadoC = 0
                    dSC = 0
                    dSaldoC = 0

                    ' The XPath is built by concatenation, so a quote inside NOMBRE or SIGLA
                    ' breaks the expression. When no row matches, the three figures stay 0.
                    XNcc = xConceptosF.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & XNCNew.Attributes.GetNamedItem("NOMBRE").Value & "' and @SIGLA='" & XNCNew.Attributes.GetNamedItem("SIGLA").Value & "']")

                    If Not XNcc Is Nothing Then
                        dPagadoC = CDec(XNcc.Attributes.GetNamedItem("PAGADO").Value)
                        dSC = CDec(XNcc.Attributes.GetNamedItem("SC").Value)
                        dSaldoC = CDec(XNcc.Attributes.GetNamedItem("TOTAL").Value)
                    End If

                    ' Sanctions are all-or-nothing. For example, with Sanciones 50 and a payment
                    ' of 30, the attribute is set to 0, the payment stays 30 and
                    ' bPagaCuotaCompleta is not touched.
                    If CDec(xNodeP.Attributes.GetNamedItem(sKey).Value) > 0 Then
                        'SOLO PAGAR EL SALDO
                        If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem(sKey).Value) Then

                            dValorPago -= CDec(xNodeP.Attributes.GetNamedItem(sKey).Value)
                            xNodeP.Attributes.GetNamedItem(sKey).Value = CDec(xNodeP.Attributes.GetNamedItem(sKey).Value)
                            ' The covered sanction is added to OtrosConceptos. The sum mixes
                            ' Double and Decimal and is stored back as text.
                            xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value = CDbl(xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value) + CDec(xNodeP.Attributes.GetNamedItem(sKey).Value)
                        Else

                            xNodeP.Attributes.GetNamedItem(sKey).Value = 0

                        End If

                    End If


                Case "INTERESES", "INTERES"

                    sKey = "Interes"

                    If CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) > 0 Then
                        ' Interest can be partly paid. With Interes 100 and a payment of 60,
                        ' Interes becomes 60, the payment drops to 0 and the installment is
                        ' flagged as incomplete.
                        If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value) Then

                            dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                            ' On full cover the attribute is rewritten with its own value, which
                            ' only changes it by the round trip through Decimal and back to text.
                            xNodeP.Attributes.GetNamedItem("Interes").Value = CDec(xNodeP.Attributes.GetNamedItem("Interes").Value)
                        Else    'PAGO NO COMPLETO EL INTERES
                            xNodeP.Attributes.GetNamedItem("Interes").Value = dValorPago
                            dValorPago = 0
                            bPagaCuotaCompleta = False

                        End If


                    End If

                Case "CAPITAL"

                    sKey = "Capital"

                    ' Convert.ToBoolean is true for any nonzero Decimal, so a negative Capital
                    ' also enters this branch, unlike the "> 0" tests used for the other charges.
                    If Convert.ToBoolean(CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)) Then
                        If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value) Then
                            dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                            xNodeP.Attributes.GetNamedItem(sKey).Value = CDec(xNodeP.Attributes.GetNamedItem("Capital").Value)
                        Else    'PAGO NO COMPLETO EL CAPITAL
                            ' For example, after Interes 100 is paid from 300, Capital 500 gets
                            ' the remaining 200 and the payment ends at 0. A charge further down
                            ' the order with a positive balance is then set to 0 through the
                            ' partial branch.
                            xNodeP.Attributes.GetNamedItem("Capital").Value = dValorPago
                            dValorPago = 0
                            bPagaCuotaCompleta = False
                        End If
                    End If

                Case Else

                    Dim sSConcepto As String = sConcepto.ToLower.Trim
                    Dim sCConcepto As Char = sSConcepto.First

                    sKey = sCConcepto.ToString.ToUpper & sSConcepto.Substring(1)

                    Dim XNcc As XmlNode

                    dPagadoC = 0
                    dSC = 0
                    dSaldoC = 0

                    XNcc = xConceptosF.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & XNCNew.Attributes.GetNamedItem("NOMBRE").Value & "' and @SIGLA='" & XNCNew.Attributes.GetNamedItem("SIGLA").Value & "']")

                    If Not XNcc Is Nothing Then
                        dPagadoC = CDec(XNcc.Attributes.GetNamedItem("PAGADO").Value)
                        dSC = CDec(XNcc.Attributes.GetNamedItem("SC").Value)
                        dSaldoC = CDec(XNcc.Attributes.GetNamedItem("TOTAL").Value)
                    End If

                    ' Other charges follow the interest rule (partial cover allowed), and whatever
                    ' is paid is also added into OtrosConceptos.
                    If CDec(xNodeP.Attributes.GetNamedItem(sKey).Value) > 0 Then
                        'SOLO PAGAR EL SALDO
                        If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem(sKey).Value) Then

                            dValorPago -= CDec(xNodeP.Attributes.GetNamedItem(sKey).Value)
                            xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value = CDbl(xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value) + CDec(xNodeP.Attributes.GetNamedItem(sKey).Value)
                            xNodeP.Attributes.GetNamedItem(sKey).Value = CDec(xNodeP.Attributes.GetNamedItem(sKey).Value)
                        Else
                            ' A partial cover adds only the remaining payment to OtrosConceptos,
                            ' so that total matches the amounts written into the charge
                            ' attributes.
                            xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value = CDbl(xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value) + dValorPago
                            xNodeP.Attributes.GetNamedItem(sKey).Value = dValorPago
                            dValorPago = 0
                            bPagaCuotaCompleta = False
                        End If

                    End If

                    ' A CONCEPTO entry with the per-loan figures is appended to sConceptos only
                    ' for charges that reach this Case Else branch.
                    sConceptos &= "<CONCEPTO NOMBRE=""" & XNCNew.Attributes.GetNamedItem("NOMBRE").Value & """ SIGLA=""" & XNCNew.Attributes.GetNamedItem("SIGLA").Value & """ SC=""" & dSC & """ PAGADO=""" & dPagadoC & """ TOTAL=""" & dSaldoC & """  />"
            End Select

        Next
        ' The attribute is created by xAmortizacionT, so xNodeP must belong to that document for
        ' Append to accept it. If a SAFavor already exists, Append replaces it instead of
        ' duplicating it.
        xNew = xAmortizacionT.CreateAttribute("SAFavor")
        xNew.Value = CDec(dValorPago)
        xNodeP.Attributes.Append(xNew)

    End Function

    ''' <summary>
    ''' Totals the ValorAPagar of taxes on sConcepto that are marked Descontado='1'. Any error, such
    ''' as a non-numeric value, returns 0 instead of a partial sum.
    ''' </summary>
    Function getValorImpuestoxConcepto(ByVal sConcepto As String, ByVal xNodoCuota As XmlNode) As Double
        Try
            Dim dValor As Double = 0
            Dim iNodo As XmlNode
            For Each iNodo In xNodoCuota.SelectNodes("Impuesto[@Cargo='" & sConcepto & "' and @Descontado='1']")
                ' The running total is rounded after each addition, using Math.Round's
                ' round-half-to-even. For example, 10.5 gives 10, then adding 2.5 gives 12.5,
                ' which rounds to 12.
                dValor = Math.Round(dValor + CDbl(iNodo.Attributes("ValorAPagar").Value), 0)
            Next
            Return dValor
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Like getValorImpuestoxConcepto, but for an installment not fully paid: a tax not marked
    ''' Retomado is recomputed as its Valor percent of dInteres. The ARET parameter decides which
    ''' taxes count at all.
    ''' </summary>
    Function getValorImpuestoxConceptoCuotaIncompleta(ByVal sConcepto As String, ByVal xNodoCuota As XmlNode, ByVal dInteres As Double, ByVal xParametros As XmlDocument) As Double
        Try
            Dim dValor As Double = 0
            Dim iNodo As XmlNode
            For Each iNodo In xNodoCuota.SelectNodes("Impuesto[@Cargo='" & sConcepto & "' and @Descontado='1']")

                ' ARET set to "1", or absent (next branch), counts every discounted tax. The two
                ' branches are identical.
                If xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']") IsNot Nothing AndAlso xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']").InnerText.Trim = "1" Then

                    If iNodo.Attributes("Retomado") IsNot Nothing AndAlso CBool(iNodo.Attributes("Retomado").Value) Then
                        dValor = Math.Round(dValor + CDbl(iNodo.Attributes("ValorAPagar").Value), 0)
                    Else
                        ' For example, dInteres 40000 with Valor 2.5 adds round(40000 × 0.025) =
                        ' 1000.
                        dValor = Math.Round(dValor + (dInteres * (CDbl(iNodo.Attributes("Valor").Value) / 100)), 0)
                    End If

                ElseIf xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']") Is Nothing Then

                    If iNodo.Attributes("Retomado") IsNot Nothing AndAlso CBool(iNodo.Attributes("Retomado").Value) Then
                        dValor = Math.Round(dValor + CDbl(iNodo.Attributes("ValorAPagar").Value), 0)
                    Else
                        dValor = Math.Round(dValor + (dInteres * (CDbl(iNodo.Attributes("Valor").Value) / 100)), 0)
                    End If

                Else

                    ' When ARET is present and not "1", a tax counts only if ARET is "0", the
                    ' lender id is "FSM" and the tax has a positive ValorAPagar.
                    If xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']") IsNot Nothing AndAlso xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']").InnerText.Trim = "0" AndAlso oPrstm.IdLorrinix.Trim.ToUpper = "FSM" And iNodo.Attributes("ValorAPagar") IsNot Nothing AndAlso CDbl(iNodo.Attributes("ValorAPagar").Value) > 0 Then

                        If iNodo.Attributes("Retomado") IsNot Nothing AndAlso CBool(iNodo.Attributes("Retomado").Value) Then
                            dValor = Math.Round(dValor + CDbl(iNodo.Attributes("ValorAPagar").Value), 0)
                        Else
                            dValor = Math.Round(dValor + (dInteres * (CDbl(iNodo.Attributes("Valor").Value) / 100)), 0)
                        End If
                    Else
                        ' An excluded tax adds nothing; the total is only rounded again.
                        dValor = Math.Round(dValor, 0)
                    End If
                End If

            Next
            Return dValor
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Adds one detail line per tax charged on sConcepto, using the rounded ValorAPagar as both
    ''' amounts. Errors are swallowed, and lines added before the failure remain in oPrstm.oDetalle.
    ''' </summary>
    Sub adicionarValorDetalleImpuesto(ByVal sConcepto As String, ByVal xNodoCuota As XmlNode, ByVal sNombreDet As String, ByVal sTipo As String)
        Try
            Dim dValor As Double = 0
            Dim iNodo As XmlNode
            ' Unlike the totalling functions, this one has no Descontado filter, so every tax on
            ' the charge is recorded.
            For Each iNodo In xNodoCuota.SelectNodes("Impuesto[@Cargo='" & sConcepto & "']")
                Call oPrstm.oDetalle.addValor(sNombreDet, sTipo, Math.Round(CDbl(iNodo.Attributes("ValorAPagar").Value), 0), "", Math.Round(CDbl(iNodo.Attributes("ValorAPagar").Value), 0), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, iNodo.Attributes("Id").Value, "")
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records each tax on sConcepto using the same ARET, Retomado and percent-of-interest rules as
    ''' getValorImpuestoxConceptoCuotaIncompleta. Here each tax is rounded on its own rather than as
    ''' a running total, so the recorded lines can differ from that total by rounding.
    ''' </summary>
    Sub adicionarValorDetalleImpuestoPagoNoCompleto(ByVal sConcepto As String, ByVal xNodoCuota As XmlNode, ByVal sNombreDet As String, ByVal sTipo As String, ByVal dInteres As Double, ByVal xParametros As XmlDocument)

        Try
            Dim dValor As Double = 0
            Dim iNodo As XmlNode
            For Each iNodo In xNodoCuota.SelectNodes("Impuesto[@Cargo='" & sConcepto & "']")
                ' Reset per tax so an excluded tax cannot reuse the previous tax's amount.
                dValor = 0
                If xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']") IsNot Nothing AndAlso xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']").InnerText.Trim = "1" Then

                    If iNodo.Attributes("Retomado") IsNot Nothing AndAlso CBool(iNodo.Attributes("Retomado").Value) Then
                        dValor = CDbl(Math.Round(CDec(iNodo.Attributes("ValorAPagar").Value), 0))
                    Else
                        dValor = Math.Round(dInteres * (CDbl(iNodo.Attributes("Valor").Value) / 100), 0)
                    End If

                ElseIf xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']") Is Nothing Then

                    If iNodo.Attributes("Retomado") IsNot Nothing AndAlso CBool(iNodo.Attributes("Retomado").Value) Then
                        dValor = CDbl(Math.Round(CDec(iNodo.Attributes("ValorAPagar").Value), 0))
                    Else
                        dValor = Math.Round(dInteres * (CDbl(iNodo.Attributes("Valor").Value) / 100), 0)
                    End If

                Else

                    If xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']") IsNot Nothing AndAlso xParametros.SelectSingleNode("ATRIBUTOS/ATRIBUTO[@ID='ARET']").InnerText.Trim = "0" AndAlso oPrstm.IdLorrinix.Trim.ToUpper = "FSM" And iNodo.Attributes("ValorAPagar") IsNot Nothing AndAlso CDbl(iNodo.Attributes("ValorAPagar").Value) > 0 Then

                        If iNodo.Attributes("Retomado") IsNot Nothing AndAlso CBool(iNodo.Attributes("Retomado").Value) Then
                            dValor = CDbl(Math.Round(CDec(iNodo.Attributes("ValorAPagar").Value), 0))
                        Else
                            dValor = Math.Round(dInteres * (CDbl(iNodo.Attributes("Valor").Value) / 100), 0)
                        End If
                    Else
                        ' Excluded taxes are still recorded, with a value of 0, so each tax yields
                        ' exactly one detail line.
                        dValor = 0

                    End If
                End If

                ' The tax's Id is passed with the line. A tax without an Id attribute throws here,
                ' and the remaining taxes are skipped.
                Call oPrstm.oDetalle.addValor(sNombreDet, sTipo, dValor, "", dValor, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, iNodo.Attributes("Id").Value, "")

            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the same ordered charge list as barrerConceptosC but settles nothing: every charge
    ''' attribute goes to 0, OtrosConceptos and SAFavor become 0, and dValorPago is left unchanged.
    ''' </summary>
    Function barrerConceptosCS(bAplicaSF As Boolean, ByVal iCuotaPendiente As Integer, ByRef bPagaCuotaCompleta As Boolean, ByVal xNodeP As XmlNode, ByRef dValorPago As Decimal, ByRef xPagoContabilidad As XmlNode, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional ByVal bFirst As Boolean = False) As XmlDocument
        Dim xDQuery As New XmlDocument
        Dim xConceptosF As XmlDocument
        Dim xNodeNew As XPath.XPathExpression
        Dim xNodeNewIterator As XPath.XPathNodeIterator
        Dim oLorrinix As FRNLorrinix
        Dim xPNav As XPath.XPathNavigator
        Dim sConceptos As String
        Dim xNew As XmlAttribute
        Dim xObjNew As Object

        If bFirst Then
            oPrstm.oDetalle = New ADetalle
        End If

        Dim sConcepto As String
        Dim sKey As String

        Dim dPagadoC As Decimal = 0
        Dim dSC As Decimal = 0
        Dim dSaldoC As Decimal = 0

        Dim xPagoCNew As XmlDocument
        Dim XNCNew As XmlNode

        Dim xProductoP As XmlDocument
        Dim xProductoT As XmlDocument
        Dim xProductoN As XmlNode

        Dim sDQueryPGC As String

        xProductoP = New XmlDocument
        xProductoT = New XmlDocument
        xConceptosF = New XmlDocument

        oLorrinix = New FRNLorrinix(oPrstm.IdLorrinix)

        xConceptosF = oLorrinix.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)

        sConceptos = "<CONCEPTOS>"

        If oPrstm.XProductoO Is Nothing Then
            xProductoT = oLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)

        Else
            xProductoT = oPrstm.XProductoO
        End If
        xProductoN = xProductoT.SelectSingleNode("/RESPUESTA/row")
        xProductoP.LoadXml(xProductoN.Attributes.GetNamedItem("PagoCuota").InnerText)

        sDQueryPGC = ""

        xPNav = xProductoP.CreateNavigator()

        xNodeNew = xPNav.Compile("PGCUOTA/PCUOTA")

        xNodeNew.AddSort("@ORDEN", XmlSortOrder.Ascending, XmlCaseOrder.UpperFirst, String.Empty, XmlDataType.Number)

        xNodeNewIterator = xPNav.Select(xNodeNew)

        xNodeP.Attributes.GetNamedItem("OtrosConceptos").Value = 0
        For Each xObjNew In xNodeNewIterator
            xPagoCNew = New XmlDocument
            xPagoCNew.LoadXml("<RESPUESTA>" & xObjNew.OuterXML & "</RESPUESTA>")
            XNCNew = xPagoCNew.SelectSingleNode("RESPUESTA/PCUOTA")
            sConcepto = XNCNew.Attributes.GetNamedItem("NOMBRE").Value
            sKey = ""

            Select Case sConcepto.ToUpper.Trim
                Case "INTERESES", "INTERES"

                    ' Interes and Capital must exist on xNodeP, because they are set without a
                    ' presence check.
                    xNodeP.Attributes.GetNamedItem("Interes").Value = 0
                Case "CAPITAL"

                    sKey = "Capital"

                    xNodeP.Attributes.GetNamedItem("Capital").Value = 0
                Case Else

                    Dim sSConcepto As String = sConcepto.ToLower.Trim
                    Dim sCConcepto As Char = sSConcepto.First
                    sKey = sCConcepto.ToString.ToUpper & sSConcepto.Substring(1)

                    ' Other charges, including SANCIONES here, are zeroed only when the node has
                    ' the attribute, so a missing one is skipped instead of throwing.
                    If xNodeP.Attributes.GetNamedItem(sKey) IsNot Nothing Then
                        xNodeP.Attributes.GetNamedItem(sKey).Value = 0
                    End If


            End Select

        Next
        ' The same ownership rule applies: xNodeP must belong to xAmortizacionT, and an existing
        ' SAFavor is replaced by this zero.
        xNew = xAmortizacionT.CreateAttribute("SAFavor")
        xNew.Value = 0
        xNodeP.Attributes.Append(xNew)

    End Function
End Class
