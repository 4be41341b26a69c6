' Applies late-charge (mora) rules to one installment node while a payment is processed, using the
' product's PagoCuota settings and an optional flags document. Both methods first get the product
' XML, either cached on oPrstm or fetched through FRNKatios, and then read the concept list from
' its first /RESPUESTA/row. Under methodology 1, aplicarMetodologiaMoraC spends the payment on the
' general and per-concept mora amounts; under methodology 2 it records per-concept mora as detail
' lines on oPrstm.oDetalle. aplicarMetodologiaMoraCS zeroes those same mora attributes under
' methodology 1. Both change xNodeP in place.
Imports System.Xml
Imports PrisaDex
Imports System.Security.Principal
Imports System.Data.SqlClient

Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' dValorPago and bPagaCuotaCompleta are ByRef, so the caller sees the payment left over and
    ''' whether it ran out. For methodology 1, xNodeP must carry ValorMoraC or a
    ''' NullReferenceException follows. Any code other than 1 or 2 changes no argument and returns
    ''' False.
    ''' </summary>
    Public Function aplicarMetodologiaMoraC(ByVal sMetodologiaMora As String, ByRef xNodeP As XmlNode, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean,
                                          ByRef bPagaCuotaCompleta As Boolean, ByRef xPagoContabilidad As XmlNode, oCmdEjecutar As SqlCommand, Optional isFirst As Boolean = False,
                                            Optional sFlags As String = Nothing) As Boolean
        Dim bRetorno As Boolean = False
        Dim oXPCuota = New XmlDocument
        Dim oXProducto As XmlDocument = New XmlDocument
        ' Built from oPrstm.IdKatios; it serves both the product lookup and the methodology 2
        ' concept query.
        Dim oKat = New FRNKatios(oPrstm.IdKatios)
        Dim dicValNoIngReales As New Dictionary(Of String, Decimal)
        Dim dicValNoIngNCont As New Dictionary(Of String, Decimal)

        Dim iCodPrestamoS As Long
        Dim sNoDocS As String
        'Buscar parametrizacion del producto
        If oPrstm.XProductoO Is Nothing Then
            ' The product XML is fetched only when the loan has none cached; otherwise the cached
            ' document is reused as it is.
            oXProducto = oKat.empresa_DProductosxFondo(oPrstm.Producto)
        Else : oXProducto = oPrstm.XProductoO
        End If
        Dim xFlagsO As XmlDocument
        ' A Nothing or empty sFlags leaves xFlagsO as Nothing. Every per-concept branch below is
        ' then skipped, so methodology 1 handles only ValorMoraC and methodology 2 records
        ' nothing.
        If Not sFlags Is Nothing Then
            If Not sFlags = "" Then
                xFlagsO = New XmlDocument
                xFlagsO.LoadXml(sFlags)
            End If
        End If

        ' Only the first row is read. Its PagoCuota attribute holds an XML string whose
        ' PGCUOTA/PCUOTA entries describe each concept through NOMBRE, SIGLA, REGLA and ACTIVO.
        Dim oNodo = oXProducto.SelectSingleNode("/RESPUESTA/row")
        oXPCuota.LoadXml(oNodo.Attributes("PagoCuota").InnerText)
        sNoDocS = ""
        iCodPrestamoS = 0
        Select Case sMetodologiaMora
            Case "1" 'Aplicar la mora pendiente por pagar primero
                ' General mora is paid before any per-concept mora. For example, a payment of 100
                ' against a ValorMoraC of 30 leaves 70 for the concepts below.
                If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value) Then
                    dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value)
                    xNodeP.Attributes.GetNamedItem("ValorMoraC").Value = CDec(xNodeP.Attributes.GetNamedItem("ValorMoraC").Value)
                Else
                    ' The payment does not cover ValorMoraC: the attribute is set to the amount
                    ' that was available, so 20 paid against 30 leaves it at 20. The zeroed
                    ' payment and the cleared flag tell the caller the installment was not fully
                    ' paid.
                    xNodeP.Attributes.GetNamedItem("ValorMoraC").Value = CDec(dValorPago)
                    dValorPago = 0
                    bPagaCuotaCompleta = False
                End If
                ' Concepts are paid in document order. A concept qualifies only if it has REGLA
                ' MORA, ACTIVO true, a FLAG with the same NOMBRE whose MORA is true, and a
                ' ValorMora plus SIGLA attribute on xNodeP.
                For Each xNode As XmlNode In oXPCuota.SelectNodes("PGCUOTA/PCUOTA")
                    If Not xNode.Attributes("REGLA") Is Nothing Then
                        ' ACTIVO's text is converted implicitly to Boolean, so it must be present
                        ' and convertible wherever REGLA exists.
                        If xNode.Attributes("ACTIVO").Value Then
                            If xNode.Attributes("REGLA").Value.Trim = "MORA" And xNode.Attributes("ACTIVO").Value Then
                                If Not xFlagsO Is Nothing Then
                                    If Not xFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']") Is Nothing Then
                                        If CBool(xFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']").Attributes("MORA").Value) Then
                                            If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value) Is Nothing Then
                                                ' With 70 left and a concept mora of 50, the payment
                                                ' drops to 20 and the attribute to 0. A next concept
                                                ' owing 40 is then reduced to 20, and the payment to
                                                ' 0.
                                                If dValorPago >= CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value) Then
                                                    dValorPago -= CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value)
                                                    xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value = 0
                                                Else
                                                    xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value = CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value) - dValorPago
                                                    dValorPago = 0
                                                    bPagaCuotaCompleta = False
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                bRetorno = True
            ' Methodology 2 records mora and never touches dValorPago or bPagaCuotaCompleta.
            Case "2"
                ' isFirst starts a new ADetalle on the loan. Calls with isFirst False keep adding
                ' to the existing one.
                If isFirst Then oPrstm.oDetalle = New ADetalle
                Dim valConceptosV As New XmlDocument
                ' The loan's concept values are fetched with the caller's SqlCommand.
                valConceptosV = oKat.get_VConceptosPrestamo(oPrstm.IdPrestamo, oCmdEjecutar)
                For Each xNode As XmlNode In oXPCuota.SelectNodes("PGCUOTA/PCUOTA")
                    ' The match needs both NOMBRE and SIGLA; when there is none, the three amounts
                    ' stay at 0.
                    Dim node1 = valConceptosV.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "' and @SIGLA='" & xNode.Attributes("SIGLA").Value & "']")
                    Dim nPagado As Decimal = 0, nSaldoC As Decimal = 0, Total As Decimal = 0
                    If Not node1 Is Nothing Then
                        nPagado = node1.Attributes("PAGADO").Value
                        nSaldoC = node1.Attributes("SC").Value
                        Total = node1.Attributes("TOTAL").Value
                    End If

                    ' ACTIVO is not checked here, unlike in methodology 1, so a flagged MORA
                    ' concept is recorded even when inactive.
                    If Not xNode.Attributes("REGLA") Is Nothing Then
                        If xNode.Attributes("REGLA").Value.Trim = "MORA" Then
                            If Not xFlagsO Is Nothing Then
                                If Not xFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']") Is Nothing Then
                                    If CBool(xFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']").Attributes("MORA").Value) Then
                                        If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value) Is Nothing Then
                                            ' CBool of the decimal is False for zero, so only a
                                            ' non-zero mora amount produces a detail line.
                                            If CBool(CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value)) Then
                                                Total += CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value)
                                                oPrstm.oDetalle.addValor("I" & xNode.Attributes("SIGLA").Value & "TOTAL", "DB", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value), "", CDec(xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value), oPrstm.IdPrestamo, oPrstm.NDoc, oPrstm.TDoc, "0", "")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                bRetorno = True
        End Select

        ' True means only that the methodology code was recognised, not that any mora was paid or
        ' recorded.
        Return bRetorno
    End Function

    ''' <summary>
    ''' Same setup as aplicarMetodologiaMoraC, but methodology 1 clears mora instead of charging a
    ''' payment against it. dValorPago and bPagaCuotaCompleta are never changed here, and any code
    ''' other than 1 returns False.
    ''' </summary>
    Public Function aplicarMetodologiaMoraCS(ByVal sMetodologiaMora As String, ByRef xNodeP As XmlNode, ByRef dValorPago As Decimal, ByVal bAplicaSF As Boolean,
                                       ByRef bPagaCuotaCompleta As Boolean, ByRef xPagoContabilidad As XmlNode, oCmdEjecutar As SqlCommand, Optional isFirst As Boolean = False,
                                         Optional sFlags As String = Nothing) As Boolean
        Dim bRetorno As Boolean = False
        Dim oXPCuota = New XmlDocument
        Dim oXProducto As XmlDocument = New XmlDocument
        Dim oKat = New FRNKatios(oPrstm.IdKatios)
        Dim dicValNoIngReales As New Dictionary(Of String, Decimal)
        Dim dicValNoIngNCont As New Dictionary(Of String, Decimal)

        Dim iCodPrestamoS As Long
        Dim sNoDocS As String
        'Buscar parametrizacion del producto
        If oPrstm.XProductoO Is Nothing Then
            oXProducto = oKat.empresa_DProductosxFondo(oPrstm.Producto)
        Else : oXProducto = oPrstm.XProductoO
        End If
        Dim xFlagsO As XmlDocument
        If Not sFlags Is Nothing Then
            If Not sFlags = "" Then
                xFlagsO = New XmlDocument
                xFlagsO.LoadXml(sFlags)
            End If
        End If
        Dim oNodo = oXProducto.SelectSingleNode("/RESPUESTA/row")
        oXPCuota.LoadXml(oNodo.Attributes("PagoCuota").InnerText)
        sNoDocS = ""
        iCodPrestamoS = 0
        Select Case sMetodologiaMora
            Case "1"
                ' ValorMoraC must exist and is always zeroed; ValorMoraTotal and ValorMoraCA are
                ' zeroed only when present.
                xNodeP.Attributes.GetNamedItem("ValorMoraC").Value = 0
                If Not xNodeP.Attributes("ValorMoraTotal") Is Nothing Then
                    xNodeP.Attributes.GetNamedItem("ValorMoraTotal").Value = 0
                End If
                If Not xNodeP.Attributes("ValorMoraCA") Is Nothing Then
                    xNodeP.Attributes.GetNamedItem("ValorMoraCA").Value = 0
                End If
                ' Per-concept mora is cleared under the same REGLA, ACTIVO and flag conditions
                ' that methodology 1 of aplicarMetodologiaMoraC uses to charge it, so the same
                ' attributes are affected in both.
                For Each xNode As XmlNode In oXPCuota.SelectNodes("PGCUOTA/PCUOTA")
                    If Not xNode.Attributes("REGLA") Is Nothing Then
                        If xNode.Attributes("ACTIVO").Value Then
                            If xNode.Attributes("REGLA").Value.Trim = "MORA" And xNode.Attributes("ACTIVO").Value Then
                                If Not xFlagsO Is Nothing Then
                                    If Not xFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']") Is Nothing Then
                                        If CBool(xFlagsO.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" & xNode.Attributes("NOMBRE").Value & "']").Attributes("MORA").Value) Then
                                            If Not xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value) Is Nothing Then
                                                xNodeP.Attributes.GetNamedItem("ValorMora" & xNode.Attributes("SIGLA").Value).Value = 0
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                bRetorno = True
        End Select

        Return bRetorno
    End Function
End Class
