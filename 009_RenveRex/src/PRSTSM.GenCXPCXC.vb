' Applies an amount to a loan's paired CXP/CXC concepts and records the matching accounting
' entries. It reads parameters from an XML string, the product's PagoCuota configuration and the
' loan's current concept balances. Flags from the parameters and the bPagar argument choose how
' much each concept is debited or credited. Each movement goes into an ADetalle and is mirrored by
' a CONCEPTO element holding the concept's new PAGADO and TOTAL. The concept list goes to
' prestamosConcepto_InsertUpdate, the detail is handed to procesar, and a RESPUESTA document
' reports ERROR 0 with the DIARIO header or an error code.
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports ElraZo
Imports PrisaDex
Imports Microsoft.VisualBasic.ApplicationServices.ApplicationBase
Imports System.DirectoryServices
Imports System.Management
Imports System.Web
Partial Public Class PRSTSM
    ''' <summary>
    ''' sParametros must be a PARAMETROS document of PARAMETRO elements keyed by ID. oCmdEjecutar is
    ''' passed to every data call. A supplied oDetalle is reused, otherwise a new ADetalle is built.
    ''' bProcesar forces procesar even when ENCPROPIO is true. bPagar selects the paying path when
    ''' the opposite concept has nothing paid.
    ''' </summary>
    Public Function GenCXPCXC(ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, Optional ByRef oDetalle As ADetalle = Nothing, Optional ByVal bProcesar As Boolean = False, Optional ByVal bPagar As Boolean = False) As xml.XmlDocument
        Dim xmlRespuestas As xml.XmlDocument = New xml.XmlDocument
        Dim oFrnKS As FRNLorrinix = New FRNLorrinix(gsIdLorrinix)
        ' The fund id goes to get_CtivoFondo and procesar, and addEValor receives the same
        ' literal, so the two must change together.
        Dim sIdFondo As String = "5002"
        Dim sNombre As String = "SF"
        Dim asParametros As String = ""
        ' Becomes the principal side of the pair, unless the matching CUENTA's TPPAL attribute
        ' overrides it. The other prefix is then treated as the opposite side.
        Dim sTpPrpl As String = "CXP"
        Dim xmlParametros As xml.XmlDocument = New xml.XmlDocument
        Dim sNomSF As String = "SF"
        Dim nValorSF As Decimal = 0I
        ' Without an IDDIARIO parameter this stays Nothing; concatenation later writes it as an
        ' empty IdDiario.
        Dim sDiario As String
        ' The Integer 1 is implicitly converted to the string "1" and is used as the header id
        ' unless IDENCABEZADO is given.
        Dim sEncab As String = 1
        Dim bSFPropio As Boolean = False
        Dim bAsigna As Boolean = False
        Dim sReferencia As String = ""
        ' Defaults to the paid-installments count unless a CUOTA parameter is given.
        Dim nCuota As Integer = PRSTMSSALDOS.Cpagadas
        Dim nSaldoCXPPagadoSF As Decimal = 0I
        Dim nSaldoCXCPagadoSF As Decimal = 0I
        Dim nSaldoCXPTotalSF As Decimal = 0I
        Dim nSaldoCXCTotalSF As Decimal = 0I
        Dim nXCobrarSF As Decimal = 0I
        Dim nSaldoCXCPagado As Decimal = 0I
        Dim nSaldoCXPPagado As Decimal = 0I
        Dim nSaldoCXCTotal As Decimal = 0I
        Dim nSaldoCXPTotal As Decimal = 0I
        Dim nSaldoCXQPagado As Decimal = 0I
        Dim nSaldoCXQTotal As Decimal = 0I
        Dim xResNodo As xml.XmlDocument = New xml.XmlDocument
        Dim bAfecta As Boolean = True
        Dim xProducto As xml.XmlDocument

        ' This and the conversions below run outside the Try blocks. Malformed XML, or CUOTA,
        ' ENCPROPIO, ASIGNA or MODIFICASF text that VB cannot convert, throws straight to the
        ' caller.
        xmlParametros.LoadXml(sParametros)
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']") IsNot Nothing Then sNomSF = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='NOMBRE']").InnerText
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='VALOR']") IsNot Nothing Then nValorSF = CDec(xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='VALOR']").InnerText)
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDDIARIO']") IsNot Nothing Then sDiario = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDDIARIO']").InnerText
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDENCABEZADO']") IsNot Nothing Then sEncab = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='IDENCABEZADO']").InnerText
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='REFERENCIA']") IsNot Nothing Then sReferencia = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='REFERENCIA']").InnerText
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='CUOTA']") IsNot Nothing Then nCuota = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='CUOTA']").InnerText
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ENCPROPIO']") IsNot Nothing Then bSFPropio = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ENCPROPIO']").InnerText
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ASIGNA']") IsNot Nothing Then bAsigna = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='ASIGNA']").InnerText
        If xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='MODIFICASF']") IsNot Nothing Then bAfecta = xmlParametros.SelectSingleNode("PARAMETROS/PARAMETRO[@ID='MODIFICASF']").InnerText
        ' A cached product document on the instance is reused. Otherwise it is loaded for
        ' Me.Producto.
        If Me.XProductoO Is Nothing Then
            xProducto = oFrnKS.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xProducto = Me.XProductoO
        End If
        ' The loan's balances are CONCEPTOSXFONDO nodes with NOMBRE, PAGADO and TOTAL. They are
        ' found by joining a CXP or CXC prefix to an account name.
        Dim xResNodoCXPCXC As xml.XmlDocument = oFrnKS.get_VConceptosPrestamo(Me.IdPrestamo, oCmdEjecutar)
        If xProducto Is Nothing = False Then
            Dim xmlCuota As xml.XmlDocument = New xml.XmlDocument
            Dim xmlN, xmlN1, xmlN2 As xml.XmlNode
            Dim oDetalleT As ADetalle
            Dim sIdActivo As String
            Dim iCta, iAux As Long
            ' The PagoCuota attribute of the first row is itself an XML document. A missing row or
            ' attribute throws here, before the inner Try.
            xmlCuota.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoCuota").Value)
            ' Only a CUENTA whose NOMBRE equals the trimmed parameter name adjusts the description
            ' and principal type. Otherwise the defaults stay.
            If xmlCuota.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNomSF.Trim & "']") IsNot Nothing Then
                xmlN = xmlCuota.SelectSingleNode("PGCUOTA/CXCXCP/CUENTA[@NOMBRE='" & sNomSF.Trim & "']").Clone
                If xmlN IsNot Nothing Then
                    If xmlN.Attributes("DESCRIPCION") Is Nothing = False Then
                        sNombre = xmlN.Attributes("DESCRIPCION").Value
                    End If
                    If xmlN.Attributes("TPPAL") Is Nothing = False Then
                        sTpPrpl = xmlN.Attributes("TPPAL").Value
                    End If
                End If
            End If
            Try

                Dim sTpNombre As String
                ' With TPPAL "CXP" and name "SF", this looks up "CXPSF". From here on, the
                ' nSaldoCXP*SF variables hold the principal concept and nSaldoCXC*SF hold the
                ' opposite one, whatever TPPAL says. A missing node leaves them at zero.
                sTpNombre = sTpPrpl.Trim & sNomSF.Trim
                xmlN1 = xResNodoCXPCXC.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & sTpNombre & "']")
                If xmlN1 Is Nothing = False Then
                    nSaldoCXPPagadoSF += CDec(xmlN1.Attributes("PAGADO").Value)
                    nSaldoCXPTotalSF += CDec(xmlN1.Attributes("TOTAL").Value)
                End If
                If sTpPrpl.Trim.ToUpper = "CXC" Then
                    sTpNombre = "CXP" & sNomSF.Trim
                Else
                    sTpNombre = "CXC" & sNomSF.Trim
                End If
                xmlN2 = xResNodoCXPCXC.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & sTpNombre & "']")
                If xmlN2 Is Nothing = False Then
                    nSaldoCXCPagadoSF += CDec(xmlN2.Attributes("PAGADO").Value)
                    nSaldoCXCTotalSF += CDec(xmlN2.Attributes("TOTAL").Value)
                End If
                sTpNombre = sTpPrpl.Trim & sNomSF.Trim
                ' A supplied detail keeps its headers only when ENCPROPIO is true. Otherwise they
                ' are cleared and replaced by the header added below.
                If oDetalle Is Nothing Then
                    oDetalleT = New ADetalle
                Else
                    oDetalleT = oDetalle
                    If bSFPropio = False Then oDetalleT.clearEncabezados()
                End If
                ' The active account comes back as two hyphen-separated numbers. For "120-7", iCta
                ' is 120 and iAux is 7. With ENCPROPIO, no header is added and both stay zero.
                If bSFPropio = False Then
                    sIdActivo = oFrnKS.get_CtivoFondo(sIdFondo, oCmdEjecutar, lError)
                    iCta = CLng(sIdActivo.Split("-")(0))
                    iAux = CLng(sIdActivo.Split("-")(1))
                End If
                If bSFPropio = False Then
                    oDetalleT.addEValor(sEncab, "5002", nValorSF, 0I, nCuota, sReferencia, sDiario, Me.IdPrestamo, iAux, iCta)
                End If

                ' Each CONCEPTO appended carries the new PAGADO and TOTAL for one concept after
                ' this movement.
                Dim sConceptos As String = "<CONCEPTOS>"
                ' Only MODIFICASF gates the block for the fixed CXCSF and CXPSF concepts,
                ' SaldoAFavor and the CXC cascade.
                If bAfecta = True Then
                    ' With ASIGNA, the whole value is debited to CXPSF and SaldoAFavor is replaced
                    ' by the value. The concept written adds the value to the principal balances
                    ' read above.
                    If bAsigna = True Then
                        PRSTMSSALDOS.SaldoAFavor = nValorSF
                        oDetalleT.addValor("CXPSFPAGADO", "DB", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                        oDetalleT.addValor("CXPSFTOTAL", "DB", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                        sConceptos += "<CONCEPTO NOMBRE=""CXPSF"" SIGLA=""CXPSF"" SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXPPagadoSF + nValorSF) & """ TOTAL=""" & CStr(nSaldoCXPTotalSF + nValorSF) & """  />"
                    Else
                        ' Without ASIGNA, paid CXCSF is consumed first. For value 100 and CXCSF
                        ' paid 150, 100 is credited and CXCSF is written as 50. For CXCSF paid 30,
                        ' 30 is credited, CXCSF is zeroed and the remaining 70 is debited to
                        ' CXPSF.
                        xmlN = xResNodoCXPCXC.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CXCSF']")
                        If xmlN Is Nothing = False Then
                            nSaldoCXCPagado += CDec(xmlN.Attributes("PAGADO").Value)
                            nSaldoCXCTotal += CDec(xmlN.Attributes("TOTAL").Value)
                        End If
                        ' When CXCSF is absent, its paid amount stays zero. A value of zero or
                        ' less then takes this branch, and any positive value goes entirely to
                        ' CXPSF.
                        If nSaldoCXCPagado >= nValorSF Then
                            oDetalleT.addValor("CXCSFPAGADO", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                            oDetalleT.addValor("ICXCSFTOTAL", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                            sConceptos += "<CONCEPTO NOMBRE=""CXCSF"" SIGLA=""CXCSF"" SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXCPagado - nValorSF) & """ TOTAL=""" & CStr(nSaldoCXCPagado - nValorSF) & """  />"
                        Else
                            ' Without a CXCSF row, no credit or CXCSF concept is emitted, and
                            ' nXCobrarSF equals the full value.
                            If xmlN Is Nothing = False Then
                                oDetalleT.addValor("CXCSFPAGADO", "CR", CStr(nSaldoCXCPagado), "", CStr(nSaldoCXCPagado), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                oDetalleT.addValor("ICXCSFTOTAL", "CR", CStr(nSaldoCXCPagado), "", CStr(nSaldoCXCPagado), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                sConceptos += "<CONCEPTO NOMBRE=""CXCSF"" SIGLA=""CXCSF"" SC=""" & CStr(0I) & """ PAGADO=""" & CStr(0I) & """ TOTAL=""" & CStr(0I) & """  />"
                            End If
                            nXCobrarSF = nValorSF - nSaldoCXCPagado
                            xmlN = xResNodoCXPCXC.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='CXPSF']")
                            If xmlN Is Nothing = False Then
                                nSaldoCXPPagado += CDec(xmlN.Attributes("PAGADO").Value)
                                nSaldoCXPTotal += CDec(xmlN.Attributes("TOTAL").Value)
                            End If
                            oDetalleT.addValor("CXPSFPAGADO", "DB", CStr(nXCobrarSF), "", CStr(nXCobrarSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                            oDetalleT.addValor("CXPSFTOTAL", "DB", CStr(nXCobrarSF), "", CStr(nXCobrarSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                            sConceptos += "<CONCEPTO NOMBRE=""CXPSF"" SIGLA=""CXPSF"" SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXPPagado + nXCobrarSF) & """ TOTAL=""" & CStr(nSaldoCXPTotal + nXCobrarSF) & """  />"
                        End If
                        ' Here SaldoAFavor is increased by the value, while the ASIGNA path above
                        ' overwrites it.
                        PRSTMSSALDOS.SaldoAFavor += nValorSF
                    End If

                    ' SaldoAFavor is debited by the full value on both the ASIGNA and non-ASIGNA
                    ' paths.
                    oDetalleT.addValor("SaldoAFavor", "DB", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                    ' The cascade below runs only when the principal side is CXP. It spreads the
                    ' value over the CXC accounts configured in PagoCuota.
                    If sTpPrpl.Trim.ToUpper.Equals("CXP") Then
                        Dim sXmlCTACxC As String = ""
                        Dim xPreNav As XPathNavigator
                        Dim xPreIter As XPathNodeIterator
                        Dim xPreExpr As XPathExpression
                        xPreNav = xmlCuota.CreateNavigator()
                        xPreExpr = xPreNav.Compile("PGCUOTA/CXCXCP/CUENTA[@TPPAL='CXC']")
                        ' The sort is numeric, so ORDEN 10 comes after 9 rather than before 2.
                        xPreExpr.AddSort("@ORDEN", XmlSortOrder.Ascending, XmlCaseOrder.UpperFirst, String.Empty, XmlDataType.Number)
                        xPreIter = xPreNav.Select(xPreExpr)
                        ' The cascade starts again from the full value, independent of what the
                        ' CXCSF step above already consumed.
                        Dim nCCxPagado As Decimal = nValorSF

                        ' Spreads nCCxPagado over the CXC accounts in ascending numeric ORDEN,
                        ' each taking as much as it can. Example: value 100 and accounts paid 60
                        ' and 70. The first gets a credit of 60 and is written as 0. The second
                        ' gets a credit of 40, is written as 30, and nCCxPagado ends at 0.
                        ' Accounts with AFECTASF false, with no concept row for the loan or with
                        ' nothing paid are skipped.
                        For Each r As Object In xPreIter
                            Dim xDoc As xml.XmlDocument = New xml.XmlDocument
                            ' r is typed Object, so OuterXML resolves by late binding on the
                            ' navigator. Wrapping the node gives each account its own document for
                            ' the relative query below.
                            xDoc.LoadXml("<RESPUESTA>" & r.OuterXML & "</RESPUESTA>")
                            Dim xmlNode As xml.XmlNode = xDoc.SelectSingleNode("RESPUESTA/CUENTA")
                            Dim sNCta As String = xmlNode.Attributes("NOMBRE").Value
                            Dim bAfecta1 As Boolean = True
                            If xmlNode.Attributes("AFECTASF") Is Nothing = False Then
                                bAfecta1 = CBool(xmlNode.Attributes("AFECTASF").Value)
                            End If
                            Dim sxNCta As String
                            sxNCta = "CXC" & sNCta.Trim
                            Dim xmnCxC As Xml.XmlNode = xResNodoCXPCXC.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & sxNCta & "']")
                            ' The loan concept is found as "CXC" plus the account name. When the
                            ' remaining amount reaches zero, later accounts are skipped.
                            If xmnCxC Is Nothing = False AndAlso nCCxPagado > 0 And bAfecta1 = True Then
                                nSaldoCXQPagado = CDec(xmnCxC.Attributes("PAGADO").Value)
                                nSaldoCXQTotal = CDec(xmnCxC.Attributes("TOTAL").Value)
                                If nCCxPagado >= nSaldoCXQPagado And nSaldoCXQPagado > 0 Then
                                    ' The first five characters of the concept name serve as SIGLA
                                    ' and as the entry prefix. An account name shorter than two
                                    ' characters makes Substring throw, which the outer Catch
                                    ' reports as 10006.
                                    sConceptos += "<CONCEPTO NOMBRE=""" & sxNCta & """ SIGLA=""" & sxNCta.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(0I) & """ TOTAL=""" & CStr(0I) & """  />"
                                    oDetalleT.addValor(sxNCta.Substring(0, 5) & "PAGADO", "CR", CStr(nSaldoCXQPagado), "", CStr(nSaldoCXQPagado), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                    oDetalleT.addValor("I" & sxNCta.Substring(0, 5) & "TOTAL", "CR", CStr(nSaldoCXQPagado), "", CStr(nSaldoCXQPagado), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                    nCCxPagado -= nSaldoCXQPagado
                                ElseIf nSaldoCXQPagado > 0 Then

                                    sConceptos += "<CONCEPTO NOMBRE=""" & sxNCta & """ SIGLA=""" & sxNCta.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXQPagado - nCCxPagado) & """ TOTAL=""" & CStr(nSaldoCXQPagado - nCCxPagado) & """  />"
                                    oDetalleT.addValor(sxNCta.Substring(0, 5) & "PAGADO", "CR", CStr(nCCxPagado), "", CStr(nCCxPagado), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                    oDetalleT.addValor("I" & sxNCta.Substring(0, 5) & "TOTAL", "CR", CStr(nCCxPagado), "", CStr(nCCxPagado), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                    nCCxPagado = 0I

                                End If
                            End If
                        Next r
                    End If
                End If

                If sTpPrpl.Trim.ToUpper = "CXC" Then
                    sTpNombre = "CXP" & sNomSF.Trim
                Else
                    sTpNombre = "CXC" & sNomSF.Trim
                End If

                If nSaldoCXCPagadoSF <= nValorSF And nSaldoCXCPagadoSF > 0 Then
                    If nValorSF = nSaldoCXCPagadoSF Then
                        sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(0I) & """ TOTAL=""" & CStr(0I) & """  />"
                        oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                        oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")

                    Else
                        sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(0I) & """ TOTAL=""" & CStr(0I) & """  />"
                        oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "CR", CStr(nSaldoCXCPagadoSF), "", CStr(nSaldoCXCPagadoSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                        oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "CR", CStr(nSaldoCXCPagadoSF), "", CStr(nSaldoCXCPagadoSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                        sTpNombre = sTpPrpl.Trim & sNomSF.Trim
                        sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nValorSF - nSaldoCXCPagadoSF + nSaldoCXPPagadoSF) & """ TOTAL=""" & CStr(nValorSF - nSaldoCXCPagadoSF + nSaldoCXPPagadoSF) & """  />"
                        oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "DB", CStr(nValorSF - nSaldoCXCPagadoSF), "", CStr(nValorSF - nSaldoCXCPagadoSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                        oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "DB", CStr(nValorSF - nSaldoCXCPagadoSF), "", CStr(nValorSF - nSaldoCXCPagadoSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                    End If
                Else
                    ' The opposite paid exceeds the value. For paid 150 and value 100, 100 is
                    ' credited and the opposite is written as 50.
                    If nSaldoCXCPagadoSF > 0I Then
                        sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXCPagadoSF - nValorSF) & """ TOTAL=""" & CStr(nSaldoCXCPagadoSF - nValorSF) & """  />"
                        oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                        oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                    Else
                        ' The opposite concept has nothing paid, so the movement falls on the
                        ' principal concept.
                        sTpNombre = sTpPrpl.Trim & sNomSF.Trim
                        ' In VB, And binds tighter than Or. This reads as ((not ASIGNA and
                        ' MODIFICASF) or not MODIFICASF) and not bPagar.
                        If (bAsigna = False And bAfecta = True Or bAfecta = False) And bPagar = False Then
                            ' The principal is debited by the value and increased by it. The "SF"
                            ' name is excluded here.
                            If sNomSF.Trim.ToUpper <> "SF" Then
                                sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXPPagadoSF + nValorSF) & """ TOTAL=""" & CStr(nSaldoCXPTotalSF + nValorSF) & """  />"
                                oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "DB", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "DB", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                            End If
                        End If
                        ' Paying consumes the principal first. For value 100 and principal paid
                        ' 30, 30 is credited, the principal is zeroed and 70 is debited to the
                        ' opposite. With principal paid 0, both credit branches skip and the full
                        ' 100 goes to the opposite.
                        If bPagar = True Then
                            If nValorSF >= nSaldoCXPPagadoSF And nSaldoCXPPagadoSF > 0 Then
                                sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(0I) & """ TOTAL=""" & CStr(0I) & """  />"
                                oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "CR", CStr(nSaldoCXPPagadoSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "CR", CStr(nSaldoCXPPagadoSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")


                            ElseIf nValorSF < nSaldoCXPPagadoSF And nSaldoCXPPagadoSF > 0 Then
                                sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXPPagadoSF - nValorSF) & """ TOTAL=""" & CStr(nSaldoCXPTotalSF - nValorSF) & """  />"
                                oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "CR", CStr(nValorSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                            End If
                            If sTpPrpl.Trim.ToUpper = "CXC" Then
                                sTpNombre = "CXP" & sNomSF.Trim
                            Else
                                sTpNombre = "CXC" & sNomSF.Trim
                            End If
                            ' The remainder is what the principal's paid balance could not absorb.
                            ' When the value does not exceed that balance, nothing reaches the
                            ' opposite concept.
                            If nValorSF - nSaldoCXPPagadoSF > 0 Then
                                sConceptos += "<CONCEPTO NOMBRE=""" & sTpNombre & """ SIGLA=""" & sTpNombre.Substring(0, 5) & """ SC=""" & CStr(0I) & """ PAGADO=""" & CStr(nSaldoCXCPagadoSF + (nValorSF - nSaldoCXPPagadoSF)) & """ TOTAL=""" & CStr(nSaldoCXCTotalSF + (nValorSF - nSaldoCXPPagadoSF)) & """  />"
                                oDetalleT.addValor(sTpNombre.Substring(0, 5) & "PAGADO", "DB", CStr(nValorSF - nSaldoCXPPagadoSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                                oDetalleT.addValor("I" & sTpNombre.Substring(0, 5) & "TOTAL", "DB", CStr(nValorSF - nSaldoCXPPagadoSF), "", CStr(nValorSF), Me.IdPrestamo, Me.NDoc, Me.TDoc, 0I, "")
                            End If
                        End If

                    End If
                End If
                sConceptos += "</CONCEPTOS>"

                Try
                    ' Parse errors are swallowed here. The concept string is still passed on
                    ' below.
                    xResNodo.LoadXml(sConceptos)
                Catch ex As Exception
                End Try
                ' The string always holds at least the CONCEPTOS wrapper. It is sent even when it
                ' contains no CONCEPTO element.
                If sConceptos <> "" Then
                    oFrnKS.prestamosConcepto_InsertUpdate(Me.IdPrestamo, sConceptos, oCmdEjecutar, lError)
                End If
                ' The DIARIO fragment wraps the header accounting XML built from the detail. It is
                ' returned to the caller only on success.
                asParametros += "<DIARIO IdDiario=""" & sDiario & """>"
                asParametros += "<TIPOTRX MOTOR='PRESTAMOS'>" & oDetalleT.getXMLEncabezadoContabilidad().DocumentElement.InnerXml & "</TIPOTRX>"
                asParametros += "</DIARIO>"
                ' With ENCPROPIO true and bProcesar false, the detail is left unprocessed here.
                ' The built detail is stored on the instance, and procesar is then called with
                ' fund 5002 and the diary.
                If Not bSFPropio OrElse bProcesar Then
                    Me.oDetalle = oDetalleT
                    Me.procesar(sIdFondo, sDiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                End If
                ' lError is passed to get_CtivoFondo, prestamosConcepto_InsertUpdate and procesar.
                ' A nonzero value afterwards yields response 10006 but leaves lError as it is.
                If lError = 0 Then
                    xmlRespuestas.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & asParametros & "</RESPUESTA>")
                Else
                    xmlRespuestas.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error Actualizando Prestamo Venta</DESCRIPCION></RESPUESTA>")
                End If
            Catch oError As Exception
                ' Any exception inside the inner Try returns 10006 with the exception message as
                ' the description.
                lError = 10006
                xmlRespuestas.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>" & oError.Message & " </DESCRIPCION></RESPUESTA>")
            End Try
        Else
            ' Error 1000 covers only the case where no product configuration document is found.
            lError = 1000
            xmlRespuestas.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>NO HAY CONFIGURACION DE DESCRIPCION o TIPO PARA UNO DE LOS NODOS EN CXPCXC</DESCRIPCION></RESPUESTA>")
        End If

        Return xmlRespuestas
    End Function

End Class
