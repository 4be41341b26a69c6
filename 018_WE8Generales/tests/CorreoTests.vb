Imports System.Net
Imports Newtonsoft.Json.Linq
Imports WE8Generales

' The mailer sends to maildev on 127.0.0.1:1025 (tools/services/start.sh starts it); the mail is
' read back from its REST API on 1080.
Public Class CorreoTests

    <Fact>
    Public Sub EnviarMail_SendsTheFileWithItsText_AndTheSmtpServerKeepsIt()
        Dim sAsunto As String = "Extracto " & Guid.NewGuid().ToString("N")
        Dim sArchivo As String = Path.Combine(Path.GetTempPath(), sAsunto & ".txt")
        File.WriteAllText(sArchivo, "Saldo: 150")
        Try
            Call New RNGeneral().EnviarMail("ana@cliente.example", sAsunto, sArchivo, True, "Adjunto su extracto")

            Dim jCorreo As JToken = JArray.Parse(New WebClient().DownloadString("http://127.0.0.1:1080/api/email")).
                Single(Function(c) c("subject").ToString() = sAsunto)
            Assert.Equal("ana@cliente.example", jCorreo("to")(0)("address").ToString())
            Assert.Equal("soporte@notificador.example", jCorreo("from")(0)("address").ToString())
            Assert.Equal("Adjunto su extracto", jCorreo("text").ToString().Trim())
            Assert.Equal(sAsunto & ".txt", jCorreo("attachments")(0)("filename").ToString())
        Finally
            File.Delete(sArchivo)
        End Try
    End Sub

End Class
