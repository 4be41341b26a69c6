' Plain stand-in for WSIntegrator, the client through which Motor2 asks the credit bureau
' (Datacrédito, with its Inspektor restrictive-list check) for an applicant's report. That outside
' service can't be had here, so every query is answered as the bureau not being available
' (DATACREDITO/ESTADO), which Motor2 already handles as its causal 131.
Imports System.Xml

Public Class WSIntegrator

    ''' <summary>
    ''' ixEnvio is the query (ENVIO with DOCUMENTO, NOMBRE and APELLIDO).
    ''' </summary>
    Public Function invocarDatacredito(ByVal ixEnvio As XmlDocument) As XmlDocument
        Dim xRespuesta As New XmlDocument
        xRespuesta.LoadXml("<DATACREDITO><ESTADO>NO DISPONIBLE</ESTADO></DATACREDITO>")
        Return xRespuesta
    End Function

End Class
