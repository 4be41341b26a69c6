' Totals the accounting lines of a loan's DIARIO journal XML, adjusts per-concept balances, and
' records a collection observation as a journal transaction. totalizarCuotas walks each ENCABEZADO
' and hands per-header paid totals to totalizarxTipoCuota. Meanwhile it sums non-tax DETALLE lines
' by account and deduplicates tax lines into an IMPUESTOS total. It then appends a TOTALES
' element, including the funder node from getNodoFondeador, to the same document. ajusteConceptos
' adds an amount to the SC, PAGADO or TOTAL column of a matching concept, both in the loan's
' concept list and in a caller-supplied CONCEPTOS document. add_Cobranza wraps an observation
' entry in one SQL transaction and commits or rolls back by the error code left after processing.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml
Imports System
Imports System.Collections.Generic
Imports System.Net.Mail
Imports IDAutomation.Windows.Forms.LinearBarCode
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Xml.Serialization

Partial Public Class PRSTSM



    ''' <summary>
    ''' Returns the same xContabilidad instance it received, with a TOTALES element appended under
    ''' its root. If anything throws (a missing attribute, a non-numeric value, or generated markup
    ''' that LoadXml cannot parse), the document comes back with no TOTALES added. hmDetallesTotales
    ''' and its DB/CR twins hold signed and raw sums over every header, while the PAGADO and VENDIDO
    ''' sets are filled by totalizarxTipoCuota.
    ''' </summary>
    Public Function totalizarCuotas(ByVal xContabilidad As XmlDocument, ByVal oRNegocio As FRNKatios) As XmlDocument
        Try

            Dim lsCad As String = "<TOTALES>"
            Dim xTotales As New XmlDocument

            Dim lvValor As Double = 0

            Dim hmDetallesTotales As New Dictionary(Of String, Double)
            Dim hmDetallesTotalesPAGADO As New Dictionary(Of String, Double)
            Dim hmDetallesTotalesPAGADODB As New Dictionary(Of String, Double)
            Dim hmDetallesTotalesPAGADOCR As New Dictionary(Of String, Double)

            Dim hmDetallesTotalesVENDIDO As New Dictionary(Of String, Double)
            Dim hmDetallesTotalesVENDIDODB As New Dictionary(Of String, Double)
            Dim hmDetallesTotalesVENDIDOCR As New Dictionary(Of String, Double)

            Dim hmDetallesTotalesVencidoPropioDB As New Dictionary(Of String, Double)
            Dim hmDetallesTotalesVencidoPropioCR As New Dictionary(Of String, Double)

            Dim hmDetallesIVA As New Dictionary(Of String, Double)

            Dim lsEstado As String = ""

            Dim lvDescuento As Double = 0
            Dim liCont As Integer = 0
            Dim NUMTOTAL As Integer
            Dim bTermino As Boolean = False
            ' The header count is taken up front so the loop can flag the last header;
            ' totalizarxTipoCuota counts the full VALOR for that one instead of VALOR minus SALDO.
            NUMTOTAL = xContabilidad.SelectNodes("/DIARIO/TIPOTRX/ENCABEZADO").Count

            For Each xEncabezado As XmlNode In xContabilidad.SelectNodes("/DIARIO/TIPOTRX/ENCABEZADO")

                liCont = liCont + 1

                If liCont = NUMTOTAL Then
                    bTermino = True
                End If


                'solo totaliza las cuotas pagadas
                lsEstado = "P"
                If lsEstado = "P" Then
                    ' The same dictionaries are passed for every header, so these totals
                    ' accumulate across the whole journal.
                    totalizarxTipoCuota(xEncabezado, hmDetallesTotalesPAGADO, hmDetallesTotalesPAGADODB, hmDetallesTotalesPAGADOCR, bTermino)
                ElseIf lsEstado = "V" Then
                    totalizarxTipoCuota(xEncabezado, hmDetallesTotalesVENDIDO, hmDetallesTotalesVENDIDODB, hmDetallesTotalesVENDIDOCR, bTermino)
                ElseIf (Not NDocFondeador = "") And (Not TDocFondeador = "") Then
                    totalizarxTipoCuota(xEncabezado, hmDetallesTotalesVENDIDO, hmDetallesTotalesVENDIDODB, hmDetallesTotalesVENDIDOCR, bTermino)

                Else
                    totalizarxTipoCuota(xEncabezado, hmDetallesTotalesPAGADO, hmDetallesTotalesPAGADODB, hmDetallesTotalesPAGADOCR, bTermino)

                End If

                For Each xDetalle As XmlNode In xEncabezado.SelectNodes("DETALLE")
                    ' A detail line is a tax line only when it has an IMPUESTO attribute greater
                    ' than zero; every other line, including one without IMPUESTO, falls to the
                    ' per-account totals below.
                    If (Not xDetalle.Attributes("IMPUESTO") Is Nothing) AndAlso CDbl(xDetalle.Attributes("IMPUESTO").Value) > 0 Then

                        ' A SALDOAFAVOR tax line that is purely a credit is ignored entirely.
                        If xDetalle.Attributes("NombreCuenta").Value.Trim.ToUpper() = "SALDOAFAVOR" AndAlso CDbl(xDetalle.Attributes("Credito").Value) > 0 AndAlso CDbl(xDetalle.Attributes("Debito").Value) = 0 Then

                        ElseIf (Not hmDetallesIVA.Keys.Contains(xDetalle.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", ""))) Or (hmDetallesIVA.Keys.Contains(xDetalle.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) AndAlso hmDetallesIVA(xDetalle.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) <> CDbl(xDetalle.Attributes("Valor").Value) AndAlso CDbl(xDetalle.Attributes("Valor").Value) > 0) Then

                            ' Tax lines are keyed by account name with SCA and PAGADO removed, so
                            ' paired variants share one entry. A value is counted only when the
                            ' key is new, or when its positive Valor differs from the one last
                            ' stored. Example: IVASCA with Valor 19 adds key IVA and 19 to the
                            ' discount; a later IVAPAGADO with Valor 19 adds nothing; one with
                            ' Valor 25 replaces the entry and adds 25.
                            If hmDetallesIVA.Keys.Contains(xDetalle.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) Then
                                hmDetallesIVA(xDetalle.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", "")) = CDbl(xDetalle.Attributes("Valor").Value)
                            Else
                                hmDetallesIVA.Add(xDetalle.Attributes("NombreCuenta").Value.Replace("SCA", "").Replace("PAGADO", ""), CDbl(xDetalle.Attributes("Valor").Value))

                            End If


                            ' lvDescuento collects this header's tax only; it is folded into
                            ' IMPUESTOS and reset after the detail loop.
                            lvDescuento = lvDescuento + (CDbl(xDetalle.Attributes("Valor").Value))
                        End If

                    Else

                        ' Non-tax lines add their raw Debito and Credito to per-account sums,
                        ' which become the DB and CR attributes of each TOTAL element.
                        If Not hmDetallesTotalesVencidoPropioDB.ContainsKey(xDetalle.Attributes("NombreCuenta").Value) Then
                            hmDetallesTotalesVencidoPropioDB.Add(xDetalle.Attributes("NombreCuenta").Value, CDbl(xDetalle.Attributes("Debito").Value))
                        Else
                            hmDetallesTotalesVencidoPropioDB(xDetalle.Attributes("NombreCuenta").Value) = hmDetallesTotalesVencidoPropioDB(xDetalle.Attributes("NombreCuenta").Value) + CDbl(xDetalle.Attributes("Debito").Value)
                        End If

                        If Not hmDetallesTotalesVencidoPropioCR.ContainsKey(xDetalle.Attributes("NombreCuenta").Value) Then
                            hmDetallesTotalesVencidoPropioCR.Add(xDetalle.Attributes("NombreCuenta").Value, CDbl(xDetalle.Attributes("Credito").Value))
                        Else
                            hmDetallesTotalesVencidoPropioCR(xDetalle.Attributes("NombreCuenta").Value) = hmDetallesTotalesVencidoPropioCR(xDetalle.Attributes("NombreCuenta").Value) + CDbl(xDetalle.Attributes("Credito").Value)
                        End If


                        ' The signed sum treats a line with any positive Credito as negative Valor
                        ' and every other line as positive. Example: Valor 50 with Credito 50
                        ' contributes -50; Valor 30 with Debito 30 contributes +30, leaving 20 for
                        ' that account.
                        If Not hmDetallesTotales.ContainsKey(xDetalle.Attributes("NombreCuenta").Value) Then
                            If CDbl(xDetalle.Attributes("Credito").Value) > 0 Then
                                lvValor = CDbl(xDetalle.Attributes("Valor").Value) * -1
                            Else
                                lvValor = CDbl(xDetalle.Attributes("Valor").Value)
                            End If

                            hmDetallesTotales.Add(xDetalle.Attributes("NombreCuenta").Value, lvValor)
                        Else
                            If CDbl(xDetalle.Attributes("Credito").Value) > 0 Then
                                lvValor = CDbl(xDetalle.Attributes("Valor").Value) * -1
                            Else
                                lvValor = CDbl(xDetalle.Attributes("Valor").Value)
                            End If

                            hmDetallesTotales(xDetalle.Attributes("NombreCuenta").Value) = hmDetallesTotales(xDetalle.Attributes("NombreCuenta").Value) + lvValor
                        End If

                    End If


                Next
                ' IMPUESTOS enters hmDetallesTotales after the first header even when that header
                ' carries no tax. Its DB and CR entries are seeded with 0 only then, because the
                ' output loop looks up every key of hmDetallesTotales in both maps.
                If Not hmDetallesTotales.ContainsKey("IMPUESTOS") Then
                    hmDetallesTotales.Add("IMPUESTOS", lvDescuento)
                    hmDetallesTotalesVencidoPropioCR.Add("IMPUESTOS", 0)
                    hmDetallesTotalesVencidoPropioDB.Add("IMPUESTOS", 0)
                Else
                    hmDetallesTotales("IMPUESTOS") = hmDetallesTotales("IMPUESTOS") + lvDescuento
                End If

                lvDescuento = 0


            Next
            ' Every key here also exists in the DB and CR maps, because non-tax lines update all
            ' three together and IMPUESTOS is seeded. Values are concatenated into single-quoted
            ' attributes, so the whole string must still parse in LoadXml below.
            For Each lvNodo As KeyValuePair(Of String, Double) In hmDetallesTotales
                lsCad &= "<TOTAL  NOMBRECUENTA='" & lvNodo.Key & "' VALOR='" & lvNodo.Value & "' DB='" & hmDetallesTotalesVencidoPropioDB(lvNodo.Key) & "' CR='" & hmDetallesTotalesVencidoPropioCR(lvNodo.Key) & "'  />"
            Next

            ' TOTALPROPIO rows include the TOTALPAGADO header sum added by totalizarxTipoCuota,
            ' alongside its per-account lines.
            For Each lvNodo As KeyValuePair(Of String, Double) In hmDetallesTotalesPAGADO
                lsCad &= "<TOTALPROPIO  NOMBRECUENTA='" & lvNodo.Key & "' VALOR='" & lvNodo.Value & "' DB='" & hmDetallesTotalesPAGADODB(lvNodo.Key) & "' CR='" & hmDetallesTotalesPAGADOCR(lvNodo.Key) & "'  />"
            Next
            For Each lvNodo As KeyValuePair(Of String, Double) In hmDetallesTotalesVENDIDO
                lsCad &= "<TOTALVENDIDO  NOMBRECUENTA='" & lvNodo.Key & "' VALOR='" & lvNodo.Value & "' DB='" & hmDetallesTotalesVENDIDODB(lvNodo.Key) & "' CR='" & hmDetallesTotalesVENDIDOCR(lvNodo.Key) & "'  />"
            Next


            ' Adds the funder element only when a funder document is set; otherwise the empty
            ' string adds nothing.
            lsCad &= getNodoFondeador(oRNegocio)
            lsCad &= "</TOTALES>"
            ' The string is parsed into its own document and then deep-imported, since a node must
            ' belong to xContabilidad before it can be appended under the DIARIO root.
            xTotales.LoadXml(lsCad)
            xContabilidad.DocumentElement.AppendChild(xContabilidad.ImportNode(xTotales.DocumentElement, True))


            totalizarCuotas = xContabilidad

        Catch ex As Exception
            totalizarCuotas = xContabilidad
        End Try
    End Function
    ''' <summary>
    ''' Adds one header's amounts to the three dictionaries passed in; results flow only through
    ''' them. The String return is empty on failure and Nothing otherwise, and a failure midway
    ''' leaves whatever sums were already added.
    ''' </summary>
    Public Function totalizarxTipoCuota(ByVal xNodeEncabezado As XmlNode, ByRef hmDetalles As Dictionary(Of String, Double), ByRef hmDetallesDB As Dictionary(Of String, Double), ByRef hmDetallesCR As Dictionary(Of String, Double), ByVal bTermino As Boolean) As String
        Try
            Dim lvValor As Double = 0
            ' For the last header the full VALOR is counted; for earlier ones only the paid part.
            ' Example: VALOR 100 with SALDO 30 adds 70, or 100 if it is the last header.
            If bTermino Then
                lvValor = CDbl(xNodeEncabezado.Attributes("VALOR").Value)
            Else
                lvValor = CDbl(xNodeEncabezado.Attributes("VALOR").Value) - CDbl(xNodeEncabezado.Attributes("SALDO").Value)

            End If

            ' The header amount always goes under TOTALPAGADO, whichever dictionary set the caller
            ' chose.
            If Not hmDetalles.ContainsKey("TOTALPAGADO") Then
                hmDetalles.Add("TOTALPAGADO", lvValor)


            Else
                hmDetalles("TOTALPAGADO") = hmDetalles("TOTALPAGADO") + lvValor
            End If

            ' Zero CR and DB entries for TOTALPAGADO let the caller's output loop look that key up
            ' in both maps.
            If Not hmDetallesCR.ContainsKey("TOTALPAGADO") Then
                hmDetallesCR.Add("TOTALPAGADO", 0)

            End If

            If Not hmDetallesDB.ContainsKey("TOTALPAGADO") Then
                hmDetallesDB.Add("TOTALPAGADO", 0)

            End If

            For Each xDetalle As XmlNode In xNodeEncabezado.SelectNodes("DETALLE")
                ' Tax lines are skipped here; the caller totals them separately into IMPUESTOS.
                If (Not xDetalle.Attributes("IMPUESTO") Is Nothing) AndAlso CDbl(xDetalle.Attributes("IMPUESTO").Value) > 0 Then

                Else

                    If Not hmDetallesDB.ContainsKey(xDetalle.Attributes("NombreCuenta").Value) Then
                        hmDetallesDB.Add(xDetalle.Attributes("NombreCuenta").Value, CDbl(xDetalle.Attributes("Debito").Value))
                    Else
                        hmDetallesDB(xDetalle.Attributes("NombreCuenta").Value) = hmDetallesDB(xDetalle.Attributes("NombreCuenta").Value) + CDbl(xDetalle.Attributes("Debito").Value)
                    End If

                    If Not hmDetallesCR.ContainsKey(xDetalle.Attributes("NombreCuenta").Value) Then
                        hmDetallesCR.Add(xDetalle.Attributes("NombreCuenta").Value, CDbl(xDetalle.Attributes("Credito").Value))
                    Else
                        hmDetallesCR(xDetalle.Attributes("NombreCuenta").Value) = hmDetallesCR(xDetalle.Attributes("NombreCuenta").Value) + CDbl(xDetalle.Attributes("Credito").Value)
                    End If

                    ' Uses the same sign rule as the caller: a positive Credito makes Valor
                    ' negative.
                    If Not hmDetalles.ContainsKey(xDetalle.Attributes("NombreCuenta").Value) Then
                        Dim lvValor2 As Double
                        If CDbl(xDetalle.Attributes("Credito").Value) > 0 Then
                            lvValor2 = CDbl(xDetalle.Attributes("Valor").Value) * -1
                        Else
                            lvValor2 = CDbl(xDetalle.Attributes("Valor").Value)
                        End If
                        hmDetalles.Add(xDetalle.Attributes("NombreCuenta").Value, lvValor2)
                    Else
                        Dim lvValor2 As Double
                        If CDbl(xDetalle.Attributes("Credito").Value) > 0 Then
                            lvValor2 = CDbl(xDetalle.Attributes("Valor").Value) * -1
                        Else
                            lvValor2 = CDbl(xDetalle.Attributes("Valor").Value)
                        End If

                        hmDetalles(xDetalle.Attributes("NombreCuenta").Value) = hmDetalles(xDetalle.Attributes("NombreCuenta").Value) + lvValor2
                    End If



                End If
            Next

        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Builds a FONDEADOR element only when both funder document fields are set, looking the funder
    ''' up by type, hyphen, number. Returns an empty string when either field is empty, no funder is
    ''' found, or the lookup throws.
    ''' </summary>
    Public Function getNodoFondeador(ByVal oRNegocio As FRNKatios) As String
        Try
            Dim lcFondeador As New PrisaDex.Fondeador
            Dim lsCad As String = ""
            If (Not NDocFondeador = "") And (Not TDocFondeador = "") Then

                lcFondeador = oRNegocio.get_FondeadoreXDocumento(TDocFondeador & "-" & NDocFondeador)
                If Not lcFondeador Is Nothing Then
                    lsCad = "<FONDEADOR NOMBRE='" & lcFondeador.Nombre & "' IDCUENTA='" & lcFondeador.FDCuentaRecaudo & "' />"
                    Return lsCad
                End If
            End If
            Return ""
        Catch ex As Exception

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds ldValor to one concept column chosen from lsNombre: PAGADO when the name contains
    ''' PAGADO, otherwise TOTAL when it contains TOTAL, otherwise SC. Returns the CONCEPTO markup
    ''' when a new concept was appended to xConceptosxFondo. Returns Nothing when an existing
    ''' concept was updated or none matched, and &lt;CONCEPTOS/&gt; on any exception.
    ''' </summary>
    Public Function ajusteConceptos(ByVal oCmdEjecutar As SqlCommand, ByVal lsNombre As String, ByVal ldValor As Double, ByVal xConceptosxFondo As XmlDocument) As String
        Dim lsCad As String
        Dim VConceptos As XmlDocument
        Dim oRNegocio As FRNLorrinix
        Dim xAjuste As XmlDocument
        Try
            VConceptos = New XmlDocument
            oRNegocio = New FRNLorrinix(gsIdLorrinix)
            ' The loan's concept list is read through the caller's command; its CONCEPTOSXFONDO
            ' nodes supply the NOMBRE, SIGLA, SC, PAGADO and TOTAL values used below.
            VConceptos = oRNegocio.get_VConceptosPrestamo(Me.IdPrestamo, oCmdEjecutar)


            xAjuste = New XmlDocument
            Dim lDetalleSingle As XmlNode = Nothing


            ' The concept code is the upper-cased name with TOTAL, PAGADO and SCA stripped.
            ' Example: XPAGADO and XSCA both look up SIGLA X.
            lDetalleSingle = VConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@SIGLA='" & lsNombre.ToUpper().Replace("TOTAL", "").Replace("PAGADO", "").Replace("SCA", "") & "']")
            ' Fallback for names that still do not match and contain TOTAL in upper case: drop
            ' TOTAL and the first remaining character, and map a leftover M to concept K. Example:
            ' TOTALCM becomes CM, then M, then SIGLA K; TOTALSI becomes SI, then SIGLA I.
            If lDetalleSingle Is Nothing AndAlso lsNombre.Contains("TOTAL") Then
                If Mid(lsNombre.ToUpper.Replace("TOTAL", ""), 2) = "M" Then
                    lDetalleSingle = VConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@SIGLA='K']")
                Else
                    lDetalleSingle = VConceptos.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@SIGLA='" & Mid(lsNombre.ToUpper.Replace("TOTAL", ""), 2) & "']")
                End If

            End If
            If Not lDetalleSingle Is Nothing Then
                Dim xConcepto As XmlAttribute
                If lsNombre.ToUpper.Trim().ToUpper().Contains("PAGADO") Then

                    ' When xConceptosxFondo already holds this SIGLA, its PAGADO is increased in
                    ' place. Otherwise a new CONCEPTO is built from the loan concept with PAGADO
                    ' already raised by ldValor, and appended under the CONCEPTOS root.
                    If Not xConceptosxFondo.SelectSingleNode("/CONCEPTOS/CONCEPTO[@SIGLA='" & lDetalleSingle.Attributes("SIGLA").Value & "']") Is Nothing Then
                        xConcepto = xConceptosxFondo.SelectSingleNode("/CONCEPTOS/CONCEPTO[@SIGLA='" & lDetalleSingle.Attributes("SIGLA").Value & "']").Attributes("PAGADO")
                        xConcepto.Value = CDbl(xConcepto.Value) + ldValor

                    Else
                        lsCad = lsCad & "<CONCEPTO NOMBRE=""" & lDetalleSingle.Attributes("NOMBRE").Value & """ SIGLA=""" & lDetalleSingle.Attributes("SIGLA").Value & """ SC=""" & CDec(lDetalleSingle.Attributes("SC").Value) & """ PAGADO=""" & CDbl(CDec(lDetalleSingle.Attributes("PAGADO").Value)) + ldValor & """ TOTAL=""" & CDec(lDetalleSingle.Attributes("TOTAL").Value) & """  />"
                        xAjuste.LoadXml(lsCad)
                        xConceptosxFondo.DocumentElement.AppendChild(xConceptosxFondo.ImportNode(xAjuste.DocumentElement, True))


                    End If
                    ' The loan concept itself is raised afterwards, after the new node was built
                    ' from its earlier value, so both end with the same increased PAGADO.
                    xConcepto = lDetalleSingle.Attributes("PAGADO")
                    xConcepto.Value = CDbl(xConcepto.Value) + ldValor
                ElseIf lsNombre.ToUpper.Trim().ToUpper().Contains("TOTAL") Then

                    ' Same update-or-append pattern, applied to the TOTAL column.
                    If Not xConceptosxFondo.SelectSingleNode("/CONCEPTOS/CONCEPTO[@SIGLA='" & lDetalleSingle.Attributes("SIGLA").Value & "']") Is Nothing Then
                        xConcepto = xConceptosxFondo.SelectSingleNode("/CONCEPTOS/CONCEPTO[@SIGLA='" & lDetalleSingle.Attributes("SIGLA").Value & "']").Attributes("TOTAL")
                        xConcepto.Value = CDbl(xConcepto.Value) + ldValor

                    Else
                        lsCad = lsCad & "<CONCEPTO NOMBRE=""" & lDetalleSingle.Attributes("NOMBRE").Value & """ SIGLA=""" & lDetalleSingle.Attributes("SIGLA").Value & """ SC=""" & CDec(lDetalleSingle.Attributes("SC").Value) & """ PAGADO=""" & CDec(lDetalleSingle.Attributes("PAGADO").Value) & """ TOTAL=""" & CDbl(CDec(lDetalleSingle.Attributes("TOTAL").Value)) + ldValor & """  />"
                        xAjuste.LoadXml(lsCad)
                        xConceptosxFondo.DocumentElement.AppendChild(xConceptosxFondo.ImportNode(xAjuste.DocumentElement, True))
                    End If
                    xConcepto = lDetalleSingle.Attributes("TOTAL")
                    xConcepto.Value = CDbl(xConcepto.Value) + ldValor
                Else

                    ' Names containing neither PAGADO nor TOTAL adjust the SC column the same way.
                    If Not xConceptosxFondo.SelectSingleNode("/CONCEPTOS/CONCEPTO[@SIGLA='" & lDetalleSingle.Attributes("SIGLA").Value & "']") Is Nothing Then
                        xConcepto = xConceptosxFondo.SelectSingleNode("/CONCEPTOS/CONCEPTO[@SIGLA='" & lDetalleSingle.Attributes("SIGLA").Value & "']").Attributes("SC")

                        xConcepto.Value = CDbl(xConcepto.Value) + ldValor
                    Else
                        lsCad = lsCad & "<CONCEPTO NOMBRE=""" & lDetalleSingle.Attributes("NOMBRE").Value & """ SIGLA=""" & lDetalleSingle.Attributes("SIGLA").Value & """ SC=""" & CDbl(CDec(lDetalleSingle.Attributes("SC").Value)) + ldValor & """ PAGADO=""" & CDec(lDetalleSingle.Attributes("PAGADO").Value) & """ TOTAL=""" & CDec(lDetalleSingle.Attributes("TOTAL").Value) & """  />"

                        xAjuste.LoadXml(lsCad)
                        xConceptosxFondo.DocumentElement.AppendChild(xConceptosxFondo.ImportNode(xAjuste.DocumentElement, True))
                    End If
                    xConcepto = lDetalleSingle.Attributes("SC")
                    xConcepto.Value = CDbl(xConcepto.Value) + ldValor
                End If

            End If

            ' lsCad is assigned only when a new concept was built; on every other path it stays
            ' Nothing.
            ajusteConceptos = lsCad
        Catch ex As Exception
            ajusteConceptos = "<CONCEPTOS/>"
        End Try
    End Function
    ''' <summary>
    ''' Records an observation on the loan as a journal entry inside one SQL transaction and returns
    ''' a RESPUESTA document. It holds ERROR 0 plus the DIARIO markup on success, or ERROR 10006
    ''' after a rollback; Nothing is returned if the transaction could not be opened. Exceptions
    ''' roll back, close the connection and propagate.
    ''' </summary>
    Public Function add_Cobranza(ByVal Observacion As String, ByVal tdoc As String, ByVal ndoc As String, ByVal lIddiario As String)
        Dim liCtivo As Long
        Dim liCtivoFondo As Long
        Dim lsIdFondo As String
        Dim lsError As String
        Dim oRNegocio As FRNLorrinix
        Dim oCmdEjecutar As SqlCommand
        Dim oSql As GSQL
        Dim lsCtivo As String
        Dim lsCad As String
        Dim lsDescError As String
        Dim xRespuesta As New XmlDocument

        oRNegocio = New FRNLorrinix(gsIdLorrinix)
        ' The fixed fund identifier is used both to draw the consecutive and to process the entry.
        lsIdFondo = "5021"
        oSql = New GSQL(oRNegocio.Conexion)
        oCmdEjecutar = oSql.crearTransaccion(lsError, lsDescError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        Else
            Try
            ' The consecutive comes back as hyphen-separated numbers: the part before the first
            ' hyphen is the fund consecutive and the part after it the general one. Example:
            ' 12-345 gives liCtivoFondo 12 and liCtivo 345.
            lsCtivo = oRNegocio.get_CtivoFondo(lsIdFondo, oCmdEjecutar, lsError)
            liCtivoFondo = CLng(lsCtivo.Split("-"c)(0))
            liCtivo = CLng(lsCtivo.Split("-"c)(1))

            ' A zero-valued entry carries the journal, loan and consecutive numbers, and a single
            ' Observacion value carries the text with the document type and number.
            oDetalle.addEValor(1, lsIdFondo, 0, 0, 0, "Adicion de observacion de cobranza", lIddiario, IdPrestamo, liCtivo, liCtivoFondo)
            oDetalle.addValor("Observacion", "", Observacion, 0, "0", IdPrestamo, ndoc, tdoc, "0", "")

            ' The DIARIO markup is built from oDetalle's header XML before processing and is
            ' returned to the caller inside the success response.
            lsCad = lsCad & "<DIARIO IdDiario=""" & lIddiario & """>"
            lsCad &= "<TIPOTRX MOTOR='PRESTAMOS'>"
            lsCad &= oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
            lsCad &= "</TIPOTRX>"
            lsCad &= "</DIARIO>"

            ' Processing receives the transactional command; the error code in lsError afterwards
            ' alone decides commit or rollback.
            Me.procesar(lsIdFondo, lIddiario, oCmdEjecutar, lsError, True, False, "", "", Nothing, False)

            ' A zero error code commits and closes the connection; any other value rolls back and
            ' reports 10006.
            If CDbl(lsError) = 0 Then
                xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR>" & lsCad & "</RESPUESTA>")
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            Else
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
                xRespuesta.LoadXml("<RESPUESTA><ERROR>10006</ERROR><DESCRIPCION>Error Actualizando Prestamo Venta</DESCRIPCION></RESPUESTA>")
            End If
            Return xRespuesta
            Catch ex As Exception
                ' Rollback is attempted in its own Try so a failing rollback does not hide the
                ' original error. The connection is then closed and the original exception
                ' rethrown.
                Try
                    oCmdEjecutar.Transaction.Rollback()
                Catch
                End Try
                oCmdEjecutar.Connection.Close()
                Throw
            End Try
        End If

    End Function

End Class
