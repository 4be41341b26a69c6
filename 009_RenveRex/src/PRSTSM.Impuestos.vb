' Computes taxes on a loan's interest and charges from the tax table in xImpuestos, where each
' /IMPUESTOS/CARGO element names a charge and lists IMPUESTO rates given as percentages. Both
' functions receive the charge amounts as a string of XML attributes (name="amount") and wrap it
' in a CARGO element. They can also receive overdue amounts in the same form, which are wrapped in
' a MORA element. getImpuestosValor sums only the taxes marked as discounted into one rounded
' number, while getImpuestosNodo describes every tax as an Impuesto XML fragment, using the same
' rule to pick each charge's base amount.
Imports System.Xml
Imports PrisaDex
Imports System.Xml.Serialization
Imports System.Net.Mail

Partial Public Class PRSTSM

    ''' <summary>
    ''' Sums the taxes flagged DESCONTADO='1', rounding to loParametros.Decimales after each
    ''' addition. Example: interest 1000 at a rate of 19 gives 190, and a charge SEGURO="50" at a
    ''' rate of 10 then brings the total to 195. Any exception, such as a malformed attribute string
    ''' or a non-numeric VALOR, returns 0.
    ''' </summary>
    Function getImpuestosValor(dInteres As Double, sCargos As String, bAplicaRetenciones As Boolean, Optional sCargosMora As String = Nothing) As Double

        Try

            Dim xCargosMora As XmlDocument
            Dim sResult As Double

            Dim xCargos As New XmlDocument()
            sResult = 0
            xCargosMora = New XmlDocument

            ' Without sCargosMora, xCargosMora has no root, so SelectSingleNode("MORA") returns
            ' Nothing and the overdue branch below is never taken.
            If Not sCargosMora Is Nothing Then
                xCargosMora.LoadXml("<MORA " & sCargosMora & "/>")
            End If

            xCargos.LoadXml("<CARGO " & sCargos & " />")

            For Each oCargo As XmlNode In xImpuestos.SelectNodes("/IMPUESTOS/CARGO")

                For Each oImpuestoIntereses As XmlNode In oCargo.SelectNodes("IMPUESTO[@DESCONTADO='1']")

                    ' The INTERES charge always uses dInteres as its base rather than an attribute
                    ' of sCargos. When bAplicaRetenciones is False, every branch sets the total to
                    ' 0, so the result is 0.
                    If oCargo.Attributes("NOMBRE").Value = "INTERES" Then
                        If bAplicaRetenciones Then
                            sResult = Math.Round(sResult + dInteres * (CDbl(oImpuestoIntereses.Attributes("VALOR").Value) / 100), loParametros.Decimales)
                        Else
                            sResult = 0
                        End If
                    ElseIf Not (xCargos.DocumentElement.Attributes IsNot Nothing AndAlso xCargos.DocumentElement.Attributes(oCargo.Attributes("NOMBRE").Value) IsNot Nothing OrElse (xCargosMora.SelectSingleNode("MORA") Is Nothing OrElse xCargosMora.SelectSingleNode("MORA").Attributes(oCargo.Attributes("NOMBRE").Value) Is Nothing)) Then
                        If bAplicaRetenciones Then
                            sResult = Math.Round(sResult + CDbl(xCargosMora.SelectSingleNode("MORA").Attributes(oCargo.Attributes("NOMBRE").Value).Value) * (CDbl(oImpuestoIntereses.Attributes("VALOR").Value) / 100), loParametros.Decimales)
                        Else
                            sResult = 0
                        End If
                    ElseIf xCargos.DocumentElement.Attributes(oCargo.Attributes("NOMBRE").Value) IsNot Nothing Then
                        If bAplicaRetenciones Then
                            sResult = Math.Round(sResult + CDbl(xCargos.DocumentElement.Attributes(oCargo.Attributes("NOMBRE").Value).Value) * (CDbl(oImpuestoIntereses.Attributes("VALOR").Value) / 100), loParametros.Decimales)
                        Else
                            sResult = 0
                        End If
                    End If

                Next

            Next

            Return sResult

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Applies the same base-amount rules as getImpuestosValor, but to every IMPUESTO regardless of
    ''' DESCONTADO and without rounding. Returns the concatenated Impuesto elements with no root
    ''' element, or Nothing when the table holds no taxes. Exceptions are rethrown, including those
    ''' from a tax that lacks ID, DESCRIPCION or DESCONTADO.
    ''' </summary>
    Function getImpuestosNodo(dInteres As Double, sCargos As String, bAplicaRetenciones As Boolean, Optional sCargosMora As String = Nothing) As String

        Try

            Dim sResult As String
            Dim sValor As Double

            Dim xCargosMora As XmlDocument
            xCargosMora = New XmlDocument

            Dim xCargos As New XmlDocument()

            If Not sCargosMora Is Nothing Then
                xCargosMora.LoadXml("<MORA " & sCargosMora & "/>")
            End If
            xCargos.LoadXml("<CARGO " & sCargos & " />")

            For Each oCargo As XmlNode In xImpuestos.SelectNodes("/IMPUESTOS/CARGO")

                For Each oImpuesto As XmlNode In oCargo.SelectNodes("IMPUESTO")

                    If oCargo.Attributes("NOMBRE").Value = "INTERES" Then
                        If bAplicaRetenciones Then
                            sValor = dInteres * (CDbl(oImpuesto.Attributes("VALOR").Value) / 100)
                        Else
                            sValor = 0
                        End If
                    ElseIf Not (xCargos.DocumentElement.Attributes IsNot Nothing AndAlso xCargos.DocumentElement.Attributes(oCargo.Attributes("NOMBRE").Value) IsNot Nothing OrElse (xCargosMora.SelectSingleNode("MORA") Is Nothing OrElse xCargosMora.SelectSingleNode("MORA").Attributes(oCargo.Attributes("NOMBRE").Value) Is Nothing)) Then
                        If bAplicaRetenciones Then
                            sValor = CDbl(xCargosMora.SelectSingleNode("MORA").Attributes(oCargo.Attributes("NOMBRE").Value).Value) * (CDbl(oImpuesto.Attributes("VALOR").Value) / 100)
                        Else
                            sValor = 0
                        End If
                    ElseIf xCargos.DocumentElement.Attributes(oCargo.Attributes("NOMBRE").Value) IsNot Nothing Then
                        If bAplicaRetenciones Then
                            sValor = CDbl(xCargos.DocumentElement.Attributes(oCargo.Attributes("NOMBRE").Value).Value) * (CDbl(oImpuesto.Attributes("VALOR").Value) / 100)
                        Else
                            sValor = 0
                        End If
                    Else
                        ' Charges absent from both strings are still listed, with a ValorAPagar of
                        ' 0.
                        sValor = 0
                    End If

                    ' sValor is converted to text in the current culture's number format.
                    sResult &= "<Impuesto Id='" & oImpuesto.Attributes("ID").Value & "' Nombre='" & oImpuesto.Attributes("DESCRIPCION").Value & "' Cargo='" & oCargo.Attributes("NOMBRE").Value & "' ValorAPagar='" & sValor & "' Valor='" & oImpuesto.Attributes("VALOR").Value & "' Descontado='" & oImpuesto.Attributes("DESCONTADO").Value & "' />"

                Next

            Next

            Return sResult

        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
