' Handles a disbursement (giro) against this loan and reports the loan's starting capital. giro
' reads value, payment date, reference and subtype from a parameter XML. For the reimbursement
' subtypes it lowers the balance in favour, sets a credit detail and a 5004 accounting entry on
' Me.oDetalle, and runs procesar. It then rebuilds a DIARIO XML from the stored journal plus the
' accounting header; any other subtype returns Nothing. getCapitalInicialOSaldoInicial chooses
' SaldoInicial or CapitalInicial and may lower it to the SaldoCapital state found in a 5006
' journal.
Imports System.Xml
Imports PrisaDex
Imports System.Xml.Serialization

Partial Public Class PRSTSM

    Public Function giro(ByVal sTDocUsuarioActivo As String, ByVal sNDocUsuarioActivo As String, ByVal sUrlStorage As String, ByVal sParametros As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, _
                     ByVal IUEmpresa As String, ByVal TDocIUEmpresa As String, ByVal isCuentaOrigen As String, ByVal lIdDiario As Long, Optional ByVal isAnticipado As Boolean = False) As XmlDocument
        Dim xmlRepo As New XmlDocument
        Dim xmlXTrx As New XmlDocument
        Dim xmlAtributo As XmlAttribute
        Dim xmlComprador As New XmlDocument
        Dim oeDetalle As ADetalle
        Dim xdoc As New XmlDocument
        Dim lSubTotal As Long

        Dim sIdDiario As String
        Dim lIdCNCT As Long

        Dim oFrnkt As FRNLorrinix
        Dim xmlRecibo As XmlDocument

        Dim strNodoEncContab, sNodoEncContab As String
        Dim iIdEncon As Int64
        Dim oFrnk As FRNLorrinix
        '0------------------------------------------------------------------------------------------
        Dim sTrx, sCtaActivoFondo, sNumFpg, sRef, sSubtipo As String
        Dim iItemDetFrnk As Int64
        Dim nVlr As Decimal
        Dim dFechaDif As DateTime
        Dim sDetalle As String

        Dim xmlAsientoPPGADO As New XmlDocument
        '0------------------------------------------------------------------------------------------

        oFrnkt = New FRNLorrinix(gsIdLorrinix)
        sIdDiario = CStr(lIdDiario)


        Dim xmlRecjd As New XmlDocument

        ' A product XML already held in XProductoO is reused; only when it is Nothing are the fund
        ' transactions for Producto queried with the caller's command.
        If XProductoO Is Nothing Then
            xmlRecjd = oFrnkt.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
        Else
            xmlRecjd = XProductoO
        End If


        '0------------------------------------------------------------------------------------------
        Dim xmlProductoO As New XmlDocument
        ' The Trxs attribute of the first RESPUESTA row holds a whole XML string, which is parsed
        ' as its own document; a missing row or attribute throws here.
        xmlProductoO.LoadXml(xmlRecjd.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("Trxs").Value)

        '0------------------------------------------------------------------------------------------
        Dim oGlobales As Globales
        oGlobales = Globales.GetInstance
        Dim oParameter As New SqlClient.SqlParameter

        ' sParametros must be XML whose root has ATRIBUTO children with ID VLR, FPG, REF and
        ' SUBTIPO; a missing one makes the following lookups throw.
        xmlAsientoPPGADO.LoadXml(sParametros)

        ' The inner text is converted implicitly to Decimal and DateTime, so its format must suit
        ' the current culture.
        nVlr = xmlAsientoPPGADO.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='VLR']").InnerText
        dFechaDif = xmlAsientoPPGADO.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        sRef = xmlAsientoPPGADO.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        sSubtipo = xmlAsientoPPGADO.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='SUBTIPO']").InnerText

        oFrnk = New FRNLorrinix(gsIdLorrinix)
        oeDetalle = New ADetalle
        ' The subtype is trimmed and upper-cased first, so " reintegro " matches "REINTEGRO".
        Select Case sSubtipo.Trim.ToUpper
            Case "OTROS REINTEGROS", "OTROSREINTEGROS2", "OTROSREINTEGROS", "REINTEGRO"
                With Me.PRSTMSSALDOS
                    ' The balance in favour drops by the disbursed value, e.g. 500 - 200 leaves
                    ' 300.
                    .SaldoAFavor = CDbl(.SaldoAFavor) - nVlr
                End With
                oeDetalle = New ADetalle
                ' Both branches record the same credit to SaldoAFavor; only the detail text
                ' changes for an anticipated disbursement.
                If isAnticipado = False Then
                    sDetalle = Me.Descripcion & " GIRO"
                    oeDetalle.addValor("SaldoAFavor", "CR", nVlr, "0", CStr(nVlr), Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
                Else
                    sDetalle = Me.Descripcion & " GIRO ANTICIPADO"
                    oeDetalle.addValor("SaldoAFavor", "CR", nVlr, "0", CStr(nVlr), Me.IdPrestamo, Me.NDoc, Me.TDoc, "0", "")
                End If


                Me.oDetalle = oeDetalle

                Dim sRefBanco As String
                sRefBanco = xmlAsientoPPGADO.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText

                ' lIdCNCT starts at 0, so the single accounting entry gets id 1.
                lIdCNCT += 1

                ' The fund account comes back as "item-header", e.g. "12-345" gives item 12 and
                ' header 345; a value without a dash fails at the second split.
                sCtaActivoFondo = oFrnk.get_CtivoFondo("5004", oCmdEjecutar, lError)
                iItemDetFrnk = CLng(sCtaActivoFondo.Split("-"c)(0))
                iIdEncon = CLng(sCtaActivoFondo.Split("-"c)(1))
                ' A normal disbursement passes the paid-instalment count Cpagadas; an anticipated
                ' one passes 0.
                If Not isAnticipado Then
                    Me.oDetalle.addEValor(lIdCNCT, "5004", nVlr, nVlr, PRSTMSSALDOS.Cpagadas, sRefBanco, sIdDiario, Me.IdPrestamo, CStr(iIdEncon), CStr(iItemDetFrnk))
                Else
                    Me.oDetalle.addEValor(lIdCNCT, "5004", nVlr, nVlr, 0, sRefBanco, sIdDiario, Me.IdPrestamo, CStr(iIdEncon), CStr(iItemDetFrnk))
                End If

                ' procesar runs transaction 5004 on the journal using Me.oDetalle, so the details
                ' must be set first, and the journal is read back only afterwards.
                procesar("5004", lIdDiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)

                Dim xmlRespuestaFinal As New XmlDocument
                Dim xmlDetDiarioPrestamo As New XmlDocument
                xmlDetDiarioPrestamo = oFrnk.get_DetalleDiario(sIdDiario, oCmdEjecutar)
                If Not xmlDetDiarioPrestamo Is Nothing Then
                    ' Every DIARIO attribute except IdDiario is copied with &, <, > and ' escaped
                    ' so it can sit inside a single-quoted attribute; IdDiario is written
                    ' separately below.
                    If xmlDetDiarioPrestamo.SelectSingleNode("RESPUESTA/DIARIO").Attributes IsNot Nothing Then
                        For Each xmlAtributo In xmlDetDiarioPrestamo.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                            If Not xmlAtributo.Name.ToUpper.Trim = "IDDIARIO" Then
                                sNodoEncContab = sNodoEncContab & " " & xmlAtributo.Name & "='" & xmlAtributo.Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;") & "'"
                            End If
                        Next
                    End If
                End If
                ' strNodoEncContab starts as Nothing, which VB concatenates as empty; with journal
                ' 77 and a Fecha attribute this yields <DIARIO IdDiario="77" Fecha='...'>.
                strNodoEncContab = strNodoEncContab & "<DIARIO IdDiario=""" & sIdDiario & """" & sNodoEncContab & ">"
                ' The inner XML of the accounting header becomes the children of the DIARIO
                ' element.
                strNodoEncContab &= oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
                strNodoEncContab &= "</DIARIO>"
                xmlRespuestaFinal.LoadXml(strNodoEncContab)
                xmlRecibo = xmlRespuestaFinal

            Case Else
        End Select
        '0------------------------------------------------------------------------------------------
        Return xmlRecibo
    End Function
    Public Function getCapitalInicialOSaldoInicial(Optional ByVal xTRXCuota As XmlDocument = Nothing) As Double
        Dim CapitalInicioSaldoInicial As Double
        Dim NDCapitalInicial As Boolean
        Dim oAtribCapitalInicio As Xml.XmlNode
        ' The SaldoCapital detail of transaction 5006 is used only when a document is passed and
        ' contains that node.
        NDCapitalInicial = (Not xTRXCuota Is Nothing AndAlso xTRXCuota.SelectSingleNode("RESPUESTA/Diario/PrstmsEnc[@IdTrx='5006']/Detalle[@NombreCuenta='SaldoCapital']") IsNot Nothing)
        If NDCapitalInicial Then
            oAtribCapitalInicio = xTRXCuota.SelectSingleNode("RESPUESTA/Diario/PrstmsEnc[@IdTrx='5006']/Detalle[@NombreCuenta='SaldoCapital']")
        End If
        ' A positive SaldoInicial wins over CapitalInicial, e.g. SaldoInicial 0 and CapitalInicial
        ' 1000 start from 1000.
        If SaldoInicial > 0 Then
            CapitalInicioSaldoInicial = SaldoInicial
            If oAtribCapitalInicio IsNot Nothing AndAlso oAtribCapitalInicio.Attributes("Estado") IsNot Nothing Then
                ' Estado replaces the base only when it is numeric, above 0 and below the base:
                ' with base 1000, "800" gives 800, while "1200" or "0" keeps 1000.
                If IsNumeric(oAtribCapitalInicio.Attributes("Estado").Value) AndAlso oAtribCapitalInicio.Attributes("Estado").Value < CapitalInicioSaldoInicial AndAlso oAtribCapitalInicio.Attributes("Estado").Value > 0 Then
                    CapitalInicioSaldoInicial = oAtribCapitalInicio.Attributes("Estado").Value
                End If
            End If
        Else
            CapitalInicioSaldoInicial = CapitalInicial
            If oAtribCapitalInicio IsNot Nothing AndAlso oAtribCapitalInicio.Attributes("Estado") IsNot Nothing Then
                If IsNumeric(oAtribCapitalInicio.Attributes("Estado").Value) AndAlso oAtribCapitalInicio.Attributes("Estado").Value < CapitalInicioSaldoInicial AndAlso oAtribCapitalInicio.Attributes("Estado").Value > 0 Then
                    CapitalInicioSaldoInicial = oAtribCapitalInicio.Attributes("Estado").Value
                End If
            End If
        End If
        Return CapitalInicioSaldoInicial
    End Function


End Class
