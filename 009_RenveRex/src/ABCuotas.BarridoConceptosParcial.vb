Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports PrisaDex
Imports Trace

Partial Public Class ABCuotas
    Implements MetodPago

#Region "Funciones Auxiliares"

#Region "Barrido del pago para el primer nivel de conceptos."

    ''' <summary>
    ''' Barre el pago para sacar un pago parcial de ser el caso.
    ''' Se podrían mandar el abono a capital y a intereses para no tener que hacer tantas consultas como ahora
    ''' ya que además con el nuevo esquema se trata de los mismos.
    ''' </summary>
    ''' <param name="xParametros"></param>
    ''' <param name="dValorPago"></param>
    ''' <param name="xContabilidad"></param>
    ''' <param name="oCmdEjecutar"></param>
    ''' <param name="lError"></param>
    ''' <param name="sConceptosMOD"></param>
    ''' <returns></returns>
    ''' <remarks>No hay ningún control de TDocs con pago parcial por lo que no se tratan los tDoc diferentes en este proceso</remarks>
    Private Function barrerConceptosParcial( _
                            ByVal xParametros As XmlDocument _
                            , ByRef dValorPago As Decimal _
                            , ByRef xContabilidad As XmlDocument _
                            , ByVal oCmdEjecutar As SqlCommand _
                            , ByRef lError As Long _
                            , ByVal lIdiario As Long _
                            , ByRef oDetAux As ADetalle _
                            , Optional ByRef sConceptosMOD As String = "" _
                            ) As XmlDocument

        ' The sweep spends a single payment across the concepts listed in the product's PagoTotal
        ' XML, in ascending ORDENLIQ order. It posts entries into oDetAux, writes back to
        ' oPrstm.PRSTMSSALDOS, and lowers dValorPago by whatever it uses.
        Dim oLorrinix = New FRNLorrinix(oPrstm.IdLorrinix)
        Dim xConceptosActualizados As XmlDocument = New XmlDocument()
        Dim xPaCap As XmlDocument = New XmlDocument()

        Dim xProductoS As XmlDocument = New XmlDocument()
        Dim xPgoTotal = New XmlDocument()
        Dim xNodeBase As Double = 0
        Dim xPtotal As System.Xml.XPath.XPathExpression
        Dim xPtotales As XPath.XPathNodeIterator
        Dim dSaldoSC As Decimal = 0
        Dim nOrdenLiq As String
        Dim dPerdidaFavorK As Decimal = 0
        Dim dPerdidaFavorSC As Decimal = 0
        Dim xListadoPagos As XmlDocument = New XmlDocument()
        Dim bAplicaParcial As Boolean = False
        Dim dPagoM As Decimal = 0
        Dim sLineaX As String
        Dim sConcepto As String
        Dim sNamLin As String
        Dim sDescrip As String
        Dim xCertXml As XmlDocument = New XmlDocument

        Dim dPagoC As Decimal = 0
        Dim nTotalX As Decimal = 0
        Dim sAsientoA As String
        Dim sTnodos As String = String.Empty
        Try
            'Cargo la información de productos y pagos totales.
            If oPrstm.XProductoO Is Nothing Then
                ' A product XML already held on oPrstm is used first; the lookup through
                ' oCmdEjecutar runs only when none is cached.
                xProductoS = oLorrinix.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
            Else
                xProductoS = oPrstm.XProductoO
            End If
            Dim xNodeProducto = xProductoS.SelectSingleNode("/RESPUESTA/row")
            ' The PagoTotal attribute holds XML as text, so it is parsed into a separate document
            ' here.
            xPgoTotal.LoadXml(xNodeProducto.Attributes("PagoTotal").InnerText)

            'Revisamos si hay que acelerar capital basado en mora.

            For Each xNodeT As XmlNode In xPgoTotal.SelectNodes("/PGTOTAL/PGTOTAL")
                'Revisa si para ese producto la aceleración está presente y aplique.
                If oLorrinix.validarReglasPagoTotal(xParametros, oPrstm, oCmdEjecutar, xNodeT) Then
                    ' Each PGTOTAL group that passes validarReglasPagoTotal replaces the whole
                    ' document, so the last passing group is the one applied. If none passes, the
                    ' PTOTAL children of the outer root are used.
                    xPgoTotal.LoadXml(xNodeT.OuterXml)
                End If
            Next
            Dim xNav1 As XPath.XPathNavigator = xPgoTotal.CreateNavigator()
            xPtotal = xNav1.Compile("PGTOTAL/PTOTAL")
            ' Sorting numerically by ORDENLIQ sets which concept takes the payment first. A
            ' concept later in the order may receive nothing once dValorPago reaches zero.
            xPtotal.AddSort("@ORDENLIQ", XPath.XmlSortOrder.Ascending, XPath.XmlCaseOrder.UpperFirst, _
                     String.Empty, XPath.XmlDataType.Number)
            xPtotales = xNav1.Select(xPtotal)

            'Guardo el documento de certificacion xml
            xCertXml.LoadXml((xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CERTALDIA']")).InnerXml)

            'Cargo el documento de conceptos.
            If sConceptosMOD <> "" Then
                ' A non-empty sConceptosMOD must arrive as an open CONCEPTOS list with no closing
                ' tag. CAPITAL is added from the current balances and the list is then closed so
                ' it can be parsed.
                sConceptosMOD &= "<CONCEPTO NOMBRE=""CAPITAL"" SIGLA=""K"" SC=""" & oPrstm.PRSTMSSALDOS.SCAK & """ " & _
                          "PAGADO=""" & oPrstm.PRSTMSSALDOS.KPAGADO & """ " & _
                          "TOTAL=""" & oPrstm.PRSTMSSALDOS.IMTOTAL & """  />"
                sConceptosMOD = sConceptosMOD & "</CONCEPTOS>"
                xConceptosActualizados.LoadXml(sConceptosMOD)
                ' sTnodos names the child elements read in the inner loop and matched by
                ' cargarConceptos, so it must agree with the list that was loaded.
                sTnodos = "CONCEPTO"
                ' xPaCap is a separate copy, so the values read in the inner loop are not affected
                ' by cargarConceptos writing to xConceptosActualizados.
                xPaCap.LoadXml(sConceptosMOD)
            Else
                xConceptosActualizados = oLorrinix.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)
                sTnodos = "CONCEPTOSXFONDO"
                xPaCap.LoadXml(xConceptosActualizados.OuterXml)
            End If

            'Barro los conceptosde acuerdo a como está en el concepto.xml.
            For Each xRng7 As Object In xPtotales
                ' Reset for each row so a flag or CONCEPTOAF value from the previous row does not
                ' carry over.
                bAplicaParcial = False
                sConcepto = Nothing
                ' Each sorted node is wrapped in its own RESPUESTA document so its attributes can
                ' be read as an XmlNode.
                xListadoPagos.LoadXml("<RESPUESTA>" & xRng7.OuterXML & "</RESPUESTA>")
                Dim NodoPtotBar As XmlNode = xListadoPagos.SelectSingleNode("RESPUESTA/PTOTAL")
                sNamLin = NodoPtotBar.Attributes("NOMBRE").Value
                'Capturo el orden del pago parcial a realizar
                If Not NodoPtotBar.Attributes("ORDENLIQ") Is Nothing Then
                    nOrdenLiq = NodoPtotBar.Attributes("ORDENLIQ").Value
                End If
                'Capturo si aplicaParcial, prevalece y ya no hay que revisar más nada.
                If Not NodoPtotBar.Attributes("APLPARCIAL") Is Nothing Then
                    ' The attribute text is converted to Boolean. A value other than True or False
                    ' throws, which ends the whole sweep in the Catch below.
                    bAplicaParcial = NodoPtotBar.Attributes("APLPARCIAL").Value
                End If
                If Not NodoPtotBar.Attributes("CONCEPTOAF") Is Nothing Then
                    sConcepto = NodoPtotBar.Attributes("CONCEPTOAF").Value
                End If
                'Compruebo si hay un pago parcial.
                If Not NodoPtotBar.Attributes("DESCRIPCION") Is Nothing AndAlso _
                            dValorPago > 0 Then
                    sDescrip = NodoPtotBar.Attributes("DESCRIPCION").Value
                    'Comienza el proceso de obtención de pagos parciales.
                    'Cargo las líneas de detalle del contable por cada uno de los conceptos de pago.
                    Select Case sNamLin.ToUpper

                        ' SEGFINAL, INTFINAL and CAPITAL rows take no part of the payment in this
                        ' sweep.
                        Case "SEGFINAL"
                        Case "INTFINAL"
                        Case "CAPITAL"
                            'En este bloque no se aplica - no debería entrar por aquí
                        Case "CXC"
                            'Paguemos la CxC.
                            'El pago de la cuota a dejado de tener saldo con los valores Segcte, intcte, igual para lo no vencido
                            'Con lo cual ya no se paga exigible. 
                            If Not xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion") Is Nothing Then
                                If Not xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip) Is Nothing Then
                                    ' The block is skipped only when the certified balance is
                                    ' larger than the remaining payment and APLPARCIAL is not
                                    ' true. With balance 100 and 60 remaining, the row is skipped
                                    ' unless partial payment is allowed, in which case it takes
                                    ' 60.
                                    If If((CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value) > dValorPago) _
                                    AndAlso (CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value) <= dValorPago _
                                    OrElse Not bAplicaParcial), 0, 1) Then
                                        'Determino el valor máximo a pagar.
                                        If dValorPago >= CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value) Then
                                            ' The balance fits, so it is paid in full and the
                                            ' remainder carries on to the next row.
                                            dValorPago -= CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value)
                                            dPagoM = CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value)
                                        Else
                                            ' This is a partial payment, so it uses up everything
                                            ' that is left.
                                            dPagoM = dValorPago
                                            dValorPago = 0
                                        End If
                                        'Convierer el valor a double.
                                        xNodeBase = Convert.ToDouble(dPagoM)
                                        'Es lo que se va a dar de baja de capital y de intereses corrientes.
                                        dPagoC = 0
                                        dSaldoSC = 0
                                        nTotalX = 0
                                        'Dar de baja los diferentes conceptos hasta acercarse al valor máximo a pagar.
                                        For Each xConNodeT As XmlNode In xPaCap.DocumentElement.SelectNodes(sTnodos)

                                            'Esto reemplazando el anterior para cargar las sigas que corresponden a los conceptos de PRSTMSWS .xml
                                            If oPrstm.PrestamosCargosA.Find(Function(aP As PrestamosCargos) aP.Cargo.Trim().ToUpper = xConNodeT.Attributes("SIGLA").Value) _
                                            Is Nothing AndAlso xConNodeT.Attributes("NOMBRE").Value.Trim.ToUpper <> "CAPITAL" Then
                                                Continue For
                                            End If
                                            'Cargar los pagados
                                            dPagoC = xConNodeT.Attributes("PAGADO").Value
                                            dSaldoSC = xConNodeT.Attributes("SC").Value
                                            nTotalX = xConNodeT.Attributes("TOTAL").Value

                                            If xConNodeT.Attributes("NOMBRE").Value.Trim.ToUpper <> "CAPITAL" Then
                                                ' The credit line name is built from the concept
                                                ' code. For example, SIGLA "SG" gives "ISGTOTAL".
                                                sLineaX = "I" & xConNodeT.Attributes("SIGLA").Value & "TOTAL"
                                                If (xNodeBase - Convert.ToDouble(nTotalX) >= 0) Then
                                                    oDetAux.addValor(sLineaX, "CR", nTotalX,
                                                        "", nTotalX, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")

                                                    xNodeBase -= Convert.ToDouble(nTotalX)
                                                    nTotalX = 0
                                                    oDetAux.addValor(sLineaX, "CR", nTotalX,
                                                        "", nTotalX, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                Else
                                                    ' Not enough is left for this concept's TOTAL, so it
                                                    ' is credited with the rest and later concepts
                                                    ' receive nothing.
                                                    oDetAux.addValor(sLineaX, "CR", xNodeBase,
                                                        "", xNodeBase, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    nTotalX -= xNodeBase
                                                    xNodeBase = 0
                                                End If

                                            Else
                                                ' Capital is settled against IMTOTAL, credited on
                                                ' both the IMTOTAL and IKTOTAL lines. With IMTOTAL
                                                ' 500 and 300 left, both lines get 300 and IMTOTAL
                                                ' drops to 200.
                                                If (xNodeBase - oPrstm.PRSTMSSALDOS.IMTOTAL >= 0) Then
                                                    oDetAux.addValor("IMTOTAL", "CR", oPrstm.PRSTMSSALDOS.IMTOTAL,
                                                        "", oPrstm.PRSTMSSALDOS.IMTOTAL, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    oDetAux.addValor("IKTOTAL", "CR", oPrstm.PRSTMSSALDOS.IMTOTAL,
                                                        "", oPrstm.PRSTMSSALDOS.IMTOTAL, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    nTotalX = 0
                                                    xNodeBase -= oPrstm.PRSTMSSALDOS.IMTOTAL
                                                    oPrstm.PRSTMSSALDOS.IMTOTAL = 0
                                                Else
                                                    oDetAux.addValor("IMTOTAL", "CR", xNodeBase,
                                                        "", xNodeBase, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    oDetAux.addValor("IKTOTAL", "CR", xNodeBase,
                                                        "", xNodeBase, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                    nTotalX = oPrstm.PRSTMSSALDOS.IMTOTAL - xNodeBase
                                                    oPrstm.PRSTMSSALDOS.IMTOTAL = oPrstm.PRSTMSSALDOS.IMTOTAL - xNodeBase
                                                    xNodeBase = 0
                                                End If
                                            End If
                                            'Actualiza los saldos de los conceptos hasta el punto donde se detienen.
                                            cargarConceptos(xConceptosActualizados, xConNodeT, dPagoC, nTotalX, dSaldoSC, sTnodos)
                                            dPagoC = 0
                                            dSaldoSC = 0
                                            nTotalX = 0
                                        Next
                                        'Debito de cuentaens por cobrar por el total pagado.
                                        oDetAux.addValor("CXC" _
                                        , "DB" _
                                        , dPagoM,
                                        "", dPagoM, oPrstm.IdPrestamo,
                                           oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                        'Le doy de alta.
                                        cargarConceptos(xConceptosActualizados, NodoPtotBar, dPagoM, dPerdidaFavorK, dPerdidaFavorSC, sTnodos)
                                    End If
                                End If
                            End If
                        Case Else

                            'Le adicionamos un abono por tanto parcial se está adicionando un concepto.
                            sAsientoA = "DB"

                            'Pagamos el diferido total. y parcial ??. Diferidos en cuotas no se va a hacer pagos parciales
                            If Not xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion") Is Nothing Then
                                If Not xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip) Is Nothing Then
                                    If If((CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value) > dValorPago) _
                                    AndAlso (CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value) <= dValorPago _
                                    OrElse Not bAplicaParcial), 0, 1) Then
                                        'Determino el valor máximo a pagar.
                                        If dValorPago >= CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value) Then
                                            dValorPago -= CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value)
                                            dPagoM = CDec(xCertXml.SelectSingleNode("PRSTMSSaldosCertificacion").Attributes(sDescrip).Value)
                                        Else
                                            dPagoM = dValorPago
                                            dValorPago = 0
                                        End If
                                        'Para el caso de intereses finales, los cuales son negativos se cambia de signo por estar siendo reversados
                                        If dPagoM < 0 AndAlso (sDescrip = "IntFinales" OrElse sDescrip = "SegFinales") Then
                                            dPagoM = dPagoM * -1
                                            sAsientoA = "CR"
                                        End If

                                        ' CONCEPTOAF adds the amount to the loan's paid interest
                                        ' or paid capital and debits that line as well. Any other
                                        ' value only posts the DESCRIPCION line.
                                        If Not sConcepto Is Nothing Then
                                            Select Case sConcepto.Trim.ToUpper()
                                                Case "IPAGADO"
                                                    oPrstm.PRSTMSSALDOS.IPAGADO += Convert.ToDouble(dPagoM)
                                                    oDetAux.addValor("IPAGADO" _
                                                        , "DB" _
                                                        , dPagoM,
                                                        "", dPagoM, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                                Case "KPAGADO"
                                                    oPrstm.PRSTMSSALDOS.KPAGADO += Convert.ToDouble(dPagoM)
                                                    oDetAux.addValor("KPAGADO" _
                                                        , "DB" _
                                                        , dPagoM,
                                                        "", dPagoM, oPrstm.IdPrestamo,
                                                        oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            End Select
                                        End If

                                        oDetAux.addValor(sDescrip _
                                        , sAsientoA _
                                        , dPagoM,
                                        "", dPagoM, oPrstm.IdPrestamo,
                                           oPrstm.NDoc, oPrstm.TDoc, "0", "")

                                        cargarConceptos(xConceptosActualizados, NodoPtotBar, dPagoM, dPerdidaFavorK, dPerdidaFavorSC, sTnodos)
                                    End If
                                End If
                            End If
                    End Select
                End If
                'setear los valores a 0
                sNamLin = ""
                nOrdenLiq = ""
                xListadoPagos = New XmlDocument()
                NodoPtotBar = Nothing
                dPerdidaFavorSC = 0
                dPagoM = 0
                dPerdidaFavorK = 0
            Next

            'Actualizo la información pasada por referencia porque solo actualiza lo que está en el ms.
            sConceptosMOD = xConceptosActualizados.OuterXml.Replace("</CONCEPTOS>", "")

        Catch ex As Exception
            ' Errors are logged and raised again. Entries already added to oDetAux, balance changes
            ' on oPrstm and the reduced dValorPago stay in place, and sConceptosMOD is left as
            ' received.
            we7Trace.GetInstance.escribir(1 _
                       , "Libranza " & oPrstm.Ctivo _
                       , "Barrido conceptos parcial falló. Error " & ex.Message)
            Throw
        End Try
        ' xContabilidad is returned as passed in; this sweep records its entries through oDetAux.
        Return xContabilidad
    End Function

    ''' <summary>
    ''' Updates the SC, TOTAL and PAGADO of the concept whose NOMBRE matches, or appends a new one.
    ''' Appended elements are always named CONCEPTO, whatever sNombreNodo is.
    ''' </summary>
    Public Sub cargarConceptos(ByRef xConceptos As XmlDocument, ByVal xNodeConcepto As XmlNode _
            , ByVal dPagado As Double, ByVal dTotal As Double, ByVal dSC As Double _
            , ByVal sNombreNodo As String)
        Dim xConCreador As XmlDocument
        Dim sLineaX As String

        ' Any error leaves xConceptos as it was, because the Catch below is empty.
        Try
            ' NOMBRE is placed inside a single-quoted XPath literal, so a name containing an
            ' apostrophe makes the lookup throw.
            If Not xConceptos.DocumentElement.SelectSingleNode(sNombreNodo & "[@NOMBRE = '" & xNodeConcepto.Attributes("NOMBRE").Value & "']") Is Nothing Then
                'Actualizo valores del pago
                xConceptos.DocumentElement.SelectSingleNode(sNombreNodo & "[@NOMBRE = '" & xNodeConcepto.Attributes("NOMBRE").Value & "']").Attributes("SC").Value = dSC
                xConceptos.DocumentElement.SelectSingleNode(sNombreNodo & "[@NOMBRE = '" & xNodeConcepto.Attributes("NOMBRE").Value & "']").Attributes("TOTAL").Value = dTotal
                xConceptos.DocumentElement.SelectSingleNode(sNombreNodo & "[@NOMBRE = '" & xNodeConcepto.Attributes("NOMBRE").Value & "']").Attributes("PAGADO").Value = dPagado
            Else
                xConCreador = New XmlDocument
                sLineaX = "<CONCEPTO NOMBRE=""" _
                    & xNodeConcepto.Attributes("NOMBRE").Value & """ SIGLA=""" & xNodeConcepto.Attributes("SIGLA").Value _
                    & """ SC=""" _
                    & dSC _
                    & """ PAGADO=""" _
                    & dPagado _
                    & """ TOTAL=""" & dTotal _
                    & """  />"
                xConCreador.LoadXml(sLineaX)
                xConceptos.DocumentElement.AppendChild(xConceptos.ImportNode(xConCreador.DocumentElement, True))
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region
#End Region

End Class
