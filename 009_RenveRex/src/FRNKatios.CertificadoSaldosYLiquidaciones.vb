' Builds balance certificates for a set of loans and records loan settlements in one or two
' databases. prestamo_getCertificado reads ATR parameters from an XMLVALORES document and loads
' each loan listed under Prestamos. For each loan it runs a total-payment calculation through
' get_OPrestamoPagoTrx and emits one PRSTMSSaldosCertificacion element built from the resulting
' PRESTAMO/SALDOSCORTE attributes plus a computed total. agregarPrstmsLiquidacion maps a PRESTAMO
' document onto a PrstmsLiquidaciones object and passes it to addPrstmLiquidacion. That method
' inserts the row with SP_Add_PRSTMSLiquidaciones in the main database and, when a connection
' named ORIGINAR is found, repeats the insert there, each in its own transaction.
Imports System.Xml
Imports System.Xml.XPath
Imports RenveRex.Calculadora
Imports System.Data.SqlClient

Partial Public Class FRNKatios

#Region "Certificado"
    Public Function prestamo_getCertificado(ByVal TUActivo As String, ByVal UActivo As String, ByRef sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As String
        Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "prestamo_getCertificado", "Entro")
        Dim sXMLResp As String
        Dim oXMLDocRetorno As New XmlDocument
        Dim oXMLDocValores As New XmlDocument

        Dim sFechaPago As String = ""
        Dim sFechaExpedicion As String = ""
        Dim sFechaGeneracion As String = ""
        Dim sPrestamos As String = ""
        Dim oXMLDocPrestamos As XmlDocument
        ' When the IntFinales, SegFinales or Capital parameters are absent, these stay at -1, and
        ' that -1 is written as-is into the terms sent to get_OPrestamoPagoTrx.
        Dim dIntFin As Double = -1
        Dim dSegFin As Double = -1
        Dim dCapital As Double = -1
        Dim sModoPrestamo As String = ""
        Dim bPGTO As Boolean = False
        Dim oXMLDocPrstm As New XmlDocument
        Dim oXMLDocPrstmCert As New XmlDocument
        Dim oXMLDocXMLStringDocOriginal As New XmlDocument
        Dim oXMLDocSaldos As New XmlDocument
        Dim xmlNodoProducto2 As XmlNode
        Dim oXMLDoc As XmlDocument
        Dim XMLPagoTotal As New XmlDocument
        Dim dOtrosConceptosPagoTotal As Double = 0
        Dim sTotalOtrosConceptos As String = ""
        Dim dIntAnti As Double

        ' Collects one VALOR element per loan, holding its Ctivo and computed total; it is closed
        ' and parsed only after the loop.
        Dim sCampoValoresLiquidacion As String = "<VALORES>"
        Dim sPagoTotalTerminos As String
        Dim CertificadoValores As New XmlDocument
        Dim listaDeClaves As New List(Of String)
        listaDeClaves.Add("GCOBRANZA")
        listaDeClaves.Add("INTFINALES")
        listaDeClaves.Add("SEGFINALES")
        listaDeClaves.Add("AVAL")
        listaDeClaves.Add("SCOMPLEMENTARIOS")
        listaDeClaves.Add("GCOBRANZA")
        listaDeClaves.Add("CXC")
        listaDeClaves.Add("INTERESTOTAL")
        listaDeClaves.Add("CXCINTERESESANTICIPADOS")
        listaDeClaves.AddRange(New String() {"IDKATIOS", "IDPRESTAMO", "CTIVO", "FECHAGENERACION", "SALDOCAPITAL", "CUOTAMES", "SALDOMORA", "SALDOFAVOR", "OTROSDESCUENTOS", "SUBTOTAL", "SALDOCORRIENTE", "VALORTOTAL", "VALORMORACAPITAL", "VALORMORAINTERESES", "VALORMORAAVAL", "VALORMORASEGURO", "VALORMORAAPORTE", "SALDOCAPITALCUOTAMES", "FECHALIQUIDACION"})


        ' This parse and the CDbl/CBool conversions below run before the Try block. Malformed
        ' parameters or non-numeric values therefore throw to the caller instead of producing the
        ' empty-element result.
        oXMLDocValores.LoadXml(sParametros)
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']") Is Nothing Then
            sFechaPago = oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']").InnerText
        End If
        'FECHA DE EXPEDICION DE CERTIFICADO
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']") Is Nothing Then
            sFechaExpedicion = oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']").InnerText
        End If
        'FECHA DE Generacion de Haberes
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']") Is Nothing Then
            sFechaGeneracion = oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']").InnerText
        End If

        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']") Is Nothing Then
            ' The RESPUESTA child is reparsed into its own document so that the XPath
            ' RESPUESTA/PRESTAMOS below can start at the document root.
            sPrestamos = oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']").SelectSingleNode("RESPUESTA").OuterXml
            oXMLDocPrestamos = New XmlDocument
            oXMLDocPrestamos.LoadXml(sPrestamos)
        End If
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='IntFinales']") Is Nothing Then
            dIntFin = CDbl(oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='IntFinales']").InnerText)
        End If
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='SegFinales']") Is Nothing Then
            dSegFin = CDbl(oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='SegFinales']").InnerText)
        End If
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Capital']") Is Nothing Then
            dCapital = CDbl(oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Capital']").InnerText)
        End If
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='PGTO']") Is Nothing Then
            ' CBool accepts True/False text or a numeric string, where zero is False; any other
            ' text throws.
            bPGTO = CBool(oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='PGTO']").InnerText)
        End If
        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='MPTO']") Is Nothing Then
            sModoPrestamo = oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='MPTO']").InnerText
        End If


        'comienza generacion de archrivo XML para los certificados y acumulacion de saldo
        Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "prestamo_getCertificado: Generacion de estructura de certificados", "Entro")
        ' Everything built for earlier loans is discarded if any later loan fails, because the
        ' catch returns only the empty element.
        Try
            If Not oXMLDocPrestamos Is Nothing Then

                ' Outer nodes group loans; each inner Prstms node must carry IdPrestamo, Ctivo and
                ' IdKatios attributes, which are read without null checks.
                For Each nodoEmpresa As Xml.XmlNode In oXMLDocPrestamos.SelectNodes("RESPUESTA/PRESTAMOS")
                    Dim lSaldoLibranzas As Long = 0
                    For Each nodoLibranza As Xml.XmlNode In nodoEmpresa.SelectNodes("Prstms")
                        '***nuevo flujo de generacion de prstms
                        'Fecha de expedicion del certificado = 02/02/2017
                        'Saldo Capital (al corte de la fecha de expedicion del certificado)(PRESTAMO/SALDOSCORTE/SaldoCapital) = 37.091.380,00
                        'Cuota Mes (cuota del mes al corte de la fecha del certificado)(PRESTAMO/SALDOSCORTE/CuotaMes) = 857.934,00
                        'Intereses Pendientes = 5.650,14
                        'Seguros Pendientes = 914,00
                        'Otros Descuentos = 0
                        'Intereses Anticipados (Intereses desde la fecha de expedicion del certificado hasta la fecha de aplicacion de la Cuota MEs)(PRESTAMO/SALDOSCORTE/InteresTotal) = 31.285,31
                        'TOTAL del prestamo = (Saldo Captal + Cuota MEs + Intereses Pendientes + SEguros Pendientes) - Otros Descuentos + Intereses Anticipados =  37.089.206,45
                        oXMLDocPrstm = get_OPrestamoXML(nodoLibranza.Attributes("IdPrestamo").InnerText, aoStorage.VirtualURL, "1", False, "", True)
                        Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "prestamo_getCertificado: Generacion de estructura de certificado " & oXMLDocPrstm.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Entro")
                        ' The product's PagoTotal attribute holds an XML string with a
                        ' PGTOTAL/PTOTAL list of payment concepts, used by the extra-attribute
                        ' loop below.
                        If Not oXMLDocPrstm.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto") Is Nothing Then
                            oXMLDoc = empresa_DProductosxFondo(oXMLDocPrstm.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto").InnerText.Trim)
                            xmlNodoProducto2 = oXMLDoc.SelectSingleNode("/RESPUESTA/row")
                            XMLPagoTotal.LoadXml(xmlNodoProducto2.Attributes("PagoTotal").InnerText)
                        End If


                        ' Terms for the total-payment calculation. The numeric values are
                        ' concatenated using the default string conversion. CDate on an empty
                        ' FechaPago throws, which sends control to the catch.
                        sPagoTotalTerminos = "<PARAMETROS>" & _
                                            "<ATRIBUTO ID='IntFinales'>" & dIntFin & "</ATRIBUTO>" & _
                                            "<ATRIBUTO ID='SegFinales'>" & dSegFin & "</ATRIBUTO>" & _
                                            "<ATRIBUTO ID='Capital'>" & dCapital & "</ATRIBUTO>" & _
                                            "<ATRIBUTO ID='FPG'>" & CDate(sFechaPago).ToString("yyyy/MM/dd") & "</ATRIBUTO>" & _
                                            "<ATRIBUTO ID='AMR'>" & "1" & "</ATRIBUTO>" & _
                                            "<ATRIBUTO ID='AMRS'>" & "1" & "</ATRIBUTO>" & _
                                            "<ATRIBUTO ID='REF'>" & "TERCEROS" & "</ATRIBUTO>"
                        ' Default flags, used only when the caller did not supply its own FLAGS
                        ' parameter.
                        sTotalOtrosConceptos = getFlagsDefecto(0, False)
                        ' In VB, CInt(True) is -1. Multiplying by -1 therefore sends 1 for True
                        ' and 0 for False.
                        sPagoTotalTerminos &= "<ATRIBUTO ID='PGTO'>" & CInt(bPGTO) * -1 & "</ATRIBUTO>" 'TRUE, EN REGILLA: SI - FALSE: NO

                        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FLAGS']") Is Nothing Then
                            ' InnerXml copies the caller's FLAGS child markup verbatim, not just
                            ' its text.
                            sPagoTotalTerminos &= "<ATRIBUTO ID=""FLAGS"">" & oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FLAGS']").InnerXml & "</ATRIBUTO>"
                        Else
                            sPagoTotalTerminos &= "<ATRIBUTO ID=""FLAGS"">" & sTotalOtrosConceptos & "</ATRIBUTO>"
                        End If
                        ' A caller-supplied PTOTAL element is forwarded whole, inside PARAMETROS.
                        If Not oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/PTOTAL") Is Nothing Then
                            sPagoTotalTerminos &= oXMLDocValores.SelectSingleNode("XMLVALORES/PARAMETROS/PTOTAL").OuterXml
                        End If
                        sPagoTotalTerminos &= "</PARAMETROS>"


                        ' The calculation reuses the caller's command and error variable. Its
                        ' result is reparsed into oXMLDocPrstmCert. Every read below assumes
                        ' PRESTAMO/SALDOSCORTE exists there, along with each attribute that is
                        ' named.
                        oXMLDocPrstmCert.LoadXml(get_OPrestamoPagoTrx(TUActivo, UActivo, aoStorage.VirtualURL, oXMLDocPrstm.OuterXml, sPagoTotalTerminos, oCmdEjecutar, lError, Nothing, Nothing, False).OuterXml)
                        ' Reset per loan so that, when IntAnticipados is absent, the previous
                        ' loan's value does not carry into this total.
                        dIntAnti = 0
                        agregarNodoInteresesAnticipados(oXMLDocPrstmCert, CInt(nodoLibranza.Attributes("Ctivo").InnerText))
                        Dim offNode As XmlNode = oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE")
                        If Not offNode.Attributes("IntAnticipados") Is Nothing Then dIntAnti = CDbl(offNode.Attributes("IntAnticipados").Value)
                        If Not oXMLDocValores Is Nothing Then
                            ' Taken from the caller's parameter document rather than from the
                            ' loan, and added to every loan's total.
                            dOtrosConceptosPagoTotal = getOtrosConceptosPagoTotal(oXMLDocValores, True)
                        End If
                        ' Sum of the cut-off balances plus anticipated interest and other
                        ' concepts. For example, SaldoCapital 1000, CuotaMes 200, IntFinales 10,
                        ' SegFinales 5, every other attribute 0, dIntAnti 30 and other concepts 15
                        ' give 1260. Adding the Double terms makes VB compute the sum as Double
                        ' before it is stored as Decimal. A missing or non-numeric attribute
                        ' throws.
                        Dim dTotal As Decimal = CDec(offNode.Attributes("SaldoCapital").Value) + CDec(offNode.Attributes("CXC").Value) + CDec(offNode.Attributes("CuotaMes").Value) + _
                            CDec(offNode.Attributes("IntFinales").Value) + CDec(offNode.Attributes("SegFinales").Value) + CDec(offNode.Attributes("SaldoFavor").Value) + _
                            CDec(offNode.Attributes("SaldoMora").Value) + CDec(offNode.Attributes("Aval").Value) + CDec(offNode.Attributes("SComplementarios").Value) + _
                            CDec(offNode.Attributes("GCobranza").Value) + dIntAnti + dOtrosConceptosPagoTotal

                        ' In ALDIA mode the computed sum is replaced by the Subtotal from
                        ' SALDOSCORTE. Trim and ToUpper let values such as "aldia " match.
                        If sModoPrestamo.Trim.ToUpper = "ALDIA" Then
                            dTotal = CDec(oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("Subtotal").Value.Trim)
                        End If


                        ' The total is written with Decimal's default string conversion, so the
                        ' decimal separator follows the current culture.
                        sCampoValoresLiquidacion &= "<VALOR LIBRANZA='" & oXMLDocPrstm.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText & "' VALOR='" & dTotal & "'/>"

                        ' Values are trimmed copies of the SALDOSCORTE attributes, except
                        ' ValorTotal, which is dTotal. Both FechaGeneracion and FechaLiquidacion
                        ' come from sFechaPago in yyyy/MM/dd format. CXCInteresesAnticipados is
                        ' read from IntAnticipados.
                        sXMLResp &= "<PRSTMSSaldosCertificacion IdKatios='" & nodoLibranza.Attributes("IdKatios").InnerText & "' IdPrestamo='" & nodoLibranza.Attributes("IdPrestamo").InnerText & "' Ctivo='" & nodoLibranza.Attributes("Ctivo").InnerText & "' FechaGeneracion='" & Format(CDate(sFechaPago), "yyyy/MM/dd") & "' SaldoCapital='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("SaldoCapital").Value.Trim & "' CXC='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("CXC").Value.Trim & "' CuotaMes='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("CuotaMes").Value.Trim & "' SaldoMora='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("SaldoMora").Value.Trim & "' IntFinales='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("IntFinales").Value.Trim & "' SegFinales='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("SegFinales").Value.Trim & "' Aval='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("Aval").Value.Trim & "' SComplementarios='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("SComplementarios").Value.Trim & "' GCobranza='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("GCobranza").Value.Trim & "' SaldoFavor='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("SaldoFavor").Value.Trim & "' OtrosDescuentos='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("OtrosDescuentos").Value.Trim & "' Subtotal='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("Subtotal").Value.Trim & "' SaldoCorriente='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("SaldoCorriente").Value.Trim & "' ValorTotal='" & dTotal & "' ValorMoraCapital='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("ValorMoraCapital").Value.Trim & "' ValorMoraIntereses='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("ValorMoraIntereses").Value.Trim & "' ValorMoraAval='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("ValorMoraAval").Value.Trim & "' ValorMoraSeguro='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("ValorMoraSeguro").Value.Trim & "' ValorMoraAporte='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("ValorMoraAporte").Value.Trim & "' SaldoCapitalCuotaMes='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("SaldoCapitalCuotaMes").Value.Trim & "' InteresTotal='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("InteresTotal").Value.Trim & "' CXCInteresesAnticipados='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem("IntAnticipados").Value.Trim & "' FechaLiquidacion='" & Format(CDate(sFechaPago), "yyyy/MM/dd") & "'"
                        ' Appends any product payment concept that is not already written and
                        ' exists in SALDOSCORTE. For example, a concept named Aval upper-cases to
                        ' AVAL, which is in the list, so it is skipped. A concept named Poliza
                        ' that SALDOSCORTE carries is appended as Poliza='value', untrimmed.
                        For Each nodoPTot As XmlNode In XMLPagoTotal.SelectNodes("PGTOTAL/PTOTAL")
                            If Not nodoPTot.Attributes("NOMBRE") Is Nothing Then
                                If Not listaDeClaves.Contains(nodoPTot.Attributes("NOMBRE").Value.Trim.ToUpper) AndAlso oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem(nodoPTot.Attributes("NOMBRE").Value) IsNot Nothing Then
                                    sXMLResp &= " " & nodoPTot.Attributes("NOMBRE").Value & "='" & oXMLDocPrstmCert.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.GetNamedItem(nodoPTot.Attributes("NOMBRE").Value).Value & "'"
                                End If
                            End If


                        Next
                        ' Closes the element; the concept attributes must be appended before this
                        ' point.
                        sXMLResp &= " />"

                        lSaldoLibranzas += dTotal

                        Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "prestamo_getCertificado: Generacion de estructura de certificado " & oXMLDocPrstm.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Salio")
                    Next
                Next
                ' Parsing the accumulated fragments acts as a well-formedness check. A malformed
                ' element throws here, and the catch then returns the empty element.
                oXMLDocXMLStringDocOriginal.LoadXml("<RESPUESTA>" & sXMLResp & "</RESPUESTA>")
                Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "prestamo_getCertificado: Generacion de estructura de certificados", "Salio")
                sCampoValoresLiquidacion &= "</VALORES>"
                ' The VALORES list is parsed the same way, so a bad entry also ends in the catch.
                oXMLDocSaldos.LoadXml(sCampoValoresLiquidacion)

                ' If no Prstms nodes were found, sXMLResp was never assigned and Nothing is
                ' returned.
                Return sXMLResp
            Else
                Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "prestamo_getCertificado: generacion de archivos ", "Error : El xml de prestamos se encuentra en vacío")
                ' The same empty element is returned for missing loans and for exceptions, so
                ' callers cannot tell the two apart from the return value alone.
                Return "<PRSTMSSaldosCertificacion/>"
            End If

        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "prestamo_getCertificado: generacion de archivos ", "Error : " & ex.Message)
            Return "<PRSTMSSaldosCertificacion/>"
        End Try
    End Function

#End Region

#Region "Agregar Prestamos Liquidaciones"

    ''' <summary>
    ''' Esta funcion crea un objeto con los datos del prestamo y los datos de la liquidacion y llama a la fcn que crea el registro
    ''' en la tabla PrstmsLiquidaciones las causales de la actualizacion o traslado
    ''' </summary>
    Public Sub agregarPrstmsLiquidacion(ByVal xmlDoc As XmlDocument, ByVal dValorLiq As Double, ByVal dFechaVenc As Date, ByVal sTipo As String, ByVal sXMLValores As String)
        Dim oPrestamoLiq As PrstmsLiquidaciones
        Try
            Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Entro a agregarPrstmsLiquidacion")
            oPrestamoLiq = New PrstmsLiquidaciones

            ' Any node that is missing leaves its property at the object's default. IdPrestamo and
            ' VCuotaTotal must be numeric for CDbl.
            If Not xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo") Is Nothing Then
                oPrestamoLiq.IDPrestamo = CDbl(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo").InnerText)
            End If

            ' These four values come straight from the caller, without validation.
            oPrestamoLiq.FechaVencimiento = dFechaVenc
            oPrestamoLiq.Tipo = sTipo
            oPrestamoLiq.Valor = dValorLiq
            oPrestamoLiq.XMLValores = sXMLValores

            If Not xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/NDoc") Is Nothing Then
                oPrestamoLiq.Ndoc = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/NDoc").InnerText
            End If
            If Not xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc") Is Nothing Then
                oPrestamoLiq.Tdoc = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/TDoc").InnerText
            End If
            If Not xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Ctivo") Is Nothing Then
                oPrestamoLiq.Ctivo = xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Ctivo").InnerText
            End If
            If Not xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal") Is Nothing Then
                oPrestamoLiq.ValorCuota = CDbl(xmlDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaTotal").InnerText)
            End If
            Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "LLamo a addPrstmLiquidacion")
            ' The XML result, or Nothing, returned by the insert is discarded. Failures are
            ' visible only in the trace.
            addPrstmLiquidacion(oPrestamoLiq)
            Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Fin agregarPrstmsLiquidacion")
        Catch ex As Exception
            ' Exceptions are traced and swallowed, so the caller receives no signal of failure.
            Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Error: Entro a Catch:" & ex.Message)
        End Try
    End Sub

    ''' <param name="oPrestamoLiq"></param>
    ''' <returns>Xml con el resultado</returns>
    ''' <remarks>
    ''' 11/01/2014 Crea registro en la tabla PrstmsLiquidaciones. 
    ''' In/Out: Ninguno
    ''' Tablas Accedidas: PrstmsLiquidaciones
    ''' Nombre SP: SP_Add_PRSTMSLiquidaciones
    ''' </remarks>
    Public Function addPrstmLiquidacion(ByVal oPrestamoLiq As PrstmsLiquidaciones) As XmlDocument
        ' The returned document is RESPUESTA/ERROR 0 on success, or ERROR with a DESCRIPCION on a
        ' failed insert. Nothing is returned when a transaction cannot be opened or an exception
        ' occurs.
        Dim xmlResp As XmlDocument 'Documento xml que contiene la respuesta del sp
        Dim oSql As GSQL 'Ojeto de conexion a la BD
        Dim oPrm As SqlParameter
        Dim oCmd As SqlCommand
        Dim xmlDatos As XmlDocument 'Documento xml temporal
        Dim oGlobales As Globales
        Dim sSQL As String
        Dim sCadConx As String
        Dim lError As Long
        Dim sError As String

        Try
            Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Inicio addPrstmLiquidacion")
            xmlResp = New XmlDocument
            xmlDatos = New XmlDocument
            ' The first insert goes to the main connection, gsConexion.
            oSql = New GSQL(gsConexion)
            oGlobales = Globales.GetInstance
            oPrm = New SqlParameter
            ' crearTransaccion returns a command that carries a transaction (committed or rolled
            ' back below), or Nothing when it fails.
            oCmd = oSql.crearTransaccion(lError, sError)

            If oCmd Is Nothing Then
                oSql.closeConnection()
                Return Nothing
            End If

            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.CommandText = "SP_Add_PRSTMSLiquidaciones" 'Nombre del sp
            'Se usa un objeto PRM por cada parametro que se envia al sp
            oPrm = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            ' The main insert is tagged with gsIdKatios; the second insert uses the literal
            ' ORIGINAR instead.
            oPrm.Value = gsIdKatios

            oPrm = oCmd.Parameters.Add("@IDPRESTAMO", SqlDbType.VarChar)
            ' IDPrestamo is a Double sent through a VarChar parameter, so SqlClient converts it to
            ' text.
            oPrm.Value = oPrestamoLiq.IDPrestamo

            oPrm = oCmd.Parameters.Add("@FECHAVENCIMIENTO", SqlDbType.Date)
            oPrm.Value = oPrestamoLiq.FechaVencimiento

            oPrm = oCmd.Parameters.Add("@TIPO", SqlDbType.VarChar)
            oPrm.Value = oPrestamoLiq.Tipo

            oPrm = oCmd.Parameters.Add("@VALOR", SqlDbType.Decimal)
            oPrm.Value = oPrestamoLiq.Valor

            ' The XML values travel as a Text parameter, with no length given.
            oPrm = oCmd.Parameters.Add("@XMLVALORES", SqlDbType.Text)
            oPrm.Value = oPrestamoLiq.XMLValores

            oPrm = oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
            oPrm.Value = oPrestamoLiq.Ndoc

            oPrm = oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
            oPrm.Value = oPrestamoLiq.Tdoc

            oPrm = oCmd.Parameters.Add("@CTIVO", SqlDbType.VarChar)
            oPrm.Value = oPrestamoLiq.Ctivo

            oPrm = oCmd.Parameters.Add("@VALORCUOTA", SqlDbType.Decimal)
            oPrm.Value = oPrestamoLiq.ValorCuota

            ' The return value is not inspected; success is judged only by lError.
            sSQL = CStr(oSql.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sError))

            'Asignacion de datos al documento xml response 
            If lError = 0 Then
                Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Insert PrstmsLiquidacion ")
                ' The main insert is committed before the second database is contacted. For
                ' example, if the ORIGINAR insert then fails, the main row stays and the response
                ' still reports the error.
                oCmd.Transaction.Commit()
                oSql.closeConnection()

                'Cadena de Conexion BD Original 
                sCadConx = getBDSYNCXNombre("ORIGINAR")
                If sCadConx <> "" Then

                    Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Cadena de conexión encontrada")


                    ' oSql and oCmd are replaced here, so the commit or rollback below acts on the
                    ' ORIGINAR transaction, not the main one.
                    oSql = New GSQL(sCadConx)

                    oCmd = oSql.crearTransaccion(lError, sError)

                    If oCmd Is Nothing Then
                        oSql.closeConnection()
                        Return Nothing
                    End If

                    oCmd.CommandType = CommandType.StoredProcedure
                    oCmd.CommandText = "SP_Add_PRSTMSLiquidaciones" 'Nombre del sp

                    'Se usa un objeto PRM por cada parametro que se envia al sp
                    oPrm = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    ' Rows written to the secondary database carry ORIGINAR as their IDKATIOS; the
                    ' other parameters repeat the main insert.
                    oPrm.Value = "ORIGINAR"

                    oPrm = oCmd.Parameters.Add("@IDPRESTAMO", SqlDbType.VarChar)
                    oPrm.Value = oPrestamoLiq.IDPrestamo

                    oPrm = oCmd.Parameters.Add("@FECHAVENCIMIENTO", SqlDbType.Date)
                    oPrm.Value = oPrestamoLiq.FechaVencimiento

                    oPrm = oCmd.Parameters.Add("@TIPO", SqlDbType.VarChar)
                    oPrm.Value = oPrestamoLiq.Tipo

                    oPrm = oCmd.Parameters.Add("@VALOR", SqlDbType.Decimal)
                    oPrm.Value = oPrestamoLiq.Valor

                    oPrm = oCmd.Parameters.Add("@XMLVALORES", SqlDbType.Text)
                    oPrm.Value = oPrestamoLiq.XMLValores

                    oPrm = oCmd.Parameters.Add("@NDOC", SqlDbType.VarChar)
                    oPrm.Value = oPrestamoLiq.Ndoc

                    oPrm = oCmd.Parameters.Add("@TDOC", SqlDbType.VarChar)
                    oPrm.Value = oPrestamoLiq.Tdoc

                    oPrm = oCmd.Parameters.Add("@CTIVO", SqlDbType.VarChar)
                    oPrm.Value = oPrestamoLiq.Ctivo

                    oPrm = oCmd.Parameters.Add("@VALORCUOTA", SqlDbType.Decimal)
                    oPrm.Value = oPrestamoLiq.ValorCuota


                    sSQL = CStr(oSql.sql_EjecutarProcedimientoXTransaccion(oCmd, lError, sError))


                Else
                    Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Error al obtener cadena de conexion")

                End If
                'Asignacion de datos al documento xml response 
                If lError = 0 Then
                    Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Insert PrstmsLiquidacion ")
                    ' The commit is guarded because, without a secondary connection, oCmd still
                    ' refers to the main transaction, which was already committed.
                    If sCadConx <> "" Then
                        oCmd.Transaction.Commit()
                        oSql.closeConnection()
                    End If
                    xmlResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Else
                    Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Error: Al Insertar PrstmsLiquidacion: " & sError)
                    ' The rollback undoes only the ORIGINAR insert; the main row was committed
                    ' earlier.
                    oCmd.Transaction.Rollback()
                    oSql.closeConnection()
                    ' DESCRIPCION is lError's digits immediately followed by sError's text, with
                    ' no separator.
                    xmlResp.LoadXml("<RESPUESTA><ERROR>" & CStr(10004) & "</ERROR><DESCRIPCION>" & CStr(lError) & sError & "</DESCRIPCION></RESPUESTA>")
                End If
                Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Fin addPrstmLiquidacion")
            Else
                Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Error: Al Insertar PrstmsLiquidacion: " & sError)
                ' The first insert failed, so the main transaction is rolled back and the
                ' secondary database is never contacted.
                oCmd.Transaction.Rollback()
                oSql.closeConnection()
                xmlResp.LoadXml("<RESPUESTA><ERROR>" & CStr(10004) & "</ERROR><DESCRIPCION>" & CStr(lError) & sError & "</DESCRIPCION></RESPUESTA>")
            End If
            Return xmlResp
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(TraceServiceCategory.AppMessage, "agregarPrstmsLiquidacion", "Error: Entro a Cath " & ex.Message)
            ' Exceptions return Nothing, the same value as a failed transaction, and are visible
            ' only in the trace.
            Return Nothing
        End Try
    End Function


#End Region
End Class
