Imports System.Xml
Imports System.Data.SqlClient
Imports PrisaDex

Partial Public Class ABCuotas
    Implements MetodPago

    Private Function validarReglas(ByVal xNode As XmlNode, ByVal bAplicaSFCuota As Boolean, ByVal isPostPago As Boolean, ByVal dValorPago As Decimal, ByVal sTipo As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As Boolean Implements MetodPago.validarReglas

        Dim bReturn As Boolean = True
        Dim lEstado As Integer
        Dim sEstadosCondNode As String = ""

        lEstado = xNode.Attributes.GetNamedItem("Estado").Value

        ' An unrecognized type leaves the state list empty, so no installment qualifies and the
        ' result is False.
        Select Case sTipo.ToUpper().Trim()
            Case "FUTURAS"
                sEstadosCondNode = "4"
            Case "ACTUALES"
                sEstadosCondNode = "5"
            Case "VENCIDAS"
                sEstadosCondNode = "3,5"
        End Select


        ' Without methodology "1" or a ValorMoraTotal attribute, only the state decides.
        If Me.sMetodologiaMoraTemporal.Trim() = "1" AndAlso Not xNode.Attributes.GetNamedItem("ValorMoraTotal") Is Nothing Then

            ' The payment must cover all late interest: ValorMoraTotal 120.50 with a payment of
            ' 100 fails.
            bReturn = (CDbl(xNode.Attributes.GetNamedItem("ValorMoraTotal").Value) <= dValorPago)

            If sTipo.Trim().ToUpper() = "FUTURAS" AndAlso bReturn Then
                'Si es futuras solo es valida si el valor a pagar cubre slo los intereses de mora eso significa (valor pagado >= ValorMoraTotal.
                'Solo es valido si no hay cuotas vencidas (estado 3) o actuales (estado 5).

                bReturn = bReturn And (xNode.ParentNode.SelectSingleNode("Cuota[@Estado='5']") Is Nothing And xNode.ParentNode.SelectSingleNode("Cuota[@Estado='3']") Is Nothing)

            End If
        End If

        ' Both the state match and the late-interest rule must hold.
        Return sEstadosCondNode.Split(",").Contains(lEstado) And bReturn
    End Function


End Class
