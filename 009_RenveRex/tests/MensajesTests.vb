Imports System.IO
Imports RenveRex

' frmEnviarMensajes: a notice's attachment (PDF) and body (HTML) from the demo company's
' stylesheets, kept under the journal entry's folder for the mail engine.
Public Class MensajesTests

    <Fact>
    Public Sub GenerarCorreo_DejaElPdfYElCuerpoEnLaCarpetaDeLaTransaccion()
        Dim sIdDiario As String = "M" & DateTime.Now.Ticks
        Dim xSolicitud As New XmlDocument
        xSolicitud.LoadXml("<SOLICITUD IdSolicitud=""77"" Nombres=""Ana Ruiz"" TDoc=""CC"" NDoc=""52000009"" Valor=""3500000"" Estado=""APROBADA""/>")
        Dim sError As String = ""
        Assert.True(New frmEnviarMensajes().generarCorreo("DEMO", "Notificacion.xsl", "NotificacionCuerpo.xsl", xSolicitud, sIdDiario, "77", sError))

        Dim sCarpeta As String = "/tmp/sistema/diario/DEMO/" & sIdDiario
        Dim sPdf As String = Directory.GetFiles(sCarpeta & "/ADJUNTO", "77_*.pdf").Single()
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(sPdf), 0, 4))
        Assert.Contains("Estimado(a) Ana Ruiz: su solicitud 77 esta en estado APROBADA", File.ReadAllText(Directory.GetFiles(sCarpeta & "/CMENSAJE").Single()))

        Assert.False(New frmEnviarMensajes().generarCorreo("DEMO", "NoExiste.xsl", "NotificacionCuerpo.xsl", xSolicitud, sIdDiario & "X", "77", sError))
    End Sub

End Class
