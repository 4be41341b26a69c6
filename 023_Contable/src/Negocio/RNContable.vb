Imports System.Data.SqlClient
Imports System.Xml
Imports RenveRex

Namespace Negocio

    ''' <summary>
    ''' Accounting of a company's (IdKatios) transactions. AplicarContabilidadTotal posts the accounts
    ''' of the TRX configuration over the loan XML through RenveRex's engine (FRNKatios), in the name
    ''' of the given user, and returns RESPUESTA with ERROR, LACUM, TRANSACCION and CTIVO, the
    ''' consecutive of the journal entry isIdDiario that holds the posting.
    ''' </summary>
    Public Class RNContable

        Private ReadOnly goKatios As FRNKatios

        Public Sub New(ByVal isIdKatios As String)
            goKatios = New FRNKatios(isIdKatios)
        End Sub

        Public Sub New(ByVal isIdKatios As String, ByVal isTDocUsuario As String, ByVal isNDocUsuario As String)
            Me.New(isIdKatios)
            goKatios.TDocUsuarioActual = isTDocUsuario
            goKatios.UsuarioActual = isNDocUsuario
        End Sub

        Public Function AplicarContabilidadTotal(ByVal TRX As XmlDocument, ByVal sOperacion As String, ByVal Xdoc As XmlDocument, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal dvalor As Double, ByVal isMemo As String, ByVal idSeguimiento As Integer, ByVal sRef As String, ByVal sFPago As String, ByVal isIdDiario As String, ByVal isCuentaOrigen As String, ByVal isBeneficiario As String) As XmlDocument
            Dim xRespuesta As XmlDocument = goKatios.AplicarContabilidadTotal(TRX, sOperacion, Xdoc, oCmdEjecutar, lError, dvalor, isMemo, idSeguimiento, sRef, sFPago, isIdDiario, isCuentaOrigen, isBeneficiario)
            Dim xError As XmlNode = xRespuesta.SelectSingleNode("RESPUESTA/ERROR")
            If xError IsNot Nothing AndAlso IsNumeric(xError.InnerText) Then lError = CLng(xError.InnerText)
            If xRespuesta.SelectSingleNode("RESPUESTA/CTIVO") Is Nothing AndAlso xRespuesta.DocumentElement IsNot Nothing Then
                Dim xCtivo As XmlElement = xRespuesta.CreateElement("CTIVO")
                xCtivo.InnerText = ctivoDiario(isIdDiario, oCmdEjecutar)
                xRespuesta.DocumentElement.AppendChild(xCtivo)
            End If
            Return xRespuesta
        End Function

        ' The journal entry's consecutive (Ctivo), read inside the caller's transaction.
        Private Function ctivoDiario(ByVal isIdDiario As String, ByVal oCmdEjecutar As SqlCommand) As String
            Dim xDiario As XmlDocument = goKatios.get_DetalleDiario(isIdDiario, oCmdEjecutar)
            Dim xCtivo As XmlNode = If(xDiario Is Nothing, Nothing, xDiario.SelectSingleNode("RESPUESTA/DIARIO/@Ctivo"))
            Return If(xCtivo Is Nothing, String.Empty, xCtivo.Value.Trim())
        End Function

    End Class

End Namespace
