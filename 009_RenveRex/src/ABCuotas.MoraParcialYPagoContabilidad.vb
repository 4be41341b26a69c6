' Settles a loan's overdue (mora) amounts within a partial payment and builds the XML structures
' used to record a payment for accounting. metodologiaMoraParcial takes the payment, by reference,
' from node xNodeP. It covers the general mora plus the IMTOTAL balance first, then each flagged
' mora concept. Each step records debit and credit lines through oPrstm.oDetalle and writes what
' is still owed back into xConceptos through modificarConceptos. The builder functions read the
' product's PagoCuota definition and create zeroed attributes for each concept, including the
' ValorMoraC and ValorMora plus SIGLA names that metodologiaMoraParcial later reads from xNodeP.
' All methods share the loan object oPrstm, so they change its balances in call order.
Imports System.Data.SqlClient
Imports PrisaDex
Imports System.Xml
Imports System.Math
Imports Trace
Imports System.Web
Imports WE7EncCLV
Imports ElraZo
Partial Public Class ABCuotas
    Implements MetodPago
#Region "Metodologia de mora"
    ''' <summary>
    ''' Applies dValorPago against overdue amounts and, through the reference parameter, hands back
    ''' what is left of the payment. xNodeP must carry ValorMoraC and DiasMoraC as decimal text, or
    ''' the conversions throw. Execution reaches the Return only as True; failures surface as
    ''' exceptions, not as False.
    ''' </summary>
    Function metodologiaMoraParcial(ByVal xNodeP As XmlNode, ByVal xDefinicion As XmlDocument, ByVal bAplicaSF As Boolean, ByVal lIdDiario As Long, ByVal xParametros As XmlDocument, ByVal xFlags As XmlDocument, ByVal bAplicaExcedente As Boolean, ByVal bPagaCuotaCompleta As Boolean, ByVal oCmdEjecutar As SqlCommand, ByRef dValorPago As Decimal, ByVal xConceptos As XmlDocument) As Boolean
        Dim bRet As Boolean = False
        Dim iTotal, iTotalB, iTotalM, iTotalRef, iTotal2, iTotalRef2 As Double
        Dim xNodeInt As XmlNode
        Dim sIdSFavor As Long = 0
        Dim sNomConcepto As String = String.Empty
        iTotalB = 0
        iTotalRef2 = 0
        iTotal = 0
        ' iTotalM starts from the general mora and then gathers the per-concept mora values found
        ' by the loop below.
        iTotalM = Convert.ToDouble(CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal))
        ' A concept is counted only when it has REGLA, its ACTIVO text converts to True, REGLA is
        ' MORA, xFlags has a FLAG with the same NOMBRE whose MORA converts to True, and xNodeP has
        ' a matching ValorMora attribute. A missing ACTIVO attribute throws here, and a NOMBRE
        ' containing an apostrophe breaks the XPath literal.
        For Each xNode As XmlNode In xDefinicion.SelectNodes("PGCUOTA/PCUOTA")
            'Se calcula el valor total de la mora
            If Not xNode.Attributes("REGLA") Is Nothing AndAlso xNode.Attributes("ACTIVO").Value Then
                If xNode.Attributes("REGLA").Value.Trim = "MORA" And xNode.Attributes("ACTIVO").Value Then
                    If Not xFlags Is Nothing Then
                        If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']") Is Nothing Then
                            If CType(xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']").Attributes("MORA").Value, Boolean) Then
                                If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value) Is Nothing Then
                                    iTotalM = iTotalM + CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal)
                                End If
                            End If
                        End If

                    End If

                End If
            End If
        Next
        ' The amount due in this first step is the general mora plus the IMTOTAL balance already
        ' owed, for example 50 + 30 = 80.
        iTotal2 = CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) + oPrstm.PRSTMSSALDOS.IMTOTAL
        'Se carga el total de la mora en el detalle de actualización
        oPrstm.oDetalle.addValor("IMTOTAL", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, "", CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
        ' Days overdue are recorded as an ACTUALIZACION entry, not as a debit or credit.
        oPrstm.oDetalle.addValor("DIASMORA", "ACTUALIZACION", CType(xNodeP.Attributes.GetNamedItem("DiasMoraC").Value, Decimal).ToString, "", CType(xNodeP.Attributes.GetNamedItem("DiasMoraC").Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
        ' The capital concept node may be absent, in which case modificarConceptos appends a new
        ' one instead of updating it.
        Dim xNodeIN As XmlNode = xConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CAPITAL' and @SIGLA='K']")
        Dim iSaldoPago As Decimal
        ' Full cover case: with iTotal2 = 80, a payment of 100 and a rounded mora tax of 8, the
        ' payment left for later steps is 100 - 80 - 8 = 12.
        If CType(dValorPago, Double) - iTotal2 >= 0 Then
            ' The mora tax is rounded to whole units before it is subtracted from the payment.
            iSaldoPago = System.Math.Round(getValorImpuestoxConcepto("MORA", xNodeP), 0)
            dValorPago = CType(CType(dValorPago, Double) - iTotal2 - iSaldoPago, Decimal)
            ' The same tax value is recorded twice, credited against SaldoAFavor and debited
            ' against IMTOTAL, while the mora itself is credited in full on IMTOTAL.
            Me.adicionarValorDetalleImpuesto("MORA", xNodeP, "SaldoAFavor", "CR")
            AdicionarDetalle("IMTOTAL", iTotal2, "CR")
            Me.adicionarValorDetalleImpuesto("MORA", xNodeP, "IMTOTAL", "DB")
            ' A TOTAL of zero marks the capital concept as fully paid in xConceptos.
            modificarConceptos(xConceptos, 0, xNodeIN, "CAPITAL", "K")
            'Se actualiza el capital en pago de acuerdo al valor de la mora
            oPrstm.PRSTMSSALDOS.IMTOTAL = 0
        Else
            iSaldoPago = System.Math.Round(getValorImpuestoxConcepto("MORA", xNodeP), 0)
            AdicionarDetalle("IMTOTAL", dValorPago, "CR")
            ' Partial case: with iTotal2 = 80 and a payment of 60, 60 is credited, 20 stays as the
            ' capital concept TOTAL and as IMTOTAL, and the payment is used up.
            modificarConceptos(xConceptos, (iTotal2 - dValorPago), xNodeIN, "CAPITAL", "K")
            oPrstm.PRSTMSSALDOS.IMTOTAL = iTotal2 - dValorPago
            dValorPago = 0
        End If

        ' When a credit balance applies, at most iTotal2 of it is returned through
        ' ReintegrarCXPCXC; a smaller SaldoAFavor is used whole. xParametros must contain ATRIBUTO
        ' with ID REF, or the lookup fails on Nothing.
        If bAplicaSF Then
            If oPrstm.PRSTMSSALDOS.SaldoAFavor >= iTotal2 Then
                oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", iTotal2, lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, sIdSFavor, oPrstm.oDetalle, False, False)
            Else
                oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, sIdSFavor, oPrstm.oDetalle, False, False)
            End If

        End If

        ' With an excess to apply, the general mora is added to both SaldoDesembolsado and
        ' SaldoCapital when SaldoDesembolsado already reaches ValorMoraC.
        If bAplicaExcedente Then
            'Verificamos si el valor aplicado por el cliente permite cubrir la cuota 
            If oPrstm.SaldoDesembolsado >= CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) Then
                oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, oPrstm.PRSTMSSALDOS.SaldoAFavor, CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                oPrstm.SaldoDesembolsado += CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)

                oPrstm.oDetalle.addValor("SaldoCapital", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, oPrstm.PRSTMSSALDOS.SaldoAFavor, CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                oPrstm.PRSTMSSALDOS.SaldoCapital = oPrstm.PRSTMSSALDOS.SaldoCapital + CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal)
            Else
                'CASO CUANDO EL EXCEDENTE APLICADO POR EL CLIENTE SUPERA EL VALOR DE LA CUOTA
                'SE GENERA UN SALDO A FAVOR POR EL VALOR SOBRANTE
                oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", (CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) - oPrstm.SaldoDesembolsado).ToString, oPrstm.PRSTMSSALDOS.SaldoAFavor, CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                oPrstm.SaldoDesembolsado += CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) - oPrstm.SaldoDesembolsado

                oPrstm.oDetalle.addValor("SaldoCapital", "DB", (CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) - oPrstm.SaldoDesembolsado).ToString, oPrstm.PRSTMSSALDOS.SaldoAFavor, CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                oPrstm.PRSTMSSALDOS.SaldoCapital = oPrstm.PRSTMSSALDOS.SaldoCapital + (CType(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value, Decimal) - oPrstm.SaldoDesembolsado)
            End If

        End If
        ' Second pass over the same concepts with the same filter, now paying each flagged mora
        ' concept in definition order from whatever payment is left.
        For Each xNode As XmlNode In xDefinicion.SelectNodes("PGCUOTA/PCUOTA")
            'Se calcula el valor total de la mora
            If Not xNode.Attributes("REGLA") Is Nothing AndAlso xNode.Attributes("ACTIVO").Value Then
                If xNode.Attributes("REGLA").Value.Trim = "MORA" And xNode.Attributes("ACTIVO").Value Then
                    If Not xFlags Is Nothing Then
                        If Not xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']") Is Nothing Then
                            If CType(xFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']").Attributes("MORA").Value, Boolean) Then
                                If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value) Is Nothing Then
                                    ' Reset per concept so an amount from an earlier concept is
                                    ' not carried over when xConceptos has no node for this one.
                                    iTotalRef2 = 0
                                    sNomConcepto = "I" & xNode.Attributes("SIGLA").Value & "TOTAL"
                                    ' The concept is matched by both NOMBRE and SIGLA; its TOTAL,
                                    ' the amount still owed from before, is added to this
                                    ' instalment's mora.
                                    xNodeInt = xConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "' and @SIGLA='" & xNode.Attributes("SIGLA").Value & "']")
                                    If Not xNodeInt Is Nothing Then
                                        iTotalRef2 = CType(xNodeInt.Attributes("TOTAL").Value, Double)
                                    End If
                                    ' Example: a previous TOTAL of 40 plus ValorMora of 10 gives
                                    ' iTotalRef2 = 50 to be settled.
                                    iTotalRef2 += CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal)
                                    oPrstm.oDetalle.addValor("I" & xNode.Attributes("SIGLA").Value & "TOTAL", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal).ToString, "", CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                    If CType(dValorPago, Double) - iTotalRef2 >= 0 Then
                                        AdicionarDetalle(sNomConcepto, iTotalRef2, "CR")
                                        'Se modifica la variable xConceptos para que quede reflejado el pago
                                        modificarConceptos(xConceptos, 0, xNodeInt, xNode.Attributes("NOMBRE").Value, xNode.Attributes("SIGLA").Value)
                                        dValorPago = CType(CType(dValorPago, Double) - iTotalRef2, Decimal)
                                    Else
                                        AdicionarDetalle(sNomConcepto, dValorPago, "CR")
                                        modificarConceptos(xConceptos, (iTotalRef2 - dValorPago), xNodeInt, xNode.Attributes("NOMBRE").Value, xNode.Attributes("SIGLA").Value)
                                        dValorPago = 0
                                    End If
                                    ' Each concept draws on the credit balance separately, capped
                                    ' at its own iTotalRef2, so several concepts can each
                                    ' reintegrate from SaldoAFavor.
                                    If bAplicaSF Then
                                        If oPrstm.PRSTMSSALDOS.SaldoAFavor >= iTotalRef2 Then
                                            oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", iTotalRef2, lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, sIdSFavor, oPrstm.oDetalle, False, False)
                                        Else
                                            oPrstm.ReintegrarCXPCXC(oPrstm.getFlagsCXPCXC("SF", oPrstm.PRSTMSSALDOS.SaldoAFavor, lIdDiario, idEncabezado, xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText.Trim.ToUpper, oPrstm.PRSTMSSALDOS.Cpagadas, True, False, False, True), oCmdEjecutar, sIdSFavor, oPrstm.oDetalle, False, False)
                                        End If
                                    End If
                                    ' Unlike the general mora step, when SaldoDesembolsado does
                                    ' not reach the concept's mora it is set to zero instead of
                                    ' being raised to the mora value.
                                    If bAplicaExcedente Then
                                        'Verificamos si el valor aplicado por el cliente permite cubrir la cuota 
                                        If oPrstm.SaldoDesembolsado >= CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal) Then
                                            oPrstm.oDetalle.addValor("SaldoDesembolsado", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "", "", "0", "")
                                            oPrstm.SaldoDesembolsado += CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal)

                                            oPrstm.oDetalle.addValor("SaldoCapital", "DB", CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "", "", "0", "")
                                            oPrstm.PRSTMSSALDOS.SaldoCapital = oPrstm.PRSTMSSALDOS.SaldoCapital + CType(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value, Decimal)
                                        Else
                                            oPrstm.SaldoDesembolsado = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            End If
        Next

        ' The loop has no early exit, so every flagged concept is processed even after dValorPago
        ' reaches zero; later concepts then record a zero credit and keep their full amount as
        ' TOTAL.
        bRet = True
        Return bRet
    End Function
    ''' <summary>
    ''' Sets the outstanding TOTAL of a concept in xConceptos. An existing node keeps its PAGADO and
    ''' SC, converted to Decimal and written back, so both attributes must exist and hold numbers.
    ''' Without a node, a new element is appended with PAGADO and SC at zero.
    ''' </summary>
    Sub modificarConceptos(ByRef xConceptos As XmlDocument, ByVal TOTAL As Double, ByVal xNConcepto As XmlNode, ByVal sNombre As String, ByVal sSigla As String)
        Dim bCreado As Boolean
        Dim PAGADO As Decimal = 0
        Dim SC As Decimal = 0
        bCreado = True
        If Not xNConcepto Is Nothing Then
            PAGADO = CType(xNConcepto.Attributes("PAGADO").Value, Decimal)
            SC = CType(xNConcepto.Attributes("SC").Value, Decimal)
            bCreado = False
        End If
        If bCreado Then
            Dim sStrXml As String
            Dim xDocTemp As New XmlDocument
            ' The values are joined into the markup as text, so TOTAL uses the current culture's
            ' number format, and a quote in sNombre or sSigla would make LoadXml fail.
            sStrXml = "<CONCEPTO NOMBRE=""" & sNombre & """ SIGLA=""" & sSigla & """ SC=""" & SC & """ PAGADO=""" & PAGADO & """ TOTAL=""" & TOTAL & """  />"
            xDocTemp.LoadXml(sStrXml)
            ' ImportNode is needed because the element was built in a temporary document and
            ' cannot be appended to xConceptos directly.
            xConceptos.DocumentElement.AppendChild(xConceptos.ImportNode(xDocTemp.DocumentElement, True))
        Else
            xNConcepto.Attributes("PAGADO").Value = PAGADO
            xNConcepto.Attributes("SC").Value = SC
            xNConcepto.Attributes("TOTAL").Value = TOTAL
        End If
    End Sub

    ''' <summary>
    ''' Adds one detail line for the loan, converting dValor to Decimal and passing the same text in
    ''' both value positions of addValor.
    ''' </summary>
    Public Sub AdicionarDetalle(ByVal sNombreConcepto As String, ByVal dValor As Double, ByVal sAccion As String)
        oPrstm.oDetalle.addValor(sNombreConcepto, sAccion, CType(dValor, Decimal).ToString, "", CType(dValor, Decimal).ToString, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
    End Sub
#End Region
    ''' <summary>
    ''' Builds, without attaching it to the document, an Ingreso element whose attributes all start
    ''' at zero, except Memo (empty), CapitalFondo (sCapFondo) and OperacionC (PAGOCUOTA). Concept
    ''' attribute names come from the product definition.
    ''' </summary>
    Private Function crearNodoPagoContabilidadV1(ByVal xDocContabilidad As XmlDocument, ByVal sCapFondo As String) As XmlNode
        Dim xNode As XmlNode
        Dim xNPAgo As XmlNode = xDocContabilidad.CreateElement("Ingreso")
        Dim xDPagXFondo As New XmlDocument
        Dim xProductoO As New XmlDocument
        Dim oTotalesC As New Dictionary(Of String, Decimal)
        Dim oTotalesCC As New Dictionary(Of String, Decimal)
        Dim xNDatos As XmlNode
        Dim sIdExt As String
        Dim sCodigoPOS As String
        Dim sIdProveedor As String
        Dim sNomProveedor As String
        Dim sTel As String
        Dim sDir As String
        Dim sNFiscal As String
        ' The product definition cached on the loan is used when present; otherwise it is fetched
        ' for oPrstm.Producto through FRNKatios.
        If oPrstm.XProductoO Is Nothing Then
            Dim oFrnK As New FRNKatios(oPrstm.IdKatios)
            xProductoO = oFrnK.empresa_DProductosxFondo(oPrstm.Producto)
        Else
            xProductoO = oPrstm.XProductoO
        End If

        xNDatos = xProductoO.SelectSingleNode("/RESPUESTA/row")
        ' The PagoCuota attribute of the first RESPUESTA row holds the concept definition as XML
        ' text, which is parsed into its own document.
        xDPagXFondo.LoadXml(xNDatos.Attributes("PagoCuota").InnerText)
        Dim sStrConceptos As String = ""
        For Each xNConcepto As XmlNode In xDPagXFondo.SelectNodes("PGCUOTA/PCUOTA")
            Dim sConAbrev As String = xNConcepto.Attributes("NOMBRE").Value.ToLower.Trim
            ' Attribute names are built from NOMBRE in lower case with the first letter raised, so
            ' INTERES becomes Interes; an empty NOMBRE throws because First has no character to
            ' return.
            sConAbrev = sConAbrev.First.ToString.ToUpper & sConAbrev.Substring(1)
            ' Sanciones is the only concept renamed, to TotalSanciones.
            If sConAbrev.ToUpper.Trim = "SANCIONES" Then
                sConAbrev = "TotalSanciones"
            End If

            xNode = xDocContabilidad.CreateAttribute(sConAbrev)
            xNode.Value = "0"
            ' If two concepts produce the same name, appending replaces the earlier attribute, so
            ' only one remains.
            xNPAgo.Attributes.Append(xNode)
            If Not xNConcepto.Attributes("REGLA") Is Nothing Then
                If xNConcepto.Attributes("REGLA").Value.ToUpper.Trim = "MORA" Then
                    ' Concepts with the MORA rule also get a ValorMora plus SIGLA attribute, the
                    ' name metodologiaMoraParcial reads from xNodeP.
                    xNode = xDocContabilidad.CreateAttribute("ValorMora" & xNConcepto.Attributes("SIGLA").Value)
                    xNode.Value = "0"
                    xNPAgo.Attributes.Append(xNode)
                End If
            End If
        Next


        xNode = xDocContabilidad.CreateAttribute("TotalC")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)


        xNode = xDocContabilidad.CreateAttribute("TotalCCorriente")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("ValorMoraC")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("Memo")
        xNode.Value = ""
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("CapitalFondo")
        xNode.Value = sCapFondo
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("VentaABC")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("CapitalABC")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("InteresABC")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("SFavorABC")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("SFavor")
        xNode.Value = "0"
        xNPAgo.Attributes.Append(xNode)

        xNode = xDocContabilidad.CreateAttribute("OperacionC")
        xNode.Value = "PAGOCUOTA"
        xNPAgo.Attributes.Append(xNode)
        Return xNPAgo
    End Function

    ''' <summary>
    ''' Builds a complete PAGO document as text. It holds the same zeroed concept attributes as
    ''' crearNodoPagoContabilidadV1 plus fixed totals, then sTRX, the loan's document identifiers,
    ''' and an empty TRXIngreso element.
    ''' </summary>
    Private Function crearXmlPagoContabilidadV1(ByVal sTRX As String) As XmlDocument
        Dim xNode As XmlNode
        Dim xDoc As New XmlDocument
        Dim sStrC As String
        Dim xDPagXFondo As New XmlDocument
        Dim xProductoO As New XmlDocument
        Dim oTotalesC As New Dictionary(Of String, Decimal)
        Dim oTotalesCC As New Dictionary(Of String, Decimal)
        Dim xNDatos As XmlNode
        Dim sIdExt As String
        Dim sCodigoPOS As String
        Dim sIdProveedor As String
        Dim sNomProveedor As String
        Dim sTel As String
        Dim sDir As String
        Dim sNFiscal As String
        If oPrstm.XProductoO Is Nothing Then
            Dim oFrnK As New FRNKatios(oPrstm.IdKatios)
            xProductoO = oFrnK.empresa_DProductosxFondo(oPrstm.Producto)
        Else
            xProductoO = oPrstm.XProductoO
        End If
        xNDatos = xProductoO.SelectSingleNode("/RESPUESTA/row")
        xDPagXFondo.LoadXml(xNDatos.Attributes("PagoCuota").InnerText)
        Dim sStrConceptos As String = ""
        ' Same naming rules as in crearNodoPagoContabilidadV1, but here a duplicate name is not
        ' replaced; it makes LoadXml throw, because an element cannot repeat an attribute.
        For Each xNConcepto As XmlNode In xDPagXFondo.SelectNodes("PGCUOTA/PCUOTA")
            Dim sConAbrev As String = xNConcepto.Attributes("NOMBRE").Value.ToLower.Trim
            sConAbrev = sConAbrev.First.ToString.ToUpper & sConAbrev.Substring(1)
            If sConAbrev.ToUpper.Trim = "SANCIONES" Then
                sConAbrev = "TotalSanciones"
            End If
            ' Concept attributes are written with single quotes and a value of 0, and follow the
            ' fixed totals inside the opening tag.
            sStrConceptos = sStrConceptos & " " & sConAbrev & "='0'"
            If Not xNConcepto.Attributes("REGLA") Is Nothing Then
                If xNConcepto.Attributes("REGLA").Value.ToUpper.Trim = "MORA" Then
                    sStrConceptos = sStrConceptos & " ValorMora" & xNConcepto.Attributes("SIGLA").Value & "='0'"
                End If
            End If
        Next
        ' sTRX is inserted as raw markup, so it must be well-formed XML content or empty, or the
        ' document will not load.
        sStrC = "<PAGO TotalC='0' TotalCCorriente='0' ValorMoraC='0'  Diario='' CapitalABC='0' InteresABC='0' VentaABC='0' SFavorABC='0' " & sStrConceptos & "  SaldoAFavor='0' >" & sTRX
        sStrC = sStrC & "<NDoc>" & oPrstm.NDoc & "</NDoc>"
        sStrC = sStrC & "<NDocFondeador>" & oPrstm.NDocFondeador & "</NDocFondeador>"
        sStrC = sStrC & "<NDocPagaduria>" & oPrstm.NDocPagaduria & "</NDocPagaduria>"
        sStrC = sStrC & "<TDoc>" & oPrstm.TDoc & "</TDoc>"
        sStrC = sStrC & "<TDocFondeador>" & oPrstm.TDocFondeador & "</TDocFondeador>"
        sStrC = sStrC & "<TDocPagaduria>" & oPrstm.TDocPagaduria & "</TDocPagaduria>"
        sStrC = sStrC & "<IdPrestamo>" & oPrstm.IdPrestamo & "</IdPrestamo>"
        sStrC = sStrC & "<TRXIngreso/></PAGO>"
        ' The identifiers are joined without escaping, so an NDoc, TDoc or similar value
        ' containing an ampersand or a less-than sign makes LoadXml throw.
        xDoc.LoadXml(sStrC)
        Return xDoc
    End Function

End Class
