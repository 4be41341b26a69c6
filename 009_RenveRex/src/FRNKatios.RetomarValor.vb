' Resolves named tokens of a loan payment rule into text values, and adds two SQL helpers to the
' same partial class. retomarValor reads switches and amounts from the ATRIBUTO nodes of the
' caller's parameter XML. It loads the product's payment XML (xAPLPago) and optional total-payment
' XML (PagoTotal), from the loan or from the database, and that payment XML may rename the token.
' The value then comes from the loan, its balances, the parameter XML or further queries. Several
' tokens write their result back into the VLR node of the shared parameter document, so later
' calls on that document see the new amount.
Imports System.Xml, System.IO, System.Web
Imports PrisaDex, ElraZo
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Configuration.ConfigurationManager
Imports System.IdentityModel.Selectors
Imports System.Security.Cryptography
Imports System.Data.SqlTypes
Imports System.Windows.Forms


Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the value for token sNombre as text; numeric results are converted implicitly from
    ''' Decimal or Integer. xParametros must have a document element. oCmdEjecutar is passed to
    ''' every database helper so they run on the caller's command. bSAF defaults to False, and
    ''' bVEspecida together with xNodeC switch tax handling to that node's TotalImpuestos attribute.
    ''' </summary>
    Public Function retomarValor(ByVal sNombre As String, ByVal oPrestamo As PRSTSM, ByRef xParametros As XmlDocument, ByVal oCmdEjecutar As SqlCommand, Optional ByVal bSAF As Boolean = Nothing, Optional ByVal bVEspecida As Boolean = False, Optional ByVal xNodeC As XmlNode = Nothing) As String

        'Efecto de retomar
        Dim sValorR As String = "0"
        ' These flag texts start as "0" and are replaced only when their switch parses as True, so
        ' a False switch still yields "0".
        Dim sAplicaPagoTotal As String = "0"
        Dim sAplicaPagoActual As String = "0"
        ' bOpera becomes True only when APLICAPAGOTOTAL parses as True, and it gates the
        ' arithmetic step just before the return.
        Dim bOpera As Boolean = False
        Dim lValor As Decimal = 0
        Dim sRefGroup As String = ""
        Dim lPagoT As Decimal = 0
        Dim iNGroup As Integer

        Dim sPrepostventa As String = "0"
        Dim bPostFecha As Boolean = False
        Dim sPF As String = "0"
        Dim vPago As Decimal
        Dim vPcc As Decimal
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']") IsNot Nothing Then sPF = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTFECHA']").InnerText
        vPcc = 0
        ' vPcc is read from VLR before any case below rewrites that node, so @VPAGO returns the
        ' amount as it was passed in. The implicit conversion to Decimal throws if the text is not
        ' numeric.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") IsNot Nothing Then vPcc = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText

        Dim bAPcuota As Boolean
        ' When ASFCUOTA exists and its APLICA parses as True, the attribute text itself is used
        ' for @ASFAVOR. Otherwise bSAF goes through CInt, which in VB gives "-1" for True and "0"
        ' for False.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']") IsNot Nothing Then
            bAPcuota = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value)
            If bAPcuota = True Then
                sAplicaPagoActual = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='ASFCUOTA']").Attributes("APLICA").Value
            Else
                sAplicaPagoActual = CInt(bSAF)
            End If
        Else
            sAplicaPagoActual = CInt(bSAF)
        End If

        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']") IsNot Nothing Then
            bPostFecha = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText)
            If bPostFecha = True Then
                sPrepostventa = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='POSTPA']").InnerText
            End If
        End If
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']") IsNot Nothing Then
            bOpera = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText)
            If bOpera = True Then
                sAplicaPagoTotal = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='APLICAPAGOTOTAL']").InnerText
            End If
        End If

        'Exedentes
        Dim sAplicaExcedente As String = "0"
        Dim bAplicaExcedente As Boolean
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']") IsNot Nothing Then
            bAplicaExcedente = CBool(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FLAGS']/FLAG[@NOMBRE='AEX']").Attributes("APLICA").Value)
            If bAplicaExcedente = True Then
                sAplicaExcedente = "1"
            End If
        End If

        Dim XProductoO As XmlDocument
        Dim xPagos As New XmlDocument
        Dim pgtotal As XmlDocument
        ' A product XML cached on the loan is reused; otherwise it is fetched by product code on
        ' the caller's command. It is not stored back on oPrestamo, so every such call queries
        ' again.
        If oPrestamo.XProductoO Is Nothing Then
            XProductoO = empresa_DProductosxFondoTrx(oPrestamo.Producto, oCmdEjecutar)
        Else
            XProductoO = oPrestamo.XProductoO
        End If

        ' The first /RESPUESTA/row must exist and carry xAPLPago, whose value is itself XML text.
        ' With no product XML, xPagos stays an empty document and every lookup on it yields
        ' Nothing, giving the defaults below. pgtotal stays Nothing unless a PagoTotal attribute
        ' is present.
        If XProductoO IsNot Nothing Then
            xPagos = New XmlDocument
            xPagos.LoadXml(XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
            If XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoTotal") IsNot Nothing Then
                pgtotal = New XmlDocument
                pgtotal.LoadXml(XProductoO.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("PagoTotal").Value)
            End If
        End If

        ' A VALOR entry whose NOMBRE equals the trimmed, upper-cased token replaces the token with
        ' its VALOR text. NOMBRE '@X' with VALOR '@PLAZO' therefore resolves to Plazo, while VALOR
        ' '25' falls to Case Else and returns "25".
        If xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='" & sNombre.Trim.ToUpper & "']") IsNot Nothing Then
            sNombre = xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='" & sNombre.Trim.ToUpper & "']").Attributes("VALOR").Value
        End If
        ' Retomados o parametros
        Dim lPgo As Decimal = 0
        Dim fpg As Date
        Dim sRef As String = ""
        ' PGTO, FPG and REF are optional; absent ones leave 0, the default Date and an empty
        ' string.
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']") IsNot Nothing Then lPgo = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PGTO']").InnerText
        ' Without FPG, fpg keeps the default Date (year 1), which is never later than
        ' FechaInicial, so @MOMENTO then returns "PRE".
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']") IsNot Nothing Then fpg = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") IsNot Nothing Then sRef = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        ' The token is upper-cased here but not trimmed, so a token with surrounding spaces and no
        ' alias reaches Case Else and is returned unchanged.
        Select Case sNombre.ToUpper

            ' "1" when any PTOTAL in the PagoTotal XML has AUMENTASF='1'; "0" when none does or
            ' the product has no PagoTotal.
            Case "@APAUMENTASF"
                If pgtotal IsNot Nothing Then
                    If pgtotal.SelectNodes("PGTOTAL/PTOTAL[@AUMENTASF='1']").Count > 0 Then
                        sValorR = 1
                    Else
                        sValorR = 0
                    End If
                Else
                    sValorR = 0
                End If

            Case "@PGTO"
                sValorR = lPgo

            Case "@VMINIMO"
                Dim lVminimo As Decimal = 0
                If xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then lVminimo = xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value
                sValorR = lVminimo

            Case "@VCUOTA"
                Dim lVCuota As Decimal = 0
                If xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']") IsNot Nothing Then lVCuota = xPagos.SelectSingleNode("PAGOS/VALORES/VALOR[@NOMBRE='VMINIMO']").Attributes("VALOR").Value
                ' VMINIMO is taken off the total installment before taxes. With ValorCuotaTotal
                ' 100000 and VMINIMO 5000 the base is 95000.
                sValorR = (oPrestamo.ValorCuotaTotal - lVCuota)

                ' With bVEspecida, one lump TotalImpuestos from xNodeC is subtracted, and nothing
                ' if the node or attribute is missing. Otherwise each IMPUESTO rate under each
                ' CARGO is a percentage of the full ValorCuotaTotal, rounded to whole units after
                ' every step. Rates 19 and 4 take 95000 to 76000 and then 72000.
                If bVEspecida = True Then
                    If xNodeC IsNot Nothing Then
                        If xNodeC.Attributes("TotalImpuestos") IsNot Nothing Then
                            sValorR = ((oPrestamo.ValorCuotaTotal - lVCuota) - xNodeC.Attributes("TotalImpuestos").Value)
                        End If
                    End If
                Else
                    If oPrestamo.xImpuestos IsNot Nothing Then
                        For Each xNodo As XmlNode In oPrestamo.xImpuestos.SelectNodes("/IMPUESTOS/CARGO")
                            For Each xN As XmlNode In xNodo.SelectNodes("IMPUESTO")
                                sValorR = Math.Round(CDec(sValorR) - ((CDec(xN.Attributes("VALOR").Value) / 100) * oPrestamo.ValorCuotaTotal), 0)
                            Next
                        Next
                    End If
                End If

            Case "@SOLICITADO"
                sValorR = oPrestamo.CapitalSolicitado

            Case "@INICIAL"
                sValorR = oPrestamo.CapitalInicial

            Case "@APLICAPAGOTOTAL"
                sValorR = sAplicaPagoTotal

            Case "@APLICAEXCEDENTE"
                sValorR = sAplicaExcedente

            Case "@PLAZO"
                sValorR = oPrestamo.Plazo

            Case "@CPAGADAS"
                sValorR = oPrestamo.PRSTMSSALDOS.Cpagadas

            Case "@CCAUSADAS"
                sValorR = oPrestamo.PRSTMSSALDOS.Ccausadas

            Case "@VPAGO"
                sValorR = vPcc

            Case "@SUBESTADO"
                If oPrestamo.SubEstadoPR IsNot Nothing Then
                    sValorR = oPrestamo.SubEstadoPR.Trim
                Else
                    sValorR = ""
                End If


            Case "@ESTADO"
                If oPrestamo.IdEstado Is Nothing Then
                    sValorR = ""
                Else
                    sValorR = oPrestamo.IdEstado.Trim
                End If

            Case "@MOMENTO"
                ' "POST" requires both the capital balance and SCActual to round to zero; anything
                ' else after the start date is "DURANTE". SCActual goes through Decimal.Parse, so
                ' non-numeric text throws.
                If fpg <= oPrestamo.FechaInicial Then
                    sValorR = "PRE"
                Else
                    If (Math.Round(oPrestamo.PRSTMSSALDOS.SaldoCapital, 0) = 0 AndAlso Math.Round(Decimal.Parse(oPrestamo.PRSTMSSALDOS.SCActual), 0) = 0) = True Then
                        sValorR = "POST"
                    Else
                        sValorR = "DURANTE"
                    End If
                End If

            Case "@REFERENCIA"
                sValorR = sRef.Trim.ToUpper

            Case "@ASFAVOR"
                sValorR = sAplicaPagoActual

            Case "@POSTPA"
                sValorR = sPrepostventa

            Case "@POSTFECHA"
                sValorR = sPF

            Case "@SFTERCEROS"
                ' The loan's concept XML is queried on each call. PAGADO of the matching
                ' CONCEPTOSXFONDO node becomes the value, or 0 when that node is absent. The same
                ' amount is written into VLR if that node exists, so the caller's document carries
                ' it after return.
                Dim XCPRSTM As New XmlDocument
                XCPRSTM = get_VConceptosPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar)
                Dim xNPag As XmlNode = XCPRSTM.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SFTERCEROS']")
                If xNPag IsNot Nothing Then
                    sValorR = CDec(xNPag.Attributes("PAGADO").Value)
                Else
                    sValorR = 0
                End If
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") IsNot Nothing Then
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValorR
                End If

            ' Same as @SFTERCEROS, for the SFREFERENCIAS concept, including the VLR rewrite.
            Case "@SFREFERENCIAS"
                Dim XCPRSTM As New XmlDocument
                XCPRSTM = get_VConceptosPrestamo(oPrestamo.IdPrestamo, oCmdEjecutar)
                Dim xNPag As XmlNode = XCPRSTM.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='SFREFERENCIAS']")
                If xNPag IsNot Nothing Then
                    sValorR = CDec(xNPag.Attributes("PAGADO").Value)
                Else
                    sValorR = 0
                End If
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") IsNot Nothing Then
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValorR
                End If

            ' The balance in favour is also copied into VLR when that node exists, so a later
            ' @VPAGO on the same document returns it.
            Case "@SFAVOR"
                sValorR = oPrestamo.PRSTMSSALDOS.SaldoAFavor
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") IsNot Nothing Then
                    xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValorR
                End If

            Case "@PCXC"
                sValorR = 0
                ' The value and the VLR rewrite both happen only when PCXC is present; otherwise
                ' the result is 0 and VLR is left alone.
                If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']") IsNot Nothing Then
                    sValorR = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='PCXC']").InnerText
                    If xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']") IsNot Nothing Then
                        xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText = sValorR
                    End If
                End If

            ' Nonzero only on the bVEspecida path when xNodeC carries TotalImpuestos.
            Case "@IMP"
                sValorR = "0"
                If bVEspecida = True Then
                    If xNodeC IsNot Nothing Then
                        If xNodeC.Attributes("TotalImpuestos") IsNot Nothing Then
                            sValorR = xNodeC.Attributes("TotalImpuestos").Value
                        End If
                    End If
                End If

            Case "@IMTOTAL"
                sValorR = oPrestamo.PRSTMSSALDOS.IMTOTAL


            ' Counts the installment after those paid, stepping back one while SCActual is
            ' nonzero. With 3 paid, SCActual 0 gives 4 and SCActual 250 gives 3.
            Case "@CUACTUAL"
                sValorR = oPrestamo.PRSTMSSALDOS.Cpagadas + 1
                If oPrestamo.PRSTMSSALDOS.SCActual <> 0 Then
                    sValorR = sValorR - 1
                End If

            Case "@FMCUACTUAL"
                sValorR = oPrestamo.PRSTMSSALDOS.Cpagadas + 1
                If oPrestamo.PRSTMSSALDOS.SCActual <> 0 Then
                    sValorR = sValorR - 1
                End If
                ' That count is added in months to FechaInicial and formatted as yyyyMM, giving
                ' the six-digit year and month that many months after the start.
                Dim dd As Date = oPrestamo.FechaInicial
                Dim dt As DateTime = dd.AddMonths(CInt(sValorR))
                sValorR = dt.ToString("yyyyMM")

            Case "@REFCUACTUAL"
                ' The next installment number is capped at Plazo, so with Plazo 12 and 12 paid, 13
                ' becomes 12.
                sValorR = oPrestamo.PRSTMSSALDOS.Cpagadas + 1
                If sValorR > oPrestamo.Plazo Then
                    sValorR = oPrestamo.Plazo
                End If
                Dim XTRX_CUODIA As XmlDocument = prestamo_getTRXCuotaTrx(sValorR, oPrestamo.IdPrestamo, oCmdEjecutar, False, False)
                ' Joins the REFERENCIA of every PrstmsEnc returned for that installment with
                ' commas; with none, the result is an empty string.
                sValorR = ""
                For Each n As XmlNode In XTRX_CUODIA.DocumentElement.SelectNodes("//RESPUESTA/Diario/PrstmsEnc")
                    If n.Attributes("REFERENCIA") IsNot Nothing Then
                        If sValorR.Trim.Length = 0 Then
                            sValorR &= n.Attributes("REFERENCIA").Value
                        Else
                            sValorR &= "," & n.Attributes("REFERENCIA").Value
                        End If
                    End If
                Next

            Case "@FPMCUACTUAL"
                sValorR = oPrestamo.PRSTMSSALDOS.Cpagadas + 1
                If sValorR > oPrestamo.Plazo Then
                    sValorR = oPrestamo.Plazo
                End If
                Dim XTRX_CUODIA As XmlDocument = prestamo_getTRXCuotaTrx(sValorR, oPrestamo.IdPrestamo, oCmdEjecutar, False, False)
                ' Joins FechaEfectiva of each Diario node as yyyyMM; CDate parses the text under
                ' the current culture.
                sValorR = ""
                For Each n As XmlNode In XTRX_CUODIA.SelectNodes("//RESPUESTA/Diario")
                    If n.Attributes("FechaEfectiva") IsNot Nothing Then
                        If sValorR.Trim.Length = 0 Then
                            sValorR &= CDate(n.Attributes("FechaEfectiva").Value).ToString("yyyyMM")
                        Else
                            sValorR &= "," & CDate(n.Attributes("FechaEfectiva").Value).ToString("yyyyMM")
                        End If
                    End If
                Next
            ' "1" only when the PAGOS root has RELIQUIDACION equal to "APLICA"; any other value, a
            ' missing attribute or a missing root gives "0".
            Case "@RELIQUIDACION"
                If xPagos.SelectSingleNode("PAGOS") IsNot Nothing Then
                    If xPagos.SelectSingleNode("PAGOS").Attributes("RELIQUIDACION") IsNot Nothing Then
                        sValorR = xPagos.SelectSingleNode("PAGOS").Attributes("RELIQUIDACION").Value
                        If sValorR = "APLICA" Then
                            sValorR = "1"
                        Else
                            sValorR = "0"
                        End If
                    Else
                        sValorR = "0"
                    End If
                Else
                    sValorR = "0"
                End If

            Case Else
                ' Tokens with no case, including literals reached through the alias lookup, come
                ' back as the name itself.
                sValorR = sNombre

        End Select

        ' Combines lValor with the resolved value according to sRefGroup. With bPostFecha set,
        ' subtraction and division take lValor as the left operand instead of the right.
        If bOpera = True Then
            Select Case sRefGroup
                Case "+"
                    sValorR = (lValor + CDec(sValorR))
                Case "-"
                    If bPostFecha = True Then
                        sValorR = (lValor - CDec(sValorR))
                    Else
                        sValorR = (CDec(sValorR) - lValor)
                    End If
                Case "/"
                    If bPostFecha = True Then
                        sValorR = (lValor / CDec(sValorR))
                    Else
                        sValorR = (CDec(sValorR) / lValor)
                    End If
                Case "*"
                    sValorR = (lValor * CDec(sValorR))
            End Select
        End If
        Return sValorR

    End Function

    ''' <summary>
    ''' Builds a new GSQL on gsConexion and returns whatever command crearComando produces. The
    ''' error code and message are never read afterwards, so no error detail reaches the caller.
    ''' </summary>
    Public Function getComando() As SqlCommand
        Dim oGsql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sMsgError As String
        Dim cmd As SqlCommand
        cmd = oGsql.crearComando(lError, sMsgError)
        Return cmd
    End Function

    ''' <summary>
    ''' Returns, as XML from FOR XML AUTO, the date-only FechaEfectiva and REFERENCIA of PRSTMSENC
    ''' rows with IdTrx '5020'. Rows must belong to a loan with the given Ctivo and have a reference
    ''' equal to sSubEstado.
    ''' </summary>
    Public Function getFechaSubEstadosPC(ByVal sCtivo As String, ByVal sSubEstado As String) As XmlDocument
        Dim oGsql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sMsgError As String
        Dim sSql As String
        Dim xDato As XmlDocument
        Try
            ' Single quotes in both inputs are doubled so each value stays inside its SQL string
            ' literal.
            sSql = "SELECT CONVERT(DATE, D.FechaEfectiva) AS FechaEfectiva, PE.REFERENCIA " & _
                            " FROM Prstms P " & _
                            " INNER JOIN PRSTMSENC PE ON P.IdPrestamo = PE.IdProducto AND P.IdKatios = PE.Idkatios AND PE.IdTrx ='5020' " & _
                            " INNER JOIN Diario D ON D.IdDiario = PE.IdDiario AND D.IdKatios = PE.Idkatios  " & _
                            " WHERE P.Ctivo ='" & Replace(sCtivo, "'", "''") & "' AND PE.REFERENCIA ='" + Replace(sSubEstado, "'", "''") + "' " & _
                            " FOR XML AUTO, TYPE "

            xDato = oGsql.sql_SeleccionRegistrosXML(sSql, lError, sMsgError)

        Catch Ex As Exception
            ' On an exception the error is only recorded locally and xDato stays Nothing, so the
            ' caller receives Nothing. Finally closes the connection on both paths.
            lError = 1
            sMsgError = Ex.Message
        Finally
            oGsql.closeConnection()
        End Try

        Return xDato
    End Function

End Class
