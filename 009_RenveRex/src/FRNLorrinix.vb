' Adjusts loan installment XML and reads related payment data. When a parameter flag marks capital
' or interest as not applying, that amount is zeroed on every installment and taken off its
' totals. It also reads an accrued-installment day count from an embedded payment XML, shortens
' reference labels in amortization ledgers, and prepares raw text for XML.
' aplicaConceptosSegunFLAGS chooses the flag path and passes it to ModificarSaldoConcepto, which
' rewrites the installment document in place. Option Strict Off lets string attribute values be
' subtracted and assigned as numbers.
Option Strict Off
Imports Fachada.BaseDAL
Imports PrisaDex.Entidades
Imports System.Xml
Imports System.Data.SqlClient
Imports PrisaDex.Funciones
Imports System.Drawing.Printing
Imports RenveRex.ArchivosExternos
Imports Trace
Imports WnvPdfMerge
Imports ElraZo

Partial Public Class FRNKatios

    Public Sub aplicaConceptosSegunFLAGS(ByRef xDocCuotas As XmlDocument, ByVal xParametros As XmlDocument)
        ' The /PARAMETROS root is checked first, and /ATRIBUTOS only when the first has no
        ' non-applying flag. The count test matches any TIPO, but the path passed on keeps only
        ' TIPO='CUOTA' flags.
        If xParametros.SelectNodes("/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAG[@APLICA='0']").Count > 0 Then
            ModificarSaldoConcepto(xDocCuotas, xParametros, "/PARAMETROS/ATRIBUTO[@ID='FLAGS']/FLAG[@APLICA='0' and @TIPO='CUOTA']")
        ElseIf xParametros.SelectNodes("/ATRIBUTOS/ATRIBUTO[@ID='FLAGS']/FLAG[@APLICA='0']").Count > 0 Then
            ModificarSaldoConcepto(xDocCuotas, xParametros, "/ATRIBUTOS/ATRIBUTO[@ID='FLAGS']/FLAG[@APLICA='0'  and @TIPO='CUOTA']")
        End If
    End Sub

    Public Sub ModificarSaldoConcepto(ByRef xDocCuotas As XmlDocument, ByVal xParametros As XmlDocument, ByVal sPath As String)
        For Each Flags As XmlNode In xParametros.SelectNodes(sPath)
            If Flags.Attributes("SIGLA") IsNot Nothing Then
                ' The sigla is upper-cased and trimmed, so " k" counts as K. Any other sigla is
                ' ignored.
                Select Case Flags.Attributes("SIGLA").Value.ToUpper.Trim
                    Case "K"
                        Dim capital As Double = 0
                        For Each cuota As XmlNode In xDocCuotas.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")
                            ' The amount must be read before it is zeroed, or nothing would be
                            ' subtracted. Example: Capital 100, CuotaCorriente 150 and CuotaTotal
                            ' 170 become 0, 50 and 70.
                            capital = cuota.Attributes("Capital").Value
                            cuota.Attributes("Capital").Value = 0
                            cuota.Attributes("CuotaCorriente").Value = cuota.Attributes("CuotaCorriente").Value - capital
                            cuota.Attributes("CuotaTotal").Value = cuota.Attributes("CuotaTotal").Value - capital
                        Next
                    Case "I"
                        Dim Interes As Double
                        For Each cuota As XmlNode In xDocCuotas.SelectNodes("/PRESTAMO/CUOTAAPAGAR/Cuota")
                            Interes = cuota.Attributes("Interes").Value
                            cuota.Attributes("Interes").Value = 0
                            cuota.Attributes("CuotaCorriente").Value = cuota.Attributes("CuotaCorriente").Value - Interes
                            cuota.Attributes("CuotaTotal").Value = cuota.Attributes("CuotaTotal").Value - Interes
                        Next
                End Select
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns DIASCUOTACAUSADA, or DIASCUOTACAUSADAPT when bAplicaPagoTotal is set. It returns -1
    ''' when either attribute is missing or on any exception, such as malformed embedded XML or a
    ''' value that is not an integer.
    ''' </summary>
    Public Function getDiasCuotaCausada(ByVal xProductosXFondo As XmlDocument, Optional ByVal bAplicaPagoTotal As Boolean = False) As Integer
        Try
            Dim xAPLPago As New XmlDocument
            Dim intDiasCuotaCausada As Integer = -1

            If Not xProductosXFondo.SelectSingleNode("/RESPUESTA/row/@xAPLPago") Is Nothing Then
                ' The xAPLPago attribute carries a whole XML string, which is parsed into its own
                ' document.
                xAPLPago.LoadXml(xProductosXFondo.SelectSingleNode("/RESPUESTA/row/@xAPLPago").Value)

                If Not bAplicaPagoTotal Then
                    If Not xAPLPago.SelectSingleNode("/PAGOS/@DIASCUOTACAUSADA") Is Nothing Then intDiasCuotaCausada =
                        xAPLPago.SelectSingleNode("/PAGOS/@DIASCUOTACAUSADA").Value
                Else
                    If Not xAPLPago.SelectSingleNode("/PAGOS/@DIASCUOTACAUSADAPT") Is Nothing Then intDiasCuotaCausada =
                        xAPLPago.SelectSingleNode("/PAGOS/@DIASCUOTACAUSADAPT").Value
                End If
            End If

            Return intDiasCuotaCausada
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Works on each Diario line of the amortization ledger, changing its Dato2 attribute in place.
    ''' </summary>
    Public Function reemplazarNombres(ByRef xAmortizacion As XmlDocument)
        For Each lineaAmortizacion As XmlNode In xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/Cuota/Diario")
            If lineaAmortizacion.Attributes("Dato2") IsNot Nothing Then
                If lineaAmortizacion.Attributes("Dato2").InnerText.Contains("-") Then
                    ' Split("-")(1) keeps only the second segment. "12-ABONO" becomes "ABONO",
                    ' "A-B-C" becomes "B", and "-X" becomes "X".
                    lineaAmortizacion.Attributes("Dato2").Value =
                        lineaAmortizacion.Attributes("Dato2").InnerText.Split("-")(1)
                End If
                ' This runs after the split, so "01-APLSALDOS" ends as "APL SALDOS".
                If lineaAmortizacion.Attributes("Dato2").InnerText = "APLSALDOS" Then _
                    lineaAmortizacion.Attributes("Dato2").Value = "APL SALDOS"
            ElseIf lineaAmortizacion.Attributes("Dato2") IsNot Nothing Then
                If lineaAmortizacion.Attributes("Dato2").InnerText.Contains("-") Then
                    lineaAmortizacion.Attributes("Dato2").Value =
                        lineaAmortizacion.Attributes("Dato2").InnerText.Split("-")(1)
                End If
                If lineaAmortizacion.Attributes("Dato2").InnerText = "APLSALDOS" Then _
                    lineaAmortizacion.Attributes("Dato2").Value = "APL SALDOS"
            End If
        Next
    End Function

    ''' <summary>
    ''' Applies the same relabelling to TRX header rows. Both spellings are tried because XML
    ''' attribute names are case-sensitive.
    ''' </summary>
    Public Function reemplazarNombresEncabezados(ByRef xAmortizacion As XmlDocument)
        For Each lineaAmortizacion As XmlNode In xAmortizacion.SelectNodes("PRESTAMO/AmortizacionAlDia/ENCABEZADODIARIO/TRX")
            If lineaAmortizacion.Attributes("REFERENCIA") IsNot Nothing Then
                If lineaAmortizacion.Attributes("REFERENCIA").InnerText.Contains("-") Then
                    lineaAmortizacion.Attributes("REFERENCIA").Value =
                        lineaAmortizacion.Attributes("REFERENCIA").InnerText.Split("-")(1)
                End If
                If lineaAmortizacion.Attributes("REFERENCIA").InnerText = "APLSALDOS" Then _
                    lineaAmortizacion.Attributes("REFERENCIA").Value = "APL SALDOS"
            ElseIf lineaAmortizacion.Attributes("Referencia") IsNot Nothing Then
                If lineaAmortizacion.Attributes("Referencia").InnerText.Contains("-") Then
                    lineaAmortizacion.Attributes("Referencia").Value =
                        lineaAmortizacion.Attributes("Referencia").InnerText.Split("-")(1)
                End If
                If lineaAmortizacion.Attributes("Referencia").InnerText = "APLSALDOS" Then _
                    lineaAmortizacion.Attributes("Referencia").Value = "APL SALDOS"
            End If
        Next
    End Function

    ''' <summary>
    ''' Every &amp; is escaped, so already-escaped text such as "&amp;lt;" becomes "&amp;amp;lt;".
    ''' The characters with codes 31 and 25 are removed.
    ''' </summary>
    Public Function reemplazarCaracteresXML(ByVal sXML As String) As String
        Return sXML.Replace("&", "&amp;").Replace(System.Convert.ToChar(System.Convert.ToByte(31)).ToString(),
                                                   "").Replace(System.Convert.ToChar(System.Convert.ToByte(25)).ToString(), "")
    End Function

End Class

''' <summary>
''' FRNLorrinix is the other name of FRNKatios; its callers build it as New FRNLorrinix(id).
''' </summary>
<Serializable()> Public Class FRNLorrinix
    Inherits FRNKatios

    Sub New(ByVal isIdLorrinix As String)
        ' Passes the identifier on to the FRNKatios constructor.
        MyBase.New(isIdLorrinix)
    End Sub

    ''' <summary>
    ''' Calls the base parameterless constructor implicitly.
    ''' </summary>
    Sub New()
    End Sub
End Class
