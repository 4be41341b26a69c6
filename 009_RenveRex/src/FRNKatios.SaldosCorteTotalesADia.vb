Imports System.Data.SqlClient
Imports System.Xml
Imports PrisaDex
Imports System.Web.Services
Imports System.Math
Imports Fachada

Partial Public Class FRNKatios

    Private Function saldosCorteTotalesADia(ByVal xDocPrestamo As XmlDocument, ByVal FechaCorte As Date, ByVal oPrestamo As PRSTSM, Optional ByVal xAmortizacion As XmlDocument = Nothing, Optional sParametros As String = "", Optional sFlags As String = "", Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing) As String
        'Aunque mapear el xml y guardarlo como objetos es lento,  lo vamos a hacer de todas maneras para llevar la bateria de pruebas
        Dim xAmort As New XmlDocument
        Dim bManual As Boolean = False
        Dim bConCobrosPendientes As Boolean = True
        Dim xListaDatos As New XmlDocument
        Dim xdParams As New XmlDocument
        Dim xConsultaMaestra As New XmlDocument

        Dim oCapa As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance
        Dim oParametro As New SqlClient.SqlParameter
        Dim xmlDocumentoConfiguracion As New XmlDocument

        'Se agrego para depurar el tema de los saldos con 2 decimales
        Dim sMCVencConSeguros As String = String.Empty
        Dim xdParamsConf As New XmlDocument
        Dim bValoresAlDia As Boolean = False ' variable para saber que valores son los que viene para cargar los saldos o del extracto o de una amortizacion al dia
        Dim bCarteraVencidaYCorrientePagarSeguros As Boolean = True
        Dim xParametro As New XmlDocument

        Dim sSaldosCorte As String = ""

        'Contador para validar que no se salta los pagos realizados parciales
        Dim bEncontroParcial As Boolean = False
        'Variable para guardar el saldo de Capital
        Dim dValor As Decimal = 0
        'Variable para guardar el valor de cuotas corrientes
        Dim dValorCuotasVigentes As Decimal = 0


        'Se carga el xml de parametros enviado por el usuario para configurar el llamado de next
        If sFlags.Trim <> "" Then xParametro.LoadXml(sFlags)

        'Se carga el xml de empresa
        xmlDocumentoConfiguracion = Me.empresa_Configuracionv2()

        'Identificar que parametros de configuracion
        Dim xNodoDocumento As XmlNode
        ' The configuration must contain /RESPUESTA/katios, otherwise the next line throws.
        xNodoDocumento = xmlDocumentoConfiguracion.SelectSingleNode("/RESPUESTA/katios")
        'Parametros para boton Pagos, permite realizar un abono sobre alguna cuota y escoger realizar un pago parcial a pagare solamente
        If xNodoDocumento.Attributes("XMLConfigPagos") IsNot Nothing Then
            ' The declaration is prepended so the attribute text, which must hold a single root
            ' element, loads as a whole document.
            sMCVencConSeguros = "<?xml version=""1.0"" encoding=""iso-8859-1""?>" & Trim(xNodoDocumento.Attributes("XMLConfigPagos").InnerText)
            xdParamsConf.LoadXml(sMCVencConSeguros)

            If xdParamsConf.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']") IsNot Nothing Then
                bCarteraVencidaYCorrientePagarSeguros = CBool(xdParamsConf.DocumentElement.SelectSingleNode("CONFIG[@CODIGO='MCVENC']").Attributes.GetNamedItem("VALOR").Value)
            End If
        End If


        ' sParametros defaults to an empty string, which LoadXml rejects, so callers must always
        ' pass a parameters document.
        xdParams.LoadXml(sParametros)

        'el cargue del saldo de corte incluye los valores de extracto (Si esta activo) o los valores del dia

        If xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']") IsNot Nothing Then
            bValoresAlDia = CBool(xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']").InnerText)
        End If
        If xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']") IsNot Nothing Then
            bManual = CBool(xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MANUAL']").InnerText)
        End If

        ' FPG, AMR and AMRS are required. A missing node throws here because this method has no
        ' Try. CBool accepts "True"/"False" or numeric text.
        Dim dFechaPagoReal As Date = xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim bAMR As Boolean = CBool(xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText)
        Dim bAMRS As Boolean = CBool(xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText)
        Dim iCantidadCuotas As Integer = -1

        'Verificamos el indicador de las cuotas a CXC con caidas

        If xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']") IsNot Nothing AndAlso IsNumeric(xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText) Then
            iCantidadCuotas = CInt(xdParams.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SCUOTA']").InnerText)
        End If

        xAmort = oPrestamo.getAmortizacionRealTrx(bAMR, bAMRS, dFechaPagoReal, oCmdEjecutar, xParametro, bConCobrosPendientes, Nothing, True, bManual, False, Nothing, True, Nothing, False)

        ' 2009-01-23 ED-364 Anexar desglose de saldos de capital
        'Se quita la variable dSaldoCorteVencido que no tenia uso

        For Each nodo As XmlNode In xAmort.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota")
            ' This test runs before the date check below, so the installment that sets the flag is
            ' not added itself. Only installments after it, in status 2 or 5, add their CuotaTotal
            ' to the SaldoFavor total.
            If bEncontroParcial AndAlso (nodo.Attributes("Estado").Value.Trim() = "2" Or nodo.Attributes("Estado").Value.Trim() = "5") Then dValorCuotasVigentes += CDec(nodo.Attributes("CuotaTotal").Value)
            ' The window is one month back from the payment date, both ends included. For a due
            ' day of 15 with payment on the 10th of the next month, the installment matches; on
            ' the 20th it does not. If several match, the last one wins; if none match,
            ' SaldoCapital and SaldoFavor stay 0.
            If CDate(nodo.Attributes("FechaVencimiento").Value) <= dFechaPagoReal AndAlso CDate(nodo.Attributes("FechaVencimiento").Value).AddMonths(+1) >= dFechaPagoReal Then
                dValor = CDec(nodo.Attributes("Saldo").Value)
                bEncontroParcial = True
            End If
        Next

        sSaldosCorte = "<SALDOSCORTE"

        ' Apostrophes are stripped because every attribute is delimited by single quotes.
        sSaldosCorte &= " Libranza='" + oPrestamo.Descripcion.TrimEnd.Replace("'", "").Replace("&", "&amp;").Replace("<", "&lt;") + "'"

        sSaldosCorte &= " OtrosConceptos='" & 0 & "'"

        sSaldosCorte &= " Documento='" & oPrestamo.NDoc & "'" 'documento para el pagare SAlCorte
        ' Math.Round with no mode rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. Rounding
        ' to 0 decimals keeps any decimal separator out of the text.
        sSaldosCorte &= " SaldoCapital='" & Round(dValor, 0) & "'"
        sSaldosCorte &= " InteresTotal='" & Round(0, 0) & "'"
        sSaldosCorte &= " ValorTotalMoraCapital='" & Round(0, 0) & "'"
        sSaldosCorte &= " ValorTotalMora='" & Round(0, 0) & "'"
        sSaldosCorte &= " ValorMoraCapital='" & 0 & "'"
        sSaldosCorte &= " ValorMoraIntereses='" & 0 & "'"
        sSaldosCorte &= " ValorMoraSeguro='" & 0 & "'"
        sSaldosCorte &= " ValorMoraAporte='" & 0 & "'"
        sSaldosCorte &= " ValorMoraAval='" & 0 & "'"
        sSaldosCorte &= " CXC='" & "0" & "'"
        sSaldosCorte &= " CuotaMes='" & Round(0, 0) & "'"
        sSaldosCorte &= " SaldoMora='" & Round(0, 0) & "'"
        sSaldosCorte &= " SaldoCapitalCuotaMes='" & 0 & "'"
        sSaldosCorte &= " IntFinales='" & "0" & "'" 'interes Final
        sSaldosCorte &= " SegFinales='" & "0" & "'" 'Seguro Final
        sSaldosCorte &= " OtrosDescuentos='" & "0" & "'" 'Otros descuentos de aplicación directa
        sSaldosCorte &= " Aval='" & Round(0, 0) & "'"
        sSaldosCorte &= " DEVOLUCIONAVAL='" & Round(0, 0) & "'"
        sSaldosCorte &= " SComplementarios='" & Round(0, 0) & "'"
        sSaldosCorte &= " GCobranza='" & Round(0, 0) & "'"
        sSaldosCorte &= " Subtotal='" & Round(0, 0) & "'"
        sSaldosCorte &= " SaldoCorriente='" & Round(0, 0) & "'" 'Creado   2008-03-03  >*| Invocados desde frmNegocio.aspx por Enter. QR-35
        sSaldosCorte &= " ValorTotal='" & Round(0, 0) & "'" 'Creado   2008-03-03  >*| Invocados desde frmNegocio.aspx por Enter. QR-35 Actualizados mediante uso del xml
        ' This date comes from the loan start plus one month, not from the schedule. "/" in the
        ' format is replaced by the current culture's date separator.
        sSaldosCorte &= " FechaVencimiento='" & Format(CDate(oPrestamo.FechaInicial.AddMonths(1)), "yyyy/MM/dd") & "'"
        sSaldosCorte &= " SaldoFavor='" & Round(dValorCuotasVigentes, 0) & "'>"
        sSaldosCorte &= "</SALDOSCORTE>"

        Return sSaldosCorte
    End Function


    Public Function getVencida(ByVal xAmortizacion As XmlDocument) As Boolean
        Try
            ' Any installment in status 3 counts as overdue. A null or unexpected document falls
            ' into the Catch and reads as not overdue.
            If xAmortizacion.SelectSingleNode("/PRESTAMO/AmortizacionAlDia/Cuota[@Estado='3']") IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getOtrosConceptosPagoTotal(ByVal xParametros As XmlDocument, ByVal bVieneConNodoAdicional As Boolean) As Double
        Try
            Trace.we7Trace.GetInstance.escribir(1, "getOtrosConceptosPagoTotal", "Entro a getOtrosConceptosPagoTotal")

            Dim dValorConceptos As Double = 0
            Dim sNodo_FO As String = ""
            Dim xAtributo As XmlAttribute
            If bVieneConNodoAdicional Then sNodo_FO = "/XMLVALORES"
            If xParametros.SelectSingleNode(sNodo_FO & "/PARAMETROS/PTOTAL/PTOTAL") IsNot Nothing Then
                ' With the flag set, the root must be XMLVALORES. The attributes are read from a
                ' PTOTAL element nested inside another PTOTAL.
                For Each xAtributo In xParametros.SelectSingleNode(sNodo_FO & "/PARAMETROS/PTOTAL/PTOTAL").Attributes
                    If xAtributo IsNot Nothing AndAlso IsNumeric(xAtributo.Value) Then
                        ' Non-numeric attributes are skipped. The text-to-Double conversion uses
                        ' the current culture, as IsNumeric does.
                        dValorConceptos += xAtributo.Value
                    End If
                Next
            End If
            Trace.we7Trace.GetInstance.escribir(1, "getOtrosConceptosPagoTotal", "Salio de getNodoOtrosConceptos Exitosamente con valor:" & dValorConceptos)
            Return dValorConceptos

        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "getOtrosConceptosPagoTotal", "Error Exception: " & ex.Message)
            ' A failure returns 0, the same as having no charges, so only the trace tells them
            ' apart.
            Return 0.0

        End Try
    End Function

    Public Function getNodoOtrosConceptos(ByVal xParametros As XmlDocument, ByVal bVieneConNodoAdicional As Boolean) As String
        Try
            Trace.we7Trace.GetInstance.escribir(1, "getNodoOtrosConceptos", "Entro a getNodoOtrosConceptos")
            ' The leading space lets the result be appended straight after an element name as
            ' attributes. No charges gives " ", while an error gives "".
            Dim sNodoRetorno As String = " "
            Dim sNodo_FO As String = ""
            Dim xAtributo As XmlAttribute
            If bVieneConNodoAdicional Then sNodo_FO = "/XMLVALORES"
            If xParametros.SelectSingleNode(sNodo_FO & "/PARAMETROS/PTOTAL/PTOTAL") IsNot Nothing Then
                For Each xAtributo In xParametros.SelectSingleNode(sNodo_FO & "/PARAMETROS/PTOTAL/PTOTAL").Attributes
                    If xAtributo IsNot Nothing AndAlso IsNumeric(CStr(xAtributo.Value)) Then
                        ' Only numeric values reach this point, so no value can contain the quote
                        ' that closes the attribute.
                        sNodoRetorno = sNodoRetorno & xAtributo.Name & "= '" & xAtributo.Value & "' "
                    End If
                Next
            End If
            Trace.we7Trace.GetInstance.escribir(1, "getNodoOtrosConceptos", "Salio de getNodoOtrosConceptos Exitosamente con valor:" & sNodoRetorno)
            Return sNodoRetorno
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "getNodoOtrosConceptos", "Error Exception: " & ex.Message)
            Return ""
        End Try
    End Function
End Class
