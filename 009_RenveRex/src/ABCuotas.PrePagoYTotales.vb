' Posts a loan payment's credit-balance effects and then totals the resulting accounting entries.
' prePago reads the payment parameters and walks the product's PagoTotal concepts in ORDEN order.
' Where a certified balance is larger than what the fund has recorded as paid, it books the
' difference as saldo a favor through oPrstm and runs the loan engine. It then wraps the resulting
' headers in a DIARIO document. totalizarCuotas adds a TOTALES element to that document, with
' per-account, tax, own and sold totals. Both methods share instance state: oPrstm, its oDetalle,
' idEncabezado, sEncabezado, bPago and HMTipoCuota.
Imports System.Data.SqlClient
Imports ElraZo

Imports PrisaDex
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports Trace
Partial Public Class ABCuotas
    Implements MetodPago

    Public Function prePago(ByRef xParametros As Xml.XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, ByVal lIdiario As Long) As XmlDocument Implements MetodPago.prePago
        ' Every ATRIBUTO read below must exist in xParametros, since InnerText on a missing node
        ' throws and prePago has no Try block of its own.
        we7Trace.GetInstance.escribir(1, "Libranza " + CStr(oPrstm.Ctivo), "prePago Entro")

        Dim dFechaPago As DateTime = CDate(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)

        we7Trace.GetInstance.escribir(1, "Libranza " + CStr(oPrstm.Ctivo) + " Pago Fecha " + xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText, "Pago")
        ' Per-call state is reset here; bPago only becomes True again if a saldo a favor is
        ' actually generated below.
        Me.bPago = False
        Me.gdValorPago = -1
        idEncabezado = 0
        Me.bPrincipal = True
        Me.xAmortizacionT = Nothing


        Dim oRNegocio As FRNKatios = New FRNKatios(Me.oPrstm.IdKatios)
        Dim oXPathExpression As System.Xml.XPath.XPathExpression
        Dim sOrden As String
        Dim lKatios As Long
        Dim sCatalogo As String
        Dim bPostpago As Boolean
        Dim sCtivo As String
        Dim sDocumento As String = "5021"
        Dim NDOCACT As String
        Dim TDOCACT As String
        NDOCACT = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='NDOCACT']").InnerText
        TDOCACT = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCACT']").InnerText

        Dim oIterator As System.Xml.XPath.XPathNodeIterator


        Dim CIUEMPX As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IUEMP']").InnerText
        Dim TDOCIUEMPX As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='TDOCIUEMP']").InnerText
        Dim CORIGEN As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CORIGEN']").InnerText
        Dim URLSTOR As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='URLSTOR']").InnerText

        ' CBool accepts "True"/"False" or numeric text; any other value throws.
        Dim Postpago As Boolean = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText)
        Dim XDOCP As String
        Dim XDOCPAGO As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='XDOC']").InnerText

        Dim sReferencia As String = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        Dim dfechaInicial As DateTime = oPrstm.FechaInicial

        Dim oCtivo As New XmlDocument
        Dim oAmortizacion As ADetalle = New ADetalle
        Dim xPagare As String = ""    ' <- REquiere Pagare para el calculo de la Amortizacion
        Dim xLibranza As String = ""  ' <- Requierelibranza para calcular la Aportes y mora seguros
        Dim sActivo As String = ""

        Dim xDProductos As XmlDocument
        Dim xCuotas As XmlDocument
        Dim xTrxs As XmlDocument
        ' Product XML is fetched from the database only when oPrstm carries no preloaded copy;
        ' ProductoT below makes the same choice.
        Dim bFORMPAGO As Boolean = oPrstm.XProductoO Is Nothing



        If bFORMPAGO Then
            xDProductos = oRNegocio.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xDProductos = oPrstm.XProductoO
        End If

        xCuotas = New XmlDocument
        xTrxs = New XmlDocument

        ' The Pagos and Trxs attributes hold XML as text; LoadXml throws if the row or either
        ' attribute is absent.
        xCuotas.LoadXml(xDProductos.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Pagos").Value)
        xTrxs.LoadXml(xDProductos.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)


        ' Se necesita saber donde esta el que no se ha dado.
        Dim xConceptos As New XmlDocument
        ' A fresh ADetalle ensures that the addValor and addEValor calls below, and the later
        ' getXMLEncabezadoContabilidad, see only this payment's entries.
        oPrstm.oDetalle = New ADetalle
        Dim ipagado As Decimal = 0
        Dim scausado As Decimal = 0
        Dim TOTALXFONDO As Decimal = 0
        Dim ProductoT As New XmlDocument
        Dim DProductosThijo As New XmlDocument
        Dim bConceptosH As New XmlDocument
        Dim bSaldoFavor As Boolean = False

        Dim bConcepto As New XmlDocument
        ' CERTALDIA carries child markup whose root is PRSTMSSaldosCertificacion, with one
        ' attribute per concept name, as in the sample shown further down.
        bConcepto.LoadXml(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']").InnerXml)


        dValorPago = CDec(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText)


        'Concepto por Fondo - Prestamo
        bConceptosH = oRNegocio.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)

        ' sQuery collects one CONCEPTO element per concept that produced a credit balance; the
        ' same text is parsed into xConceptos and passed to procesar.
        Dim sQuery As String
        sQuery = "<CONCEPTOS>"
        ' Consulta de descripcion, trx, prestamo, servicio, caja

        'Sacar el Fondo asociado al Producto y Beuscar la CADEMpresa a la que Corresponde y la Cuenta para guiarnos
        'a los Parametros Contables 
        If oPrstm.XProductoO Is Nothing Then
            ProductoT = oRNegocio.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            ProductoT = oPrstm.XProductoO
        End If


        Dim fila As System.Xml.XmlNode = ProductoT.SelectSingleNode("/RESPUESTA/row")
        ' PagoTotal holds the list of PTOTAL concepts as XML text.
        DProductosThijo.LoadXml(fila.Attributes("PagoTotal").InnerText)

        Dim VALORFALTANTE As String = ""

        Dim oXPTotal As XPath.XPathNavigator = DProductosThijo.CreateNavigator()
        oXPathExpression = oXPTotal.Compile("PGTOTAL/PTOTAL")

        ' The sort treats ORDEN as a number, so "10" comes after "2" rather than before it.
        oXPathExpression.AddSort("@ORDEN", XPath.XmlSortOrder.Ascending, XPath.XmlCaseOrder.UpperFirst, String.Empty, XPath.XmlDataType.Number)
        oIterator = oXPTotal.Select(oXPathExpression)

        For Each node As Object In oIterator

            Dim pagoT As New XmlDocument
            ' Each navigator node is re-parsed inside RESPUESTA to get an XmlNode with attributes;
            ' node is late-bound as Object.
            pagoT.LoadXml("<RESPUESTA>" & node.OuterXML & "</RESPUESTA>")
            Dim nodoPTotal As System.Xml.XmlNode = pagoT.SelectSingleNode("RESPUESTA/PTOTAL")

            ' A PTOTAL lacking any of AUMENTASF, NOMBRE, ORDEN or SIGLA is skipped silently.
            If Not (nodoPTotal.Attributes("AUMENTASF") Is Nothing OrElse nodoPTotal.Attributes("NOMBRE") Is Nothing OrElse nodoPTotal.Attributes("ORDEN") Is Nothing OrElse nodoPTotal.Attributes("SIGLA") Is Nothing) Then
                If nodoPTotal.Attributes("AUMENTASF").Value = "1" Then
                    Dim NAUMENTASF As String = nodoPTotal.Attributes("NOMBRE").Value
                    Dim ORDRNAUMENTASF As String = nodoPTotal.Attributes("ORDEN").Value
                    Dim dValorSaldoAFavor As Decimal = 0
                    we7Trace.GetInstance.escribir(1, "Entro Credito " + CStr(oPrstm.Ctivo) + " Aumento SF Concepto " + NAUMENTASF + "", "prePago")
                    ' The concept's NOMBRE doubles as the attribute name looked up on the
                    ' certification element; a missing or zero attribute leaves the concept
                    ' untouched.
                    If bConcepto.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(NAUMENTASF) IsNot Nothing Then
                        If Math.Abs(CDec(bConcepto.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(NAUMENTASF).Value)) > 0 Then
                            we7Trace.GetInstance.escribir(1, "Credito " + CStr(oPrstm.Ctivo) + " Aumento SF Concepto " + NAUMENTASF + " Monto :" + bConcepto.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(NAUMENTASF).Value, "prePago")
                            ' The fund's own figures are matched on both NOMBRE and SIGLA; when
                            ' there is no match, paid, caused and total are all taken as zero.
                            Dim xConceptoFondo As System.Xml.XmlNode = bConceptosH.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" + nodoPTotal.Attributes("NOMBRE").Value + "' and @SIGLA='" + nodoPTotal.Attributes("SIGLA").Value + "']")
                            If Not xConceptoFondo Is Nothing Then
                                ipagado = CDec(xConceptoFondo.Attributes("PAGADO").Value)
                                scausado = CDec(xConceptoFondo.Attributes("SC").Value)
                                TOTALXFONDO = CDec(xConceptoFondo.Attributes("TOTAL").Value)
                            Else
                                ipagado = 0
                                scausado = 0
                                TOTALXFONDO = 0
                            End If
                            ' Only the absolute certified value is compared, so sign is ignored.
                            ' Example: certified -1000 and paid 400 gives a credit balance of 600;
                            ' paid 1200 gives none.
                            If ipagado < Math.Abs(CDec(bConcepto.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(NAUMENTASF).Value)) Then
                                dValorSaldoAFavor = Math.Abs(CDec(bConcepto.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(NAUMENTASF).Value)) - ipagado
                            End If
                            'Si se pagan mas de lo normal hay Saldo a Favor


                            If dValorSaldoAFavor > 0 Then
                                bSaldoFavor = True
                                'Generar el saldo a favor 

                                oPrstm.PRSTMSSALDOS.SaldoAFavor += dValorSaldoAFavor

                                ' The credit balance is raised on the loan's running SaldoAFavor
                                ' first, and then booked as an "SF" receivable or payable against
                                ' the current diary and header.
                                oPrstm.GenCXPCXC(oPrstm.getFlagsCXPCXC("SF", dValorSaldoAFavor, lIdiario, idEncabezado, sReferencia, oPrstm.PRSTMSSALDOS.Cpagadas, True, True, True, False), _
                                                  oCmdEjecutar, lError, Me.oPrstm.oDetalle, False, False)

                                ' After this line ipagado equals the certified amount. addValor
                                ' gets the earlier paid value by subtracting back: with paid 400
                                ' and balance 600 it receives amount 600, previous 400.
                                ipagado = ipagado + dValorSaldoAFavor

                                oPrstm.oDetalle.addValor(nodoPTotal.Attributes("SIGLA").Value + "PAGADO", "DB", dValorSaldoAFavor, ipagado - dValorSaldoAFavor, _
                                                         dValorSaldoAFavor, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")


                                ' The emitted PAGADO is the updated value, while SC and TOTAL are
                                ' the fund's figures unchanged.
                                sQuery = sQuery + "<CONCEPTO NOMBRE=" + Chr(34) + nodoPTotal.Attributes("NOMBRE").Value + _
                                Chr(34) + " SIGLA=" + Chr(34) + nodoPTotal.Attributes("SIGLA").Value + Chr(34) + " SC=" + Chr(34) + CStr(scausado) + Chr(34) + _
                                " PAGADO=" + Chr(34) + CStr(ipagado) + Chr(34) + " TOTAL=" + Chr(34) + CStr(TOTALXFONDO) + Chr(34) + _
                                "  />"
                            End If
                        End If
                    End If
                    we7Trace.GetInstance.escribir(1, "Salio Credito " + CStr(oPrstm.Ctivo) + " Aumento SF Concepto " + NAUMENTASF + "", "prePago")
                End If

            End If

        Next

        sQuery = sQuery + "</CONCEPTOS>"
        Try
            ' If sQuery fails to parse, xConceptos stays empty and processing continues.
            xConceptos.LoadXml(sQuery)
        Catch ex As Exception
            'Ya sabemos

        End Try

        'Se asume que el SaldoAFavor es programado y no aplicado sobre las cuentas
        'por cobrar o cobradas por que esta solo debe activarse cuando el credito se queda liquidado por pago
        '<PRSTMSSaldosCertificacion IPAGOSCXC='0' ICXCS='1465640.01' ISaldoAFavor='26654.64'/>

        Dim IdiarioSaldoFavorProducto As Long = lIdiario
        ' AtributosDiario is only filled in the credit-balance branch; elsewhere it stays Nothing,
        ' which string concatenation treats as empty.
        Dim AtributosDiario As String

        'Hay Pagos especiales que permiten que se unifiquen todos los pagos, Si eso ocurriera 
        'TODOS los desmebolsos y pagos quedarian al 
        If bSaldoFavor = True Then


            'Hacer el pago de ese Concepto por el motor de Prestamos
            'Buscar el Concepto en el Motor ENGINEPRESTAMOS de NEGOCIO


            'Hacer vaal Concepto por un nodo de Pago
            'MANDAR A PROCESAR

            Dim fe As String = oRNegocio.get_CtivoFondo(sDocumento, oCmdEjecutar, lError)

            ' The fund consecutive is expected as two numeric parts joined by "-"; the first goes
            ' to ndoc_Lib and the second to tdoc_lib, and text without "-" makes the index throw.
            Dim ndoc_Lib As Long = fe.Split("-")(0)
            Dim tdoc_lib As Long = fe.Split("-")(1)

            bPago = True
            ' idEncabezado was reset to 0 at entry, so this single header is number 1.
            idEncabezado = idEncabezado + 1
            ' The header carries the full payment value dValorPago, not just the credit balance
            ' amount.
            oPrstm.oDetalle.addEValor(CStr(idEncabezado), sDocumento, CStr(dValorPago), 0, oPrstm.PRSTMSSALDOS.Cpagadas, sReferencia, _
                                      CStr(IdiarioSaldoFavorProducto), oPrstm.IdPrestamo, CStr(tdoc_lib), CStr(ndoc_Lib))

            ' The CONCEPTOS text built above goes to the loan engine under the same document type
            ' and diary.
            oPrstm.procesar(sDocumento, CStr(IdiarioSaldoFavorProducto), oCmdEjecutar, lError, True, True, sQuery, "", Nothing, False)

            ' sEncabezado is appended to, not reset, in this method, so anything it already holds
            ' also ends up inside TIPOTRX.
            sEncabezado = sEncabezado + oPrstm.oDetalle.getXMLEncabezadoContabilidad.DocumentElement.InnerXml

            ' The stored diary's attributes are copied onto the new DIARIO element so its totals
            ' travel with the original diary data.
            Dim xDetalleDiario As XmlDocument = oRNegocio.get_DetalleDiario(lIdiario, oCmdEjecutar)

            If Not xDetalleDiario Is Nothing Then

                If Not xDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes Is Nothing Then

                    For Each ATRIBUTOLOOP As XmlAttribute In xDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                        ' IDDIARIO is skipped because it is written explicitly on the new DIARIO
                        ' element. The name comparison ignores case and surrounding spaces.
                        ' Ampersands, angle brackets and apostrophes are escaped so the copied
                        ' values stay legal inside the single-quoted attributes.
                        If ATRIBUTOLOOP.Name.ToUpper().Trim <> "IDDIARIO" Then AtributosDiario = AtributosDiario & " " & ATRIBUTOLOOP.Name & "='" & ATRIBUTOLOOP.Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;") & "'"
                    Next
                End If
            End If

            ' The new DIARIO keeps lIdiario as IDDIARIO and nests the engine headers under TIPOTRX
            ' MOTOR='PRESTAMOS', which is the path totalizarCuotas reads.
            sActivo = "<DIARIO IDDIARIO=" + Chr(34) + CStr(lIdiario) + Chr(34) + AtributosDiario + ">" + _
                            "<TIPOTRX MOTOR=" + Chr(39) + "PRESTAMOS" + Chr(39) + ">" + sEncabezado + "</TIPOTRX>" + _
                         "</DIARIO>"


            oCtivo.LoadXml(sActivo)
        Else
            'Yasi NO existiolo de saldo A favor, el saldoafavor es del motor de Negocio

            sActivo = "<DIARIO IDDIARIO=" + Chr(34) + CStr(lIdiario) + Chr(34) + _
                        AtributosDiario + _
                        ">" + _
                        "<TIPOTRX MOTOR=" + Chr(39) + "PRESTAMOS" + Chr(39) + ">" + _
                        "</TIPOTRX>" + _
                         "</DIARIO>"

            ' With no credit balance the TIPOTRX is empty, so totalizarCuotas finds no ENCABEZADO
            ' and TOTALES ends up holding only the funder node, if any.
            oCtivo.LoadXml(sActivo)

        End If

        ' The caller receives the diary document with a TOTALES child appended, or the document
        ' unchanged if totalling fails.
        Return totalizarCuotas(oCtivo, oRNegocio)

    End Function

    ''' <summary>
    ''' Sums every DETALLE of every ENCABEZADO three ways: by account, with debit, credit and signed
    ''' value; as taxes per base account; and, through totalizarxTipoCuota, split into own
    ''' (principal) or sold instalments. It appends the result as TOTALES under the DIARIO root.
    ''' </summary>
    Public Function totalizarCuotas(ByVal xContabilidad As XmlDocument, ByVal oRNegocio As FRNKatios) As XmlDocument

        Try

            Dim dValor As Double = 0
            Dim htTotal As New Dictionary(Of String, Double)
            Dim htTotalCausado As New Dictionary(Of String, Double)
            Dim htTotalVendidoSC As New Dictionary(Of String, Double)
            Dim htTotalPagado As New Dictionary(Of String, Double)
            Dim htTotalVendido As New Dictionary(Of String, Double)
            Dim htTotalPrincipalSC As New Dictionary(Of String, Double)
            Dim htTotalPrincipalPagado As New Dictionary(Of String, Double)
            Dim htTotalPrincipal As New Dictionary(Of String, Double)
            Dim htTotalVendidoPagado As New Dictionary(Of String, Double)
            Dim dTotalImpuesto As Double = 0
            Dim htTotalImpuesto As New Dictionary(Of String, Double)
            Dim iCuotaActual As Integer = 0
            ' The header count lets the loop flag the last receipt, which is passed to
            ' totalizarxTipoCuota.
            Dim iNumCuotasPago As Integer = xContabilidad.SelectNodes("/DIARIO/TIPOTRX/ENCABEZADO").Count
            Dim bUltimoRecibo As Boolean = False
            Dim fila As XmlNode
            Dim EstadoFila As String = ""
            Dim sDetalle As String = "<TOTALES>"
            Dim xTotales As XmlDocument = New XmlDocument
            Dim xKvp As KeyValuePair(Of String, Double)

            For Each fila In xContabilidad.SelectNodes("/DIARIO/TIPOTRX/ENCABEZADO")
                iCuotaActual = iCuotaActual + 1
                If iCuotaActual = iNumCuotasPago Then bUltimoRecibo = True
                EstadoFila = ""

                ' HMTipoCuota maps an instalment number to "P" (own) or "V" (sold); unmapped
                ' instalments fall back to the funder check below.
                If HMTipoCuota.ContainsKey(CInt(fila.Attributes("CUOTA").Value)) Then
                    EstadoFila = HMTipoCuota.Item(CInt(fila.Attributes("CUOTA").Value))
                End If


                If EstadoFila = "P" Then
                    totalizarxTipoCuota(fila, htTotalPrincipal, htTotalPrincipalSC, htTotalPrincipalPagado, bUltimoRecibo)
                ElseIf EstadoFila = "V" Then
                    totalizarxTipoCuota(fila, htTotalVendido, htTotalVendidoSC, htTotalVendidoPagado, bUltimoRecibo)

                Else
                    ' An unmapped instalment counts as sold only when both funder document fields
                    ' are non-empty; otherwise it counts as own.
                    If oPrstm.NDocFondeador <> "" And oPrstm.TDocFondeador <> "" Then
                        totalizarxTipoCuota(fila, htTotalVendido, htTotalVendidoSC, htTotalVendidoPagado, bUltimoRecibo)

                    Else
                        totalizarxTipoCuota(fila, htTotalPrincipal, htTotalPrincipalSC, htTotalPrincipalPagado, bUltimoRecibo)

                    End If

                End If


                'Traer todos los intereses que se han provisionado /Deben semdar en DB o provision
                'Pero si el Saldo de la Cuota es CERO siempr edar los intereses provisionados

                'Traer todos los capitales que se sumeron en la C..otas normal y vendido
                'Traer todos los VendidoIAT neutros

                'Traer todos los IAT que se suman al capital en el vendido
                For Each DetalleCta As XmlNode In fila.SelectNodes("DETALLE")

                    ' Tax lines are keyed by account name with "SCA" and "PAGADO" removed.
                    ' "IVASCA" and "IVAPAGADO" therefore share the key "IVA", and a repeat of the
                    ' same value is counted once. A credit-only SALDOAFAVOR tax line is skipped
                    ' entirely.
                    If Not DetalleCta.Attributes("IMPUESTO") Is Nothing AndAlso CDbl(DetalleCta.Attributes("IMPUESTO").Value) > 0 Then
                        If DetalleCta.Attributes("NombreCuenta").Value.Trim.ToUpper() = "SALDOAFAVOR" AndAlso CDbl(DetalleCta.Attributes("Credito").Value) > 0 AndAlso CDbl(DetalleCta.Attributes("Debito").Value) = 0 Then
                            'Aumenta la Sodifera
                            Continue For
                        End If
                        'Solo se Pone el Impuesto sobre el Vendido
                        'Buscar el Nombre de la Cuenta del Activo
                        If Not htTotalImpuesto.Keys.Contains(DetalleCta.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) OrElse (htTotalImpuesto(DetalleCta.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) <> CDbl(DetalleCta.Attributes("Valor").Value) AndAlso CDbl(DetalleCta.Attributes("Valor").Value) > 0) Then

                            ' This point is reached for a new key, or for a positive value that
                            ' differs from the stored one. Example: 50, then 50, then 60 for the
                            ' same key adds 50 + 60 = 110. htTotalImpuesto is never cleared
                            ' between headers, so this holds across instalments.
                            If htTotalImpuesto.Keys.Contains(DetalleCta.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) Then
                                htTotalImpuesto(DetalleCta.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) = CDbl(DetalleCta.Attributes("Valor").Value)
                            Else
                                htTotalImpuesto.Add(DetalleCta.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", ""), CDbl(DetalleCta.Attributes("Valor").Value))
                            End If

                            dTotalImpuesto = dTotalImpuesto + CDbl(DetalleCta.Attributes("Valor").Value)

                        End If

                    Else
                        ' Non-tax lines add Debito to the caused total and Credito to the paid
                        ' total for their account.
                        If Not htTotalCausado.ContainsKey(DetalleCta.Attributes("NombreCuenta").Value) Then
                            htTotalCausado.Add(DetalleCta.Attributes("NombreCuenta").Value, CDbl(DetalleCta.Attributes("Debito").Value))
                        Else
                            htTotalCausado(DetalleCta.Attributes("NombreCuenta").Value) = htTotalCausado(DetalleCta.Attributes("NombreCuenta").Value) + CDbl(DetalleCta.Attributes("Debito").Value)
                        End If


                        If Not htTotalPagado.ContainsKey(DetalleCta.Attributes("NombreCuenta").Value) Then
                            htTotalPagado.Add(DetalleCta.Attributes("NombreCuenta").Value, CDbl(DetalleCta.Attributes("Credito").Value))
                        Else
                            htTotalPagado(DetalleCta.Attributes("NombreCuenta").Value) = htTotalPagado(DetalleCta.Attributes("NombreCuenta").Value) + CDbl(DetalleCta.Attributes("Credito").Value)
                        End If


                        ' Valor enters the net total negated when the line has any credit.
                        ' Example: Valor 100 with Credito 100, then Valor 80 with only a debit,
                        ' nets to -20.
                        If Not htTotal.ContainsKey(DetalleCta.Attributes("NombreCuenta").Value) Then
                            If CDbl(DetalleCta.Attributes("Credito").Value) > 0 Then
                                dValor = CDbl(DetalleCta.Attributes("Valor").Value) * -1
                            Else
                                dValor = CDbl(DetalleCta.Attributes("Valor").Value)
                            End If
                            htTotal.Add(DetalleCta.Attributes("NombreCuenta").Value, dValor)
                        Else
                            If CDbl(DetalleCta.Attributes("Credito").Value) > 0 Then
                                dValor = CDbl(DetalleCta.Attributes("Valor").Value) * -1
                            Else
                                dValor = CDbl(DetalleCta.Attributes("Valor").Value)
                            End If
                            htTotal(DetalleCta.Attributes("NombreCuenta").Value) = htTotal(DetalleCta.Attributes("NombreCuenta").Value) + dValor
                        End If

                    End If

                Next

                ' The first header creates IMPUESTOS in all three dictionaries with zero DB and
                ' CR, so the TOTAL loop below can look it up; later headers only add to its value.
                If Not htTotal.ContainsKey("IMPUESTOS") Then
                    htTotal.Add("IMPUESTOS", dTotalImpuesto)
                    htTotalPagado.Add("IMPUESTOS", 0)
                    htTotalCausado.Add("IMPUESTOS", 0)
                Else
                    htTotal("IMPUESTOS") = htTotal("IMPUESTOS") + dTotalImpuesto
                End If
                ' The tax sum is per header and is folded into IMPUESTOS before the next header
                ' starts.
                dTotalImpuesto = 0


            Next

            ' Item lookups cannot miss here, because every key added to htTotal is also added to
            ' htTotalCausado and htTotalPagado.
            For Each xKvp In htTotal
                sDetalle = sDetalle + "<TOTAL  NOMBRECUENTA='" & xKvp.Key & "' VALOR='" & xKvp.Value & "' DB='" & htTotalCausado.Item(xKvp.Key) & "' CR='" & htTotalPagado.Item(xKvp.Key) & "'  />"

            Next
            ' TOTALPROPIO and TOTALVENDIDO rely on totalizarxTipoCuota keeping the same keys in
            ' each dictionary of its trio.
            For Each xKvp In htTotalPrincipal
                sDetalle = sDetalle + "<TOTALPROPIO  NOMBRECUENTA='" & xKvp.Key & "' VALOR='" & xKvp.Value & "' DB='" & htTotalPrincipalSC.Item(xKvp.Key) & "' CR='" & htTotalPrincipalPagado.Item(xKvp.Key) & "'  />"

            Next

            For Each xKvp In htTotalVendido
                sDetalle = sDetalle + "<TOTALVENDIDO  NOMBRECUENTA='" & xKvp.Key & "' VALOR='" & xKvp.Value & "' DB='" & htTotalVendidoSC.Item(xKvp.Key) & "' CR='" & htTotalVendidoPagado.Item(xKvp.Key) & "'  />"

            Next
            ' si existe el codigo del fondeador
            sDetalle = sDetalle & getNodoFondeador(oRNegocio)
            sDetalle = sDetalle + "</TOTALES>"
            xTotales.LoadXml(sDetalle)
            ' The import is the only change made to xContabilidad, so an exception anywhere
            ' earlier leaves the document exactly as it arrived.
            xContabilidad.DocumentElement.AppendChild(xContabilidad.ImportNode(xTotales.DocumentElement, True))
            totalizarCuotas = xContabilidad
        Catch ex As Exception
            ' Any failure, such as a missing DETALLE attribute or a non-numeric value, returns the
            ' diary without TOTALES and raises no error to the caller.
            totalizarCuotas = xContabilidad
        End Try
        Return totalizarCuotas
    End Function

End Class
