' Both methods report whether a payment concept is flagged to respect liquidation (RLIQ) or
' certification (RCERT) in a payment-total XML document. That document is built lazily and handed
' back through the ByRef argument, so the caller can pass it into later calls of either method.
' When it is Nothing, the product data from empresa_DProductosxFondoTrx is cached in XProductoO
' and its PagoTotal attribute is parsed. Each PGTOTAL candidate approved by validarReglasPagoTotal
' then replaces the document.
Option Strict Off
Imports System
Imports System.Xml
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

    Public Function respetaLiquidacion(ByVal loRNAKatios As FRNKatios, _
                                       ByVal oCmdEjecutar As SqlClient.SqlCommand, _
                                       ByVal xParametros As System.Xml.XmlDocument, _
                                       ByRef xPagoTotal As System.Xml.XmlDocument, _
                                       ByVal sConcepto As String) As Boolean

        Dim oXmlResultadoTemp As System.Xml.XmlDocument
        Dim xRespuestaLocal2 As System.Xml.XmlDocument
        Dim oParametroTemp As Xml.XmlNode
        Dim oPagoN As Xml.XmlNode
        Try
            oXmlResultadoTemp = New System.Xml.XmlDocument
            xRespuestaLocal2 = New System.Xml.XmlDocument

            If xPagoTotal Is Nothing Then
                xPagoTotal = New System.Xml.XmlDocument

                ' XProductoO is shared instance state, so only the first call that builds a
                ' document queries the database. Later calls reuse the cached result.
                If Me.XProductoO Is Nothing Then
                    oXmlResultadoTemp = loRNAKatios.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
                    XProductoO = oXmlResultadoTemp
                Else
                    oXmlResultadoTemp = XProductoO
                End If

                oParametroTemp = oXmlResultadoTemp.SelectSingleNode("/RESPUESTA/row")
                xRespuestaLocal2.LoadXml(oParametroTemp.Attributes("xAPLPago").Value)
                xPagoTotal.LoadXml(oParametroTemp.Attributes("PagoTotal").Value)

                ' A candidate that passes validation reloads xPagoTotal with that candidate as its
                ' root element. If none passes, the full parsed PagoTotal document is kept.
                For Each oPagoN In xPagoTotal.SelectNodes("/PGTOTAL/PGTOTAL")
                    If loRNAKatios.validarReglasPagoTotal(xParametros, Me, oCmdEjecutar, oPagoN) Then
                        xPagoTotal.LoadXml(oPagoN.OuterXml)
                    End If
                Next
            End If

            ' The path is relative to the document, so it needs a root PGTOTAL with PTOTAL
            ' children. For example, sConcepto "X" matches <PGTOTAL><PTOTAL NOMBRE="X"
            ' RLIQ="1"/></PGTOTAL>.
            If xPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='" & sConcepto & "' and @RLIQ='1']") IsNot Nothing Then
                Return True
            End If

            Return False
        Catch ex As Exception
            ' A missing row or attribute, malformed XML, or a quote inside sConcepto that breaks
            ' the XPath all return False. Once xPagoTotal has been assigned, a failure leaves it
            ' as an empty document, and later calls then return False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same steps as respetaLiquidacion, except that the final check tests RCERT instead of RLIQ.
    ''' </summary>
    Public Function respetaCertificacion(ByVal loRNAKatios As FRNKatios, _
                                          ByVal oCmdEjecutar As SqlClient.SqlCommand, _
                                          ByVal xParametros As System.Xml.XmlDocument, _
                                          ByRef xPagoTotal As System.Xml.XmlDocument, _
                                          ByVal sConcepto As String) As Boolean

        Dim oXmlResultadoTemp As System.Xml.XmlDocument
        Dim xRespuestaLocal2 As System.Xml.XmlDocument
        Dim oParametroTemp As Xml.XmlNode
        Dim oPagoN As Xml.XmlNode
        Try
            oXmlResultadoTemp = New System.Xml.XmlDocument
            xRespuestaLocal2 = New System.Xml.XmlDocument

            If xPagoTotal Is Nothing Then
                xPagoTotal = New System.Xml.XmlDocument

                If Me.XProductoO Is Nothing Then
                    oXmlResultadoTemp = loRNAKatios.empresa_DProductosxFondoTrx(Producto, oCmdEjecutar)
                    XProductoO = oXmlResultadoTemp
                Else
                    oXmlResultadoTemp = XProductoO
                End If

                oParametroTemp = oXmlResultadoTemp.SelectSingleNode("/RESPUESTA/row")
                xRespuestaLocal2.LoadXml(oParametroTemp.Attributes("xAPLPago").Value)
                xPagoTotal.LoadXml(oParametroTemp.Attributes("PagoTotal").Value)

                For Each oPagoN In xPagoTotal.SelectNodes("/PGTOTAL/PGTOTAL")
                    If loRNAKatios.validarReglasPagoTotal(xParametros, Me, oCmdEjecutar, oPagoN) Then
                        xPagoTotal.LoadXml(oPagoN.OuterXml)
                    End If
                Next
            End If

            If xPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='" & sConcepto & "' and @RCERT='1']") IsNot Nothing Then
                Return True
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
