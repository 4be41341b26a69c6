' Applies an extra payment to the capital of the loan held in oPrstm, under the method where
' interest is figured on the paid amount. abonoACapitalMetInteresAbono counts the days since the
' current installment's cut date and derives an interest part. With bAplicaCXC it books that
' interest as a receivable, built by generarXMLConceptosCXC and sent to
' oNegocio.procesarGenCXPCXC. Otherwise it takes the interest out of the payment as paid interest.
' The rest posts as concept 5003 capital, lowers SaldoCapital, runs oPrstm.procesar and appends to
' the class-level sEncabezado, with every outcome returned as a RESPUESTA document (ERROR 0 or
' 1009).
Option Strict Off
Imports System.Xml
Imports PrisaDex
Imports System.Data.SqlClient

Partial Public Class ABCuotas
    Implements MetodPago

#Region "Metodologias de abono"
#Region "InteresAbono"

    ''' <summary>
    ''' dValorPago is ByRef and is set to 0 once the capital has been posted, so the caller can see
    ''' the payment was used up. lError carries the numeric failure code alongside the returned XML.
    ''' </summary>
    Public Function abonoACapitalMetInteresAbono(ByRef lError As Long, ByRef dValorPago As Double, ByVal dFechaPago As Date, ByVal oNegocio As FRNKatios, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal lIdiario As Long, ByVal bAplicaCXC As Boolean, Optional ByVal sTipoFormula As String = "NORMAL") As XmlDocument
        Dim dias As Integer
        Dim oXRes As System.Xml.XmlDocument = New XmlDocument
        Dim sNSCntaXc As String
        Dim sNCntaXc As String
        Dim sCtivoFondoCapital As String
        Dim dValorCXC As Double = 0
        Dim sConfCalculoFinanciero As String
        Dim dFechaCorte As Date
        Dim dMontoInt As Decimal = 0.0
        Dim oDay360 As New Days360
        Dim sTCUENTACXC As String = "AC"
        Dim oXMLValoresCXC As XmlDocument = New XmlDocument

        Try
            Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", " Entro")
            ' The cut date is the start date moved forward one month per paid installment, for
            ' example start 15 Jan with 3 paid installments gives 15 Apr.
            dFechaCorte = oPrstm.FechaInicial.AddMonths(oPrstm.PRSTMSSALDOS.Cpagadas)
            sConfCalculoFinanciero = oNegocio.getConfiguracionCalculoFinanciero()
            ' FINANCIERO counts days on a 360-day basis through Days360, and every other setting
            ' counts calendar days. dias stays 0 when the payment date is on or before the cut
            ' date.
            Select Case sConfCalculoFinanciero.Trim().ToUpper
                Case "LINEAL"
                    If DateDiff(DateInterval.Day, dFechaCorte, dFechaPago) > 0 Then
                        dias = DateDiff(DateInterval.Day, dFechaCorte, dFechaPago)
                    End If
                Case "FINANCIERO"
                    If oDay360.Days360(dFechaCorte, dFechaPago, True) > 0 Then
                        dias = oDay360.Days360(dFechaCorte, dFechaPago, True)
                    End If
                Case Else
                    If DateDiff(DateInterval.Day, dFechaCorte, dFechaPago) > 0 Then
                        dias = DateDiff(DateInterval.Day, dFechaCorte, dFechaPago)
                    End If
            End Select

            Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", " Calculo de días: " & dias)
            Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", " Entro por configuración " & sConfCalculoFinanciero.Trim().ToUpper)

            If bAplicaCXC Then
                ' Interest is the monthly rate divided by 30, times the days, applied to the
                ' payment itself, for example 1,000,000 at 2% over 15 days gives 10,000.
                ' dValorPago is not reduced, so the whole amount still goes to capital below.
                dValorCXC = Math.Round(dValorPago * oPrstm.Interes / 100 / 30 * dias, oPrstm.loParametros.Decimales)
                Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", " Valor de la CXC en abono a capital metodologia InteresAbono" & dValorCXC)
                oXMLValoresCXC = CType(generarXMLConceptosCXC("CXC", dValorCXC, sTCUENTACXC), Xml.XmlDocument)
                ' generarXMLConceptosCXC returns Nothing only when building the document throws.
                If oXMLValoresCXC Is Nothing Then
                    lError = 99
                    oXRes = New XmlDocument
                    oXRes.LoadXml("<RESPUESTA> <ERROR>1009</ERROR> <DESCRIPCION>ERROR AL CARGAR INFORMACION PARA GENERAR CXC</DESCRIPCION>  </RESPUESTA>")
                    Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", "salio: ERROR AL CARGAR INFORMACION PARA GENERAR CXC ")
                    Return oXRes
                End If
                ' Gives the loan a new ADetalle before the receivable is processed.
                oPrstm.oDetalle = New ADetalle
                oNegocio.OCPrestamo = oPrstm
                oNegocio.procesarGenCXPCXC(dFechaPago, oPrstm.TDUsuarioActivo, oPrstm.NDUsuarioActivo, oPrstm.UrlStorage, Nothing, oCmdEjecutar, lError, "", oPrstm.Empresa, oPrstm.TDocEmpresa, "", dFechaPago, "", "", oXMLValoresCXC.OuterXml(), True)
                If lError <> 0 Then
                    Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", " Error al generar CXCCXP ")
                    oXRes = New XmlDocument
                    oXRes.LoadXml("<RESPUESTA> <ERROR>1009</ERROR> <DESCRIPCION> Error al generar CXCCXP </DESCRIPCION>  </RESPUESTA>")
                    Return oXRes
                End If


            Else
                Select Case sTipoFormula.Trim().ToUpper
                    Case "NORMAL"
                        ' Treats the payment as capital plus its own interest, for example
                        ' 1,020,000 at 2% over 30 days gives 1,020,000 / 1.02 = 1,000,000 capital
                        ' and 20,000 interest.
                        dMontoInt = CDec(dValorPago / (1 + oPrstm.Interes / 100 / 30 * dias))
                        dValorCXC = dValorPago - dMontoInt
                    ' Daily interest comes from the capital balance spread over the real length of
                    ' the current installment month, then is capped at the payment. For example,
                    ' 3,000,000 at 2% is 60,000 a month, which over a 30-day month is 2,000 a day,
                    ' so 10 days gives 20,000. Any other formula name, or a date not past the cut,
                    ' leaves dValorCXC at 0.
                    Case "DIASCAUSADOS"
                        'si el interes proporcional ya se pago no genere mas interes lo que se pague se le abona a capital
                        If DateDiff(DateInterval.Day, oPrstm.FechaInicial.AddMonths(oPrstm.PRSTMSSALDOS.Cpagadas), dFechaPago) > 0 Then
                            Dim dInteresMes As Double
                            Dim dInteresDiaCuota As Double
                            dInteresMes = oPrstm.Interes / 100 * oPrstm.PRSTMSSALDOS.SaldoCapital
                            dInteresDiaCuota = dInteresMes / DateDiff(DateInterval.Day, oPrstm.FechaInicial.AddMonths(oPrstm.PRSTMSSALDOS.Cpagadas), oPrstm.FechaInicial.AddMonths(oPrstm.PRSTMSSALDOS.Cpagadas + 1))
                            dValorCXC = dInteresDiaCuota * DateDiff(DateInterval.Day, oPrstm.FechaInicial.AddMonths(oPrstm.PRSTMSSALDOS.Cpagadas), dFechaPago)
                            dValorCXC = Math.Min(dValorCXC, dValorPago)
                        End If
                End Select
                ' The interest part is added to IPAGADO and recorded as a debit, then removed from
                ' the amount that reaches capital.
                oPrstm.PRSTMSSALDOS.IPAGADO += dValorCXC
                oPrstm.oDetalle.addValor("IPAGADO", "DB", dValorCXC, "", dValorCXC, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                dValorPago = dValorPago - dValorCXC
            End If

            ' The fund setting is read as "account-subaccount". A value without a hyphen or with
            ' non-numeric parts throws and ends in the generic error.
            sCtivoFondoCapital = oNegocio.get_CtivoFondo("5003", oCmdEjecutar, lError)

            sNCntaXc = CLng(sCtivoFondoCapital.Split("-"c)(0))
            sNSCntaXc = CLng(sCtivoFondoCapital.Split("-"c)(1))
            ' idEncabezado is a counter shared with the class and numbers each accounting header
            ' entry.
            idEncabezado += 1
            oPrstm.oDetalle.addEValor(idEncabezado, "5003", dValorPago, CDec(dValorPago), oPrstm.PRSTMSSALDOS.Cpagadas, "ABONO A CAPITAL", lIdiario, oPrstm.IdPrestamo, sNSCntaXc, sNCntaXc)
            ' The same amount is debited to KPAGADO and credited to SaldoCapital, which matches
            ' the balance reduction that follows.
            oPrstm.oDetalle.addValor("KPAGADO", "DB", dValorPago, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
            oPrstm.oDetalle.addValor("SaldoCapital", "CR", dValorPago, "", dValorPago, oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")

            'saldos
            oPrstm.PRSTMSSALDOS.SaldoCapital -= dValorPago
            dValorPago = 0
            ' Posts the concept 5003 movements gathered in oDetalle, and reports failure through
            ' lError.
            oPrstm.procesar("5003", lIdiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
            If lError <> 0 Then
                Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", " Error al procesar abono a capital ")
                oXRes = New XmlDocument
                oXRes.LoadXml("<RESPUESTA> <ERROR>1009</ERROR> <DESCRIPCION> Error al procesar abono a capital </DESCRIPCION>  </RESPUESTA>")
                Return oXRes
            End If
            ' sEncabezado builds up across calls, and this adds the inner XML of the current
            ' accounting header to it.
            sEncabezado = sEncabezado & oPrstm.oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
            oXRes = New XmlDocument
            oXRes.LoadXml("<RESPUESTA> <ERROR>0</ERROR> <DESCRIPCION>OK</DESCRIPCION>  </RESPUESTA>")
            Return oXRes

        Catch ex As Exception
            ' Any exception, including the conversions above, sets lError to 99 and returns the
            ' uncontrolled-error response.
            lError = 99
            oXRes = New XmlDocument
            oXRes.LoadXml("<RESPUESTA> <ERROR>1009</ERROR> <DESCRIPCION>ERROR NO CONTROLADO</DESCRIPCION>  </RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(Trace.CategoriasEnumeration.Information, "abonoACapitalMetInteresAbono ", " Salio Error" & ex.Message)
            Return oXRes
        End Try

    End Function

#End Region

#Region "Utilidades"

    ''' <summary>
    ''' Builds RESPUESTA/CREDITO/TRXS/TRX for one receivable: CREDITO holds the loan id, a memo, an
    ''' empty TIPO and the CXC/CXP type, TRXS holds the total, and TRX debits dValor to the named
    ''' account with CR 0. With no declared return type the function returns Object, so the caller
    ''' applies CType.
    ''' </summary>
    Public Function generarXMLConceptosCXC(ByVal sTipoCXCXP As String, ByVal dValor As Double, ByVal sNombreCuenta As String)
        Try
            Dim oXDOC As XmlDocument = New XmlDocument
            Dim oNode As XmlNode
            Dim oAtrib As XmlAttribute
            oXDOC.LoadXml("<RESPUESTA/>")

            oNode = oXDOC.CreateElement("CREDITO")

            'Establece los valores devueltos para el numero de documento
            oAtrib = oXDOC.CreateAttribute("IDPRESTAMO")
            ' The value is set on a string attribute with Option Strict Off, so the conversion is
            ' implicit.
            oAtrib.Value = oPrstm.IdPrestamo
            oNode.Attributes.Append(oAtrib)

            oAtrib = oXDOC.CreateAttribute("MEMO")
            oAtrib.Value = "CXC generada por abono a capital metodologia Abono Interes."
            oNode.Attributes.Append(oAtrib)

            oAtrib = oXDOC.CreateAttribute("TIPO")
            oAtrib.Value = ""
            oNode.Attributes.Append(oAtrib)

            'para identificar transacciones de CXC-CXP
            oAtrib = oXDOC.CreateAttribute("TIPOCXCCXP")
            oAtrib.Value = sTipoCXCXP
            oNode.Attributes.Append(oAtrib)

            ' ImportNode appends a deep copy, not oNode itself, so the later steps find the parent
            ' with SelectSingleNode instead of reusing oNode.
            oXDOC.DocumentElement.AppendChild(oXDOC.ImportNode(oNode, True))


            oNode = oXDOC.CreateElement("TRXS")

            oAtrib = oXDOC.CreateAttribute("VALORTRX")
            ' The Double becomes text through an implicit conversion that follows the current
            ' culture, so the decimal separator can differ between machines.
            oAtrib.Value = dValor
            oNode.Attributes.Append(oAtrib)
            oXDOC.DocumentElement.SelectSingleNode("CREDITO").AppendChild(oXDOC.ImportNode(oNode, True))

            'se adiciona la cuenta por cobrar Capital
            oNode = oXDOC.CreateElement("TRX")

            oAtrib = oXDOC.CreateAttribute("NombreCuenta")
            oAtrib.Value = sNombreCuenta
            oNode.Attributes.Append(oAtrib)

            oAtrib = oXDOC.CreateAttribute("CR")
            oAtrib.Value = 0
            oNode.Attributes.Append(oAtrib)

            oAtrib = oXDOC.CreateAttribute("DB")
            oAtrib.Value = dValor
            oNode.Attributes.Append(oAtrib)
            ' This path exists only because CREDITO and then TRXS were appended first.
            oXDOC.DocumentElement.SelectSingleNode("CREDITO/TRXS").AppendChild(oXDOC.ImportNode(oNode, True))


            Return oXDOC

        Catch ex As Exception
            ' Any failure is reported only as Nothing, which the caller turns into error 1009.
            Return Nothing
        End Try

    End Function


#End Region

#End Region



End Class
