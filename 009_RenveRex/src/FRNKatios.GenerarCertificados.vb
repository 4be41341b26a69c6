' Builds payment certificates for a batch of loans described by a process record. It reads request
' parameters from the XML that the process data points to. For each borrower group, it prices each
' loan at the payment date, records a liquidation and adds the loan's amount to a running total.
' Each group's block also gets the total in words, a barcode and the split signature date. The
' assembled certificate markup goes to generarPDFs, and a separate audit document lists each
' loan's amount. This loop alone moves process progress to at most 50 percent, because the item
' count it divides by is twice the number of groups.
Imports PrisaDex
Imports System.Xml
Imports ElraZo

Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns whatever generarPDFs returns. It returns an empty string when the request has no
    ''' Prestamos parameter, and Nothing when an exception is caught, because that path reaches the
    ''' end without a Return.
    ''' </summary>
    Public Function generarCertificados(ByVal TUActivo As String, ByVal UActivo As String, ByRef oProceso As ProcesosEA, Optional ByVal pathFTP As String = "") As String
        Trace.we7Trace.GetInstance.escribir(0, "generarCertificados", "Entro")
        Dim lEsConcatenado As String
        Dim lConcatenados As String
        Dim lParam As New XmlDocument
        Dim oNodo As XmlNode
        Dim lNumeroItems As Integer
        Dim lxPrestamo As New XmlDocument
        Dim lCedula As String
        Dim lEmail As String = ""
        Dim lFechaPago As String = ""
        Dim lFechaExpedicion As String = ""
        Dim lFechaGeneracion As String = ""
        Dim lPrestamosXML As String = ""
        Dim lxPrestamos As XmlDocument
        Dim lXDatos As XmlDocument
        Dim lxXmlResponse As New XmlDocument
        Dim lxValores As New XmlDocument
        Dim lValores As String = "<VALORES>"
        Dim lTipoCert As String = ""
        Dim lxXAccion As XmlDocument
        Dim lNumeroProc As Decimal
        Dim lPorcAvance As Decimal
        Dim lFechaPagoFormateada As Date
        Dim lVlrCuotaMes As Long
        Dim lLineaArCodB As String
        Dim lLiquidacion As PrstmsLiquidaciones

        ' Data1 must hold a RESPUESTA element whose inner text contains an underscore; the segment
        ' after the first underscore is loaded as the location of the parameter XML. These steps
        ' run before the Try, so a malformed value or an unreadable file raises to the caller
        ' instead of being logged.
        lxXmlResponse.LoadXml(oProceso.Data1)
        lxXAccion = New XmlDocument
        lXDatos = New XmlDocument
        lXDatos.Load(lxXmlResponse.SelectSingleNode("RESPUESTA").InnerXml.Split("_"c)(1))

        ' Every parameter is optional here: each one keeps its default unless its ATR node exists.
        ' Concatenado becomes "1" only when its text converts to True.
        lEsConcatenado = "0"
        If Not lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']") Is Nothing Then
            If CBool(lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']").InnerText) Then
                lEsConcatenado = "1"
            Else
                lEsConcatenado = "0"
            End If
        End If
        If Not lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='TIPOCERT']") Is Nothing Then
            lTipoCert = lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='TIPOCERT']").InnerText
        End If
        If Not lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']") Is Nothing Then
            lEmail = lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']").InnerText
        End If
        If Not lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']") Is Nothing Then
            lFechaPago = lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']").InnerText
        End If
        If Not lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']") Is Nothing Then
            lFechaExpedicion = lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']").InnerText
        End If
        If Not lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']") Is Nothing Then
            lFechaGeneracion = lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']").InnerText
        End If
        If Not lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']") Is Nothing Then
            ' Only the RESPUESTA element inside the Prestamos parameter is kept, re-parsed as its
            ' own document so that later XPath queries can start at RESPUESTA.
            lPrestamosXML = lXDatos.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']").SelectSingleNode("RESPUESTA").OuterXml
            lxPrestamos = New XmlDocument
            lxPrestamos.LoadXml(lPrestamosXML)
        End If
        Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de estructura de certificados", "Entro")

        ' The root element is built as a string; the Email attribute is written only when an email
        ' was supplied.
        If lEmail <> "" Then
            lConcatenados = "<CERTIFICACIONES Concatenado=""" & lEsConcatenado & """ Email=""" & lEmail & """>"
        Else
            lConcatenados = "<CERTIFICACIONES Concatenado=""" & lEsConcatenado & """>"
        End If

        Dim lXCertiFinal As New XmlDocument
        Dim lXPrestamoPago As New XmlDocument
        lNumeroProc = 0
        ' Each borrower group counts twice, so progress computed in the loop stops at half. For
        ' example, 4 groups give 8 items, and after the last group 4 * 100 / 8 = 50.
        If Not lxPrestamos Is Nothing Then lNumeroItems = lxPrestamos.SelectNodes("RESPUESTA/PRESTAMOS").Count * 2
        Dim loSaldo As XmlNode
        Dim ltipoOrganizacion As String = ""
        Dim lVlrNuevaCXC As Decimal

        Try
            If Not lxPrestamos Is Nothing Then
                For Each oNodo In lxPrestamos.SelectNodes("RESPUESTA/PRESTAMOS")
                    ' The organization type is fixed for the whole group and decides the barcode
                    ' prefix chosen below.
                    ltipoOrganizacion = getKASociada(oNodo)
                    lVlrCuotaMes = 0 'reinicialización valor cuota mes
                    lConcatenados &= "<CERTIFICACION>"
                    lConcatenados &= "<FGENERACION>" & Format(CDate(lFechaPago), "yyyy/MM/dd") & "</FGENERACION>"
                    lConcatenados &= "<FCGENERACION>" & Format(CDate(lFechaExpedicion), "yyyy/MM/dd") & "</FCGENERACION>"
                    ' The default prefix is reset for each group, so a group whose type is "ORG"
                    ' does not carry its prefix into the next group.
                    lLineaArCodB = "(415)0000000015804(8020)"
                    For Each Prstms As XmlNode In oNodo.SelectNodes("Prstms")
                        lxPrestamo = get_OPrestamoXML(Prstms.Attributes("IdPrestamo").InnerText, aoStorage.VirtualURL, "1", False, "", True)

                        Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de estructura de certificado " & lxPrestamo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Entro")

                        ' Payment-simulation parameters for this loan: the payment date in
                        ' yyyy/MM/dd form, fixed AMR, AMRS and REF values, and the default flags
                        ' from getFlagsDefecto.
                        Dim lParamPagoCert As String = "<PARAMETROS><ATRIBUTO ID='FPG'>" + CDate(lFechaPago).ToString("yyyy/MM/dd") + "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO>"
                        Dim lparametrosFLAG As String = getFlagsDefecto(0, False)
                        lParamPagoCert &= "<ATRIBUTO ID=""FLAGS"">" & lparametrosFLAG & "</ATRIBUTO>"
                        lParamPagoCert &= "</PARAMETROS>"

                        ' The payment result is reloaded into a single document that is reused for
                        ' every loan, so each iteration replaces the previous loan's content.
                        lXPrestamoPago.LoadXml(get_OPrestamoPagoTrxWeb(TUActivo, UActivo, aoStorage.VirtualURL, lxPrestamo.OuterXml, lParamPagoCert).OuterXml)

                        Dim lInteresesAnticipados As Double = 0
                        Select Case ltipoOrganizacion
                            Case "ORG"
                                lLineaArCodB = "(415)0000000016147(8020)"
                        End Select


                        ' The anticipated-interest attribute is read only when present after this
                        ' call; otherwise it counts as zero.
                        agregarNodoInteresesAnticipados(lXPrestamoPago, CInt(Prstms.Attributes("Ctivo").InnerText))
                        loSaldo = lXPrestamoPago.SelectSingleNode("PRESTAMO/SALDOSCORTE")
                        If Not loSaldo.Attributes("InteresesAnticipados") Is Nothing Then
                            lInteresesAnticipados = CDbl(loSaldo.Attributes("InteresesAnticipados").Value)
                        End If

                        ' The certified amount is the sum of ten SALDOSCORTE attributes plus
                        ' anticipated interest. Every one of these attributes must exist and be
                        ' numeric, or the outer Catch ends the run. Example: SaldoCapital 1000,
                        ' CXC 50, CuotaMes 200, anticipated interest 10 and the rest zero give
                        ' 1260.
                        lVlrNuevaCXC = CDec(loSaldo.Attributes("SaldoCapital").Value) +
                            CDec(loSaldo.Attributes("CXC").Value) +
                            CDec(loSaldo.Attributes("CuotaMes").Value) +
                            CDec(loSaldo.Attributes("IntFinales").Value) +
                            CDec(loSaldo.Attributes("SegFinales").Value) +
                            CDec(loSaldo.Attributes("SaldoFavor").Value) +
                            CDec(loSaldo.Attributes("SaldoMora").Value) +
                            CDec(loSaldo.Attributes("Aval").Value) +
                            CDec(loSaldo.Attributes("SComplementarios").Value) +
                            CDec(loSaldo.Attributes("GCobranza").Value) + lInteresesAnticipados

                        ' A liquidation record is stored only when the payment date parses.
                        ' Otherwise the loan is still certified, and the skip is only traced.
                        If IsDate(lFechaPago) Then
                            Trace.we7Trace.GetInstance.escribir(0, "generarCertificados", "Entro: a generar PrstmsLiquidaciones ")
                            lFechaPagoFormateada = CDate(lFechaPago)
                            agregarPrstmsLiquidacion(lxPrestamo, lVlrNuevaCXC, lFechaPagoFormateada, lTipoCert, loSaldo.OuterXml)
                        Else
                            Trace.we7Trace.GetInstance.escribir(0, "generarCertificados", "Error: No genero PrstmsLiquidaciones la fecha: " & lFechaPago & " no pudo ser cast: " & lFechaPago)
                        End If

                        lValores &= "<VALOR LIBRANZA='" & lxPrestamo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText & _
                            "' VALOR='" & lVlrNuevaCXC & "'/>"

                        ' The whole payment document, including its SALDOSCORTE totals, is nested
                        ' inside this group's CERTIFICACION element.
                        lConcatenados &= lXPrestamoPago.InnerXml
                        ' The group total is a Long, so each Decimal addition is rounded to a
                        ' whole number before it is stored.
                        lVlrCuotaMes += lVlrNuevaCXC
                        Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de estructura de certificado " & lxPrestamo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Salio")
                    Next
                    lCedula = oNodo.Attributes("NDOC").Value()
                    Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de codigo de barras cedula " & lCedula, "Entro")
                    ' Barcode data is the prefix, then the document number padded to 12 digits,
                    ' then "(3900)", then the total padded to 14 digits, then "(96)" and the
                    ' payment date as yyyyMMdd. For example, document 12345 with total 1260 yields
                    ' 000000012345(3900)00000000001260(96) followed by the date. NDOC must convert
                    ' to a Long.
                    lLineaArCodB &= Trim(Format(CLng(lCedula), "000000000000") & "(3900)" & Format(lVlrCuotaMes, "00000000000000") & "(96)" & Format(CDate(lFechaPago), "yyyyMMdd"))
                    Dim oclsNumerosALetras As New clsNumerosALetras
                    ' The group total is written out in words with peso and centavo as the unit
                    ' names.
                    lConcatenados &= "<NLETRAS>" & oclsNumerosALetras.Numero2Letra(lVlrCuotaMes, 0, 2, "peso", "centavo", clsNumerosALetras.eSexo.Masculino, clsNumerosALetras.eSexo.Masculino) & "</NLETRAS>"
                    lConcatenados += "<BARCODE>" & generarBarCode(lLineaArCodB) & "</BARCODE>"
                    lConcatenados &= "<SALDO>" & lVlrCuotaMes & "</SALDO>"
                    ' Formatting as yyyyMMdd gives fixed positions: characters 6 to 7 are the day,
                    ' 4 to 5 the month and 0 to 3 the year.
                    lConcatenados &= "<DIAFIRMA>" & Format(CDate(lFechaGeneracion), "yyyyMMdd").Substring(6) & "</DIAFIRMA>"
                    lConcatenados &= "<MESFIRMA>" & Format(CDate(lFechaGeneracion), "yyyyMMdd").Substring(4, 2) & "</MESFIRMA>"
                    lConcatenados &= "<YEARFIRMA>" & Format(CDate(lFechaGeneracion), "yyyyMMdd").Substring(0, 4) & "</YEARFIRMA>"
                    Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de codigo de barras cedula " & lCedula, "Salio")

                    lConcatenados &= "</CERTIFICACION>"

                    ' Progress is written back only when it rises past the stored value. CInt
                    ' rounds the percentage, so 12.5 becomes 12.
                    If Not oProceso Is Nothing Then
                        lNumeroProc += 1
                        lPorcAvance = ((lNumeroProc * 100) / lNumeroItems)
                        If lPorcAvance > oProceso.Avance Then
                            oProceso.Avance = CInt(lPorcAvance)
                            updateProceso(oProceso)
                        End If
                    End If
                Next
                ' Parsing the finished string makes malformed markup fail here, inside the Try,
                ' before any file is produced.
                lConcatenados &= "</CERTIFICACIONES>"
                lXCertiFinal.LoadXml(lConcatenados)
                Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de estructura de certificados", "Salio")

                lValores &= "</VALORES>"
                lxValores.LoadXml(lValores)
                Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de estructura de valores para auditoria", "Entro")
                ' A failed audit write is traced and ignored, so certificate generation goes on.
                Try
                    lxValores.Save("C:\Desarrollo\BD\Auditoria\Auditoria_" & oProceso.IdProceso & ".XML")
                Catch exAud As Exception
                    Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de estructura de valores para auditoria", "Error : " & exAud.Message)
                End Try
                Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Generacion de estructura de valores para auditoria", "Salio")

                Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: Crear archivos", "Entro")
                ' The certificate markup, the process record and the doubled item count are passed
                ' on, and the resulting string becomes this method's result.
                Return generarPDFs(lConcatenados, "1", oProceso, lNumeroItems, pathFTP, "", False)
            Else
                Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: generacion de archivos ", "Error : El xml de prestamos se encuentra en vacío")
                Return ""
            End If
        Catch ex As Exception
            ' Any failure during per-loan pricing, barcode building or markup parsing is only
            ' traced. Execution then continues to the final trace and returns Nothing.
            Trace.we7Trace.GetInstance.escribir(0, "generarCertificados: generacion de archivos ", "Error : " & ex.Message)
        End Try

        Trace.we7Trace.GetInstance.escribir(0, "generarCertificados", "Salio")
    End Function
End Class
