' Decides, from rules stored in a product's XML, whether a payment moment, or one named policy
' within that moment, applies to the current request. Both methods take the product XML from
' oPrstm.XProductoO or fetch it through FRNLorrinix, parse its xAPLPago attribute as a document
' rooted at PAGOS, and select TIPO nodes by the uppercased moment name. The CONDICION nodes inside
' one group are ANDed, and the groups are ORed: the first group that fully passes ends the search.
' Operands are resolved through retomarValor against xParametros and compared as numbers when both
' are numeric, otherwise as strings. validarPolitica also stores the moment and policy in
' gsMomento and gsTipo, and the product's EXCEPCIONES list can veto a policy that passed.
Imports System.Data.SqlClient

Partial Public Class ABCuotas
    Implements MetodPago

    ''' <summary>
    ''' Returns True when the moment has no REGLAS groups, or when any one group has every condition
    ''' true. If every group fails, the result is the last group's False.
    ''' </summary>
    Private Function validarMomento(ByVal sMomento As String, ByRef xParametros As System.Xml.XmlDocument, ByVal oCmdEjecutar As SqlCommand, Optional bSAF As Boolean = False, Optional bVEspecida As Boolean = False, Optional xNodeC As Xml.XmlNode = Nothing) As Boolean Implements MetodPago.validarMomento
        Dim bValido As Boolean = True
        ' Marks an operand as non-numeric. An operand that really parses to -1 is therefore
        ' compared as a string.
        Dim error3 As Decimal = -1
        Dim ofrnk As New FRNLorrinix(oPrstm.IdLorrinix)
        Dim xProducto As System.Xml.XmlDocument
        Dim busXProd As System.Xml.XmlDocument
        ' The product XML already held on oPrstm is reused, so the fetch through ofrnk runs on the
        ' caller's command only when none is held.
        If oPrstm.XProductoO Is Nothing Then
            xProducto = ofrnk.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xProducto = oPrstm.XProductoO
        End If

        If Not xProducto Is Nothing Then
            busXProd = New System.Xml.XmlDocument
            ' The xAPLPago attribute holds a whole XML document. The later XPath queries start
            ' with PAGOS, so that must be its root element.
            busXProd.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
        End If
        Dim Ref As String = ""

        ' REF from the request parameters is what any condition carrying a REF attribute is
        ' matched against. It stays empty when the request has none.
        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then Ref = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText

        If Not busXProd Is Nothing Then
            ' XPath attribute matching is case-sensitive, and the moment is uppercased here, so
            ' NOMBRE values in the product XML must be uppercase to match.
            Dim xNodosL As System.Xml.XmlNodeList = busXProd.SelectNodes("PAGOS/POLITICAS/TIPO[@NOMBRE='" & sMomento.ToUpper.Trim & "']/REGLAS")
            ' A moment with no rules defined counts as valid.
            If xNodosL.Count = 0 Then bValido = True
            For Each xNodoM As System.Xml.XmlNode In xNodosL
                ' Each group starts valid and is ANDed with its conditions, so a group with no
                ' CONDICION nodes passes.
                bValido = True
                For Each xNodoC As Xml.XmlNode In xNodoM.SelectNodes("CONDICION")
                    Dim valor1, valor2, ref1, operador As String
                    If Not xNodoC.Attributes("VALOR1") Is Nothing Then valor1 = xNodoC.Attributes("VALOR1").Value
                    If Not xNodoC.Attributes("VALOR2") Is Nothing Then valor2 = xNodoC.Attributes("VALOR2").Value
                    If Not xNodoC.Attributes("REF") Is Nothing Then ref1 = xNodoC.Attributes("REF").Value
                    If Not xNodoC.Attributes("OPERADOR") Is Nothing Then operador = xNodoC.Attributes("OPERADOR").Value
                    ' A lone VALOR1 with no operator and no VALOR2 is a boolean test: the resolved
                    ' value must convert with CBool. This call omits bSAF, bVEspecida and xNodeC,
                    ' unlike the comparisons below.
                    If valor2.Trim = "" AndAlso operador.Trim = "" AndAlso valor1.Trim <> "" Then
                        bValido = bValido And CBool(retomarValor(valor1.Trim, xParametros, oCmdEjecutar))
                    Else
                        Dim valor1D As Decimal = error3, valor2D As Decimal = error3, valor1S, valor2S, valor11, valor22, valor111, valor222, valorIgual, valorDistinto As String
                        valor1S = retomarValor(valor1.Trim, xParametros, oCmdEjecutar, bSAF, bVEspecida, xNodeC)
                        valor2S = retomarValor(valor2.Trim, xParametros, oCmdEjecutar, bSAF, bVEspecida, xNodeC)
                        ' Numbers are compared numerically, not as text. For example, "10" MAY "9"
                        ' is True here (10 > 9), while as strings "10" sorts before "9" and the
                        ' test would be False.
                        If IsNumeric(valor1S) Then valor1D = CDec(valor1S)
                        If IsNumeric(valor2S) Then valor2D = CDec(valor2S)
                        Select Case operador.Trim.ToUpper
                            Case "="
                                ' The Decimal comparison is used only when both sides parsed as
                                ' numbers. Otherwise the raw resolved strings are compared.
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D = valor2D
                                Else
                                    bValido = bValido And valor1S = valor2S
                                End If
                            Case "MEN"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D < valor2D
                                Else
                                    bValido = bValido And valor1S < valor2S
                                End If
                            Case "MAY"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D > valor2D
                                Else
                                    bValido = bValido And valor1S > valor2S
                                End If
                            Case "MAYIG"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D >= valor2D
                                Else
                                    bValido = bValido And valor1S >= valor2S
                                End If
                            Case "MENIG"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D <= valor2D
                                Else
                                    bValido = bValido And valor1S <= valor2S
                                End If
                            Case "DIFF"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D <> valor2D
                                Else
                                    bValido = bValido And valor1S <> valor2S
                                End If
                            Case "> ALL"
                                ' The ALL operators split VALOR2's resolved value on commas and
                                ' compare VALOR1 as a string against every item. For example, "B"
                                ' with "> ALL" against "A,C" gives True then False, so the result
                                ' is False. Items are not trimmed.
                                For Each valor11 In valor2S.Split(",")
                                    bValido = bValido And valor1S > valor11
                                Next
                            Case "< ALL"
                                For Each valor111 In valor2S.Split(",")
                                    bValido = bValido And valor1S < valor111
                                Next
                            Case "<= ALL"
                                For Each valor22 In valor2S.Split(",")
                                    bValido = bValido And valor1S <= valor22
                                Next
                            Case ">= ALL"
                                For Each valor222 In valor2S.Split(",")
                                    bValido = bValido And valor1S >= valor222
                                Next
                            Case "= ALL"
                                For Each valorIgual In valor2S.Split(",")
                                    bValido = bValido And valor1S = valorIgual
                                Next
                            Case "DIFF ALL"
                                For Each valorDistinto In valor2S.Split(",")
                                    bValido = bValido And valor1S <> valorDistinto
                                Next
                        End Select
                    End If
                    ' A REF on a condition further requires the request's REF to match it,
                    ' ignoring case and surrounding spaces, whatever the comparison gave.
                    If ref1.Trim <> "" Then
                        bValido = bValido And ref1.Trim.ToUpper = Ref.Trim.ToUpper
                    End If
                Next
                ' A passing group short-circuits the remaining groups (OR semantics).
                If bValido Then
                    Exit For
                End If
            Next
        End If
        ' Stays True when no product XML was available, because no rule was evaluated.
        Return bValido
    End Function

    ''' <summary>
    ''' Unlike validarMomento, a policy that is not defined under the moment is invalid. Only the
    ''' six single-value operators are recognised here, so an ALL operator leaves the result
    ''' unchanged.
    ''' </summary>
    Private Function validarPolitica(ByVal sMomento As String, ByVal sPolitica As String, ByRef xParametros As System.Xml.XmlDocument, ByVal oCmdEjecutar As SqlCommand, Optional bSAF As Boolean = False, Optional bVEspecida As Boolean = False, Optional xNodeC As Xml.XmlNode = Nothing) As Boolean Implements MetodPago.validarPolitica

        ' These class fields are set before any evaluation, so they hold this moment and policy
        ' even when the method returns False.
        gsTipo = sPolitica
        gsMomento = sMomento
        Dim bValido As Boolean = True
        Dim ofrnk As New FRNLorrinix(oPrstm.IdLorrinix)

        Dim xRef As String
        Dim tipoAbono As String = String.Empty
        Dim valorInicial As String = String.Empty
        Dim busXml As New System.Xml.XmlDocument
        'datos abono

        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MABC']") Is Nothing Then
            ' The MABC attribute carries an ABONO document whose TIPO and METODOINICIAL feed the
            ' exception check at the end. Without it both stay empty and that check is skipped.
            Try
                busXml.LoadXml(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='MABC']").InnerXml)
                If Not busXml.SelectSingleNode("ABONO/TIPO") Is Nothing Then tipoAbono = busXml.SelectSingleNode("ABONO/TIPO").InnerText

                If Not busXml.SelectSingleNode("ABONO/METODOINICIAL") Is Nothing Then valorInicial = busXml.SelectSingleNode("ABONO/METODOINICIAL").InnerText

            Catch ex As Exception
                ' Unparseable MABC content is treated as having no payment type or initial method,
                ' which disables the exception check instead of failing validation.
                busXml.LoadXml("<ABONO><TIPO></TIPO><METODOINICIAL></METODOINICIAL></ABONO>")
                tipoAbono = String.Empty
                valorInicial = String.Empty
            End Try
        End If

        Dim busXProd As System.Xml.XmlDocument
        Dim xProducto As System.Xml.XmlDocument
        Dim error3 As Decimal = -1
        ' Same product lookup as in validarMomento: the cached XML is used first, then the fetch
        ' through ofrnk.
        If oPrstm.XProductoO Is Nothing Then
            xProducto = ofrnk.empresa_DProductosxFondoTrx(oPrstm.Producto, oCmdEjecutar)
        Else
            xProducto = oPrstm.XProductoO
        End If

        If Not xProducto Is Nothing Then
            busXProd = New System.Xml.XmlDocument
            busXProd.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
        End If
        xRef = ""

        If Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']") Is Nothing Then xRef = xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='REF']").InnerText
        If Not busXProd Is Nothing Then
            ' Both moment and policy names are uppercased, so the TIPO and POLITICA NOMBRE
            ' attributes in the product XML must be uppercase.
            Dim xNodosL As System.Xml.XmlNodeList = busXProd.SelectNodes("PAGOS/POLITICAS/TIPO[@NOMBRE='" & sMomento.ToUpper.Trim & "']/POLITICA[@NOMBRE='" & sPolitica.Trim.ToUpper & "']")
            ' No matching POLITICA node makes the policy invalid. When busXProd is Nothing this
            ' block is skipped and the result stays True.
            If xNodosL.Count = 0 Then bValido = bValido And False
            For Each xNodoM As System.Xml.XmlNode In xNodosL
                bValido = True
                For Each xNodoC As Xml.XmlNode In xNodoM.SelectNodes("CONDICION")
                    Dim valor1, valor2, ref1, operador As String
                    If Not xNodoC.Attributes("VALOR1") Is Nothing Then valor1 = xNodoC.Attributes("VALOR1").Value
                    If Not xNodoC.Attributes("VALOR2") Is Nothing Then valor2 = xNodoC.Attributes("VALOR2").Value
                    If Not xNodoC.Attributes("REF") Is Nothing Then ref1 = xNodoC.Attributes("REF").Value
                    If Not xNodoC.Attributes("OPERADOR") Is Nothing Then operador = xNodoC.Attributes("OPERADOR").Value
                    ' Same boolean shortcut as in validarMomento: VALOR1 alone is resolved and
                    ' converted with CBool.
                    If valor2.Trim = "" AndAlso operador.Trim = "" AndAlso valor1.Trim <> "" Then
                        bValido = bValido And
                        CBool(retomarValor(valor1.Trim, xParametros, oCmdEjecutar))
                    Else
                        Dim valor1D As Decimal = error3, valor2D As Decimal = error3
                        Dim valor1S, valor2S As String
                        valor1S = retomarValor(valor1.Trim, xParametros, oCmdEjecutar, bSAF, bVEspecida, xNodeC)
                        valor2S = retomarValor(valor2.Trim, xParametros, oCmdEjecutar, bSAF, bVEspecida, xNodeC)
                        If IsNumeric(valor1S) Then valor1D = CDec(valor1S)
                        If IsNumeric(valor2S) Then valor2D = CDec(valor2S)
                        ' For example, "5" MENIG "5.00" parses both sides to 5 and passes,
                        ' although the strings differ.
                        Select Case operador.Trim.ToUpper
                            Case "="
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D = valor2D
                                Else
                                    bValido = bValido And valor1S = valor2S
                                End If
                            Case "MEN"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D < valor2D
                                Else
                                    bValido = bValido And valor1S < valor2S
                                End If
                            Case "MAY"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D > valor2D
                                Else
                                    bValido = bValido And valor1S > valor2S
                                End If
                            Case "MAYIG"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D >= valor2D
                                Else
                                    bValido = bValido And valor1S >= valor2S
                                End If
                            Case "MENIG"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D <= valor2D
                                Else
                                    bValido = bValido And valor1S <= valor2S
                                End If
                            Case "DIFF"
                                If valor1D <> error3 AndAlso valor2D <> error3 Then
                                    bValido = bValido And valor1D <> valor2D
                                Else
                                    bValido = bValido And valor1S <> valor2S
                                End If
                        End Select
                    End If
                    ' The REF requirement is ANDed into the same group result as the comparisons.
                    If ref1.Trim <> "" Then
                        bValido = bValido And ref1.Trim.ToUpper = xRef.Trim.ToUpper
                    End If
                Next
                ' As in validarMomento, the first fully passing POLITICA group decides the result.
                If bValido Then
                    Exit For
                End If
            Next
        End If

        ' Exceptions can only turn a passing result into False. They are checked only when the
        ' request supplied both a payment type and an initial method.
        If Not tipoAbono.Trim = String.Empty AndAlso Not valorInicial.Trim = String.Empty AndAlso bValido AndAlso Not busXProd Is Nothing Then
            For Each xexnode As Xml.XmlNode In busXProd.SelectNodes("PAGOS/EXCEPCIONES/EXCEPCION")
                ' An EXCEPCION counts only when it has all three attributes, although
                ' METODODOFINAL is only checked for presence and its value is never compared.
                If Not xexnode.Attributes("TIPO") Is Nothing AndAlso Not xexnode.Attributes("METODOINICIAL") Is Nothing AndAlso Not xexnode.Attributes("METODODOFINAL") Is Nothing Then
                    If xexnode.Attributes("TIPO").Value.Trim.ToUpper = tipoAbono.Trim.ToUpper AndAlso xexnode.Attributes("METODOINICIAL").Value.Trim.ToUpper = valorInicial.Trim.ToUpper Then
                        ' The exception blocks this policy only when it lists a POLITICA child
                        ' with TIPO equal to the moment and NOMBRE equal to the policy, both
                        ' uppercase.
                        If Not xexnode.SelectSingleNode("POLITICA[@TIPO='" & sMomento.Trim.ToUpper & "' and @NOMBRE='" & sPolitica.Trim.ToUpper & "']") Is Nothing Then bValido = False
                    End If
                End If
                If Not bValido Then Exit For
            Next
        End If


        ' True means the policy's conditions passed and no matching exception blocked it, or that
        ' no product XML was available to check.
        Return bValido
    End Function

End Class
