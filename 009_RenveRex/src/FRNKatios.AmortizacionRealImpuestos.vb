' Builds a loan's real amortization schedule as XML and adjusts the tax values of individual
' installments. get_OPrestamoAmortizacionR reads ATRIBUTO parameters and loads the loan into a new
' PRSTSM. It asks that object for the schedule inside a database transaction, then recalculates
' current interest and dynamic concepts, and finally renames nodes and headers. The transaction is
' rolled back in Finally, so nothing written through it is kept. The two public tax helpers share
' getVAImpuestoConceptos, which looks up a withheld value for one installment in an "other
' concepts" document and returns -1 when there is none. The callers then overwrite ValorAPagar on
' the Impuesto nodes they receive.
Imports PrisaDex
Imports System.Data.SqlClient
Imports Microsoft.visualbasic
Imports System.Linq
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.HashAlgorithm
Imports mxparser


Partial Public Class FRNKatios

#Region "Rutinas para Prestamos"
    ''' <summary>
    ''' Returns the schedule XML, or an error response from Globales on any exception. sParametros
    ''' must be XML whose root holds ATRIBUTO elements keyed by ID. FPG, AMR and AMRS are required,
    ''' because a missing one throws and ends in the error response.
    ''' </summary>
    Function get_OPrestamoAmortizacionR(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal sParametros As String, ByVal sConfigPagos As String) As XmlDocument
        Dim xResp As New XmlDocument
        Dim xPrestamo As New XmlDocument
        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim g As Globales = Globales.GetInstance()
        Dim oPSM As PRSTSM
        Dim oParams As New SqlParameter

        Dim oXmlSql As XmlDocument

        Dim xmlSql As XmlDocument
        Dim xDatos As XmlNode
        Dim oNsql As XmlNode
        Dim sCondicion As String
        Dim sCampos As String
        Dim sqlCom As SqlCommand
        Dim sIdTrx As Long
        Dim sError As String

        Dim bConIntCorrientes As Boolean
        Dim bConDeudas As Boolean
        Dim bConMora As Boolean
        Dim bContIntMora As Boolean
        Dim bConSaldos As Boolean
        Dim xRtaEP As XmlDocument
        Dim blExtracto As Boolean = False
        Dim sCtivo As String

        Dim sAmRL As String = ""
        Dim blSUPAMORTI As Boolean
        Dim blVAD As Boolean = False
        Dim xmlPs As New XmlDocument
        blVAD = False
        Dim blSanciones As Boolean = True
        Dim sIdProyVenta As String

        Dim xCP As XmlDocument
        Dim sXCP As String
        Dim xFG As XmlDocument
        Dim sXFG As String
        Dim xConfPago As XmlDocument

        Try
            ' Every database call below uses this command and its transaction, including the
            ' product lookup and the interest recalculations.
            sqlCom = oGSQL.crearTransaccion(sIdTrx, sError)
            ' If no transaction can be opened, the function returns Nothing rather than an error
            ' document, so callers must handle both outcomes.
            If sqlCom Is Nothing Then
                oGSQL.closeConnection()

                Exit Function
            End If


            xmlPs.LoadXml(sParametros)
            blExtracto = False
            ' EXTRACTO text is converted implicitly to Boolean, so it must be a Boolean word or a
            ' number; any other text throws and is reported as error 10003.
            If Not xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']") Is Nothing Then blExtracto = xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='EXTRACTO']").InnerText
            blSUPAMORTI = False
            If Not (xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']") Is Nothing) Then
                ' AMORTI enables the flag only when its trimmed text is exactly "1".
                If (xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMORTI']").InnerText.Trim.Equals("1")) Then
                    blSUPAMORTI = True
                End If
            End If

            blVAD = False
            If Not xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VALORESVENTA']") Is Nothing Then
                ' Sale values are enabled only by "TRUE" in any letter case. IDPROYVENTA is read
                ' only in that case, and a blank one stays empty.
                If xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VALORESVENTA']").InnerText.Trim.ToUpper.Equals("TRUE") Then
                    blVAD = True
                    sIdProyVenta = String.Empty
                    If Not xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDPROYVENTA']") Is Nothing Then
                        If Not xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDPROYVENTA']").InnerText.Trim.Equals(String.Empty) Then
                            sIdProyVenta = xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='IDPROYVENTA']").InnerText.Trim
                        End If
                    End If
                End If
            End If
            'Aqui creo una nueva instancia de puestamo, ya que debo recalcular los valores finales, si se utilizaria PTrxCartera se hubieran recalculado los valores finales y se creada una nueva versión
            oPSM = New PRSTSM(Me.gsIdKatios, sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage, xDoc, False, True, "", "", "", Me.loParametros, blVAD, sIdProyVenta)
            Dim dFechaAmortizacion As Date
            Dim aplicarInteresesMora As Boolean
            ' CDate and CBool throw when FPG, AMR or AMRS is absent or unreadable, which sends
            ' control to the error response.
            dFechaAmortizacion = CDate(xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText)
            bConDeudas = CBool(xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMR']").InnerText)
            bConMora = CBool(xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='AMRS']").InnerText)
            ' Late interest is applied by default; only a SANCIONES flag with an APLICA attribute
            ' can change that.
            aplicarInteresesMora = True

            xFG = New XmlDocument
            If Not (xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing) Then
                Dim bSanciones As Boolean = False
                xFG.LoadXml(xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                Dim xNodoSancion As XmlNode
                ' SANCIONES is looked up both directly under ATRIBUTO and nested inside a FLAGS
                ' element. When both exist, the nested one is read second and its APLICA value
                ' wins.
                xNodoSancion = xFG.SelectSingleNode("ATRIBUTO/FLAG[@NOMBRE='SANCIONES']")
                If Not (xNodoSancion Is Nothing) Then
                    bSanciones = True
                    aplicarInteresesMora = CBool(xNodoSancion.Attributes("APLICA").Value)
                End If
                xNodoSancion = xFG.SelectSingleNode("ATRIBUTO/FLAGS/FLAG[@NOMBRE='SANCIONES']")
                If Not (xNodoSancion Is Nothing) Then
                    bSanciones = True
                    aplicarInteresesMora = CBool(xNodoSancion.Attributes("APLICA").Value)
                End If
            End If
            xCP = New XmlDocument
            ' A malformed payment configuration string is ignored, which leaves xCP as an empty
            ' document.
            Try
                If Not sConfigPagos = String.Empty Then
                    xCP.LoadXml(sConfigPagos)
                End If
            Catch ex As Exception

            End Try

            Dim xFG2 As New XmlDocument
            If Not sXFG Is Nothing Then
                If Not sXFG = "" Then
                    xFG2.LoadXml(sXFG)
                Else
                    If Not (xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing) Then
                        Dim r2 As New XmlDocument

                        r2.LoadXml(xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                        Dim sFXML As String = ""
                        Dim x1 As XmlNode
                        ' Only FLAG elements directly under the FLAGS attribute are copied into a
                        ' new FLAGS root.
                        For Each x1 In r2.SelectNodes("ATRIBUTO/FLAG")
                            sFXML += x1.OuterXml
                        Next
                        xFG2.LoadXml("<FLAGS>" + sFXML + "</FLAGS>")
                        sXFG = xFG2.OuterXml
                    End If
                End If
            Else

                If Not (xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']") Is Nothing) Then
                    Dim r2 As New XmlDocument

                    r2.LoadXml(xmlPs.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']").OuterXml)
                    Dim sFXML As String = ""
                    Dim x1 As XmlNode

                    ' Without a FLAGS attribute, xFG2 stays an empty document and is still passed
                    ' to the schedule routine.
                    For Each x1 In r2.SelectNodes("ATRIBUTO/FLAG")
                        sFXML += x1.OuterXml
                    Next
                    xFG2.LoadXml("<FLAGS>" + sFXML + "</FLAGS>")
                    sXFG = xFG2.OuterXml
                End If
            End If
            xPrestamo = New XmlDocument

            ' PVAR loans use the V2 schedule routine. Every other loan type uses the other
            ' routine, which takes two extra arguments.
            Select Case oPSM.IdTipoPrestamo
                Case "PVAR"
                    xPrestamo = oPSM.getAmortizacionRealTrxV2(bConDeudas, bConMora, dFechaAmortizacion, sqlCom, xFG2, aplicarInteresesMora, Nothing, blExtracto, False, blSUPAMORTI, Nothing, True)
                Case Else
                    xPrestamo = oPSM.getAmortizacionRealTrx(bConDeudas, bConMora, dFechaAmortizacion, sqlCom, xFG2, aplicarInteresesMora, Nothing, blExtracto, False, blSUPAMORTI, Nothing, True, Nothing, False)
            End Select

            '**************************
            'Recalcular la Amortizacion, el ajuste de centavos;

            Dim iCuotaInicio As Integer = 1
            Dim dFItmp As Date
            Dim dFechaFinal As Date

            ' Recalculation starts at the number of paid installments, but never below 1. With 0
            ' or 1 paid it starts at 1. With 5 paid it starts at 5, and dFechaFinal becomes five
            ' months after the loan's initial date.
            If oPSM.PRSTMSSALDOS.Cpagadas > 1 Then
                iCuotaInicio = oPSM.PRSTMSSALDOS.Cpagadas
            End If
            dFechaFinal = oPSM.FechaInicial.AddMonths(iCuotaInicio)


            ' Recalculyoar interes corriente para cuenta darle datos de control
            If xConfPago Is Nothing Then
                ' The product is fetched through the same transaction only when the loan object
                ' has not loaded it yet. The xAPLPago attribute of its first row holds the payment
                ' configuration XML.
                If oPSM.XProductoO Is Nothing Then oPSM.XProductoO = empresa_DProductosxFondoTrx(oPSM.Producto, sqlCom)
                If Not (oPSM.XProductoO Is Nothing) Then
                    xConfPago = New XmlDocument
                    xConfPago.LoadXml(oPSM.XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
                End If
            End If

            ' Usury handling stays off unless the PAGOS root carries a USURA attribute. The
            ' comparison trims and ignores case, so " aplica " also enables it.
            Dim aplUsuraGest As String = "NOAPLICA"


            If Not (xConfPago Is Nothing) Then
                If Not xConfPago.SelectSingleNode("PAGOS").Attributes("USURA") Is Nothing Then
                    aplUsuraGest = xConfPago.SelectSingleNode("PAGOS").Attributes("USURA").Value
                End If
            End If

            If aplUsuraGest.ToUpper.Trim = "APLICA" Then
                ' The usury pass runs first. The regular interest pass always runs afterwards on
                ' the same xPrestamo document.
                calcularInteresesCSMetodologiaUsura(xPrestamo, xmlPs, iCuotaInicio, dFechaFinal, oPSM, sqlCom)
            End If
            calcularInteresesCS(xPrestamo, xmlPs, iCuotaInicio, dFechaFinal, oPSM, sqlCom)
            ' Dynamic concepts are calculated only after both interest passes.
            calcularConceptosDinamicos(xPrestamo, xmlPs, oPSM)
            '*****************
            Trace.we7Trace.GetInstance.escribir(1, "Libranza " & oPSM.Ctivo, "get_OPrestamoPagoTrx Reemplazar Nombres Inicio")

            ' Renaming comes last, once all values are in the document.
            reemplazarNombres(xPrestamo)
            reemplazarNombresEncabezados(xPrestamo)
            Return xPrestamo
        Catch ex As Exception
            ' Any failure, including missing required parameters, becomes an error response with
            ' code 10003 and the exception message.
            Return g.ArmarRtaError("10003", ex.Message)
        Finally
            If Not sqlCom Is Nothing Then
                ' Whenever the transaction is still bound to a connection, it is rolled back, so
                ' no change made through sqlCom here is committed. The connection is closed in
                ' either case.
                If Not sqlCom.Transaction Is Nothing AndAlso Not sqlCom.Transaction.Connection Is Nothing Then sqlCom.Transaction.Rollback()
                oGSQL.closeConnection()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Sums only the Impuesto nodes marked Descontado='1'. Before adding each one, it replaces that
    ''' node's ValorAPagar with the withheld value from xmlOtrosConceptos when one exists for that
    ''' charge and installment. The installment node is modified in place, and any error returns 0.
    ''' </summary>
    Public Function getImpuestos(ByVal xNodeCuota As XmlNode, ByVal xmlOtrosConceptos As XmlDocument, ByVal iCuotaAPagar As Integer) As Double
        Try
            Dim dTotalImp As Double = 0
            Dim dVal As Double = 0
            For Each xNodoI As XmlNode In xNodeCuota.SelectNodes("Impuesto[@Descontado='1']")
                dVal = getVAImpuestoConceptos(xNodoI.Attributes.ItemOf("Cargo").Value, xmlOtrosConceptos, iCuotaAPagar)
                If Not dVal = -1 Then xNodoI.Attributes.ItemOf("ValorAPagar").Value = dVal
                ' The running total is rounded to whole units at each step. ValorAPagar values
                ' 100.4 then 200.4 give 100, then 300.
                dTotalImp = Math.Round(dTotalImp + xNodoI.Attributes.ItemOf("ValorAPagar").Value, 0)
            Next
            Return dTotalImp
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Searches Cuota elements whose No equals the installment number for an attribute named "Ret-"
    ''' plus the charge name. The match trims and ignores case, so charge "IVA" matches "Ret-iva".
    ''' Returns -1 when the document is Nothing, no installment matches or no attribute matches, so
    ''' callers treat -1 as "not found".
    ''' </summary>
    Private Function getVAImpuestoConceptos(ByVal sNombreCargo As String, ByVal xmlOtrosConceptos As XmlDocument, ByVal iCuotaAPagar As Integer) As Double
        Dim dVAImpuesto As Double = -1
        Dim existeImpuesto As Boolean = False
        If Not xmlOtrosConceptos Is Nothing Then
            ' The node count is converted to Boolean, so the loop runs only when at least one
            ' Cuota has that number.
            If xmlOtrosConceptos.SelectNodes("/Cuotas/Cuota[@No='" & iCuotaAPagar & "']").Count Then
                For Each xNodoCuota In xmlOtrosConceptos.SelectNodes("/Cuotas/Cuota[@No='" & iCuotaAPagar & "']")
                    For Each atributo As XmlAttribute In xNodoCuota.Attributes
                        If atributo.Name.Contains("Ret-") AndAlso atributo.Name.Replace("Ret-", "").Trim.ToUpper = sNombreCargo.Trim.ToUpper Then
                            dVAImpuesto = atributo.Value
                            Exit For
                        End If
                        If Not dVAImpuesto = -1 Then
                            Exit For
                        End If

                    Next

                Next
            End If
        End If
        Return dVAImpuesto
    End Function
    ''' <summary>
    ''' Returns the OuterXml of every Impuesto node in the installment, discounted or not,
    ''' concatenated in document order. A node that has a withheld value gets that value plus
    ''' Retomado="1" before it is serialized. On error it returns an empty string and discards the
    ''' nodes gathered so far.
    ''' </summary>
    Public Function getImpuestosNodos(ByVal xNodeCuota As XmlNode, ByVal xmlOtrosConceptos As XmlDocument, ByVal iCuotaAPagar As Integer) As String
        Try
            Dim sNodos As String = ""
            Dim dTotalImp As Double = 0
            For Each xNodoI As XmlNode In xNodeCuota.SelectNodes("Impuesto")
                Dim dVal As Double = getVAImpuestoConceptos(xNodoI.Attributes.ItemOf("Cargo").Value, xmlOtrosConceptos, iCuotaAPagar)
                If (Not dVal = -1) Then
                    xNodoI.Attributes.ItemOf("ValorAPagar").Value = dVal
                    ' The attribute is created by the installment's own document, so it can be
                    ' appended to a node of that document.
                    Dim atr As XmlAttribute = xNodeCuota.OwnerDocument.CreateAttribute("Retomado")
                    atr.Value = 1
                    xNodoI.Attributes.Append(atr)
                End If
                sNodos += xNodoI.OuterXml
            Next
            Return sNodos
        Catch ex As Exception
            Return ""
        End Try

    End Function
#End Region


End Class
