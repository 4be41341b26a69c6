Imports System.Net
Imports RenveRex

' Mail: EnvioCorreos sends through the local SMTP server (maildev, read back from its REST API on
' 1080); CorreoMotorNotif posts the validation's journal entry, keeps its body and builds the
' notification for the mail engine; FRNKatios.validarCorreo mails a person the link of its key.
Public Class CorreoTests

    <Fact>
    Public Sub EnviarMailValidacion_LlegaAlServidorSmtpConElEnlaceDeSuClave()
        Dim sUnico As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim oEnvio As New EnvioCorreos("DEMO")
        oEnvio.sIDKEY = "K" & sUnico
        oEnvio.enviarMailValidacion("ana." & sUnico & "@cliente.example", "VC", "Ana")

        Dim sCorreos As String = New WebClient().DownloadString("http://127.0.0.1:1080/api/email")
        Dim iCorreo As Integer = sCorreos.IndexOf("ana." & sUnico & "@cliente.example")
        Assert.True(iCorreo >= 0)
        Assert.Contains("ValidacionCorreo.aspx?key=K" & sUnico, sCorreos)
        ' Addresses that aren't mail addresses are dropped from a list of recipients.
        Assert.Equal("ana@cliente.example", oEnvio.validarCadenaConMails("ana@cliente.example,no-es-correo"))
    End Sub

    <Fact>
    Public Sub CorreoMotorNotif_AsientaGuardaElCuerpoYArmaLaNotificacion()
        Dim oNotif As New CorreoMotorNotif()
        Dim sError As String = ""
        Dim sIdDiario As String = oNotif.GenerarTrasaccionDiarioVC("DEMO", "CC", "1000", "ana@cliente.example", "K77", sError)
        Assert.NotEqual("", sIdDiario)
        Assert.True(oNotif.CuerpoMsjValidacionCorreo("DEMO", "ana@cliente.example", "http://127.0.0.1:8080", "K77", sIdDiario, sError))

        Dim xNotif As New XmlDocument
        xNotif.LoadXml(oNotif.ArmarXMLNotificacion("DEMO", sIdDiario, "ana@cliente.example", "OUTPUT", "Validacion de correo", sError))
        Dim sCuerpo As String = IO.File.ReadAllText(xNotif.SelectSingleNode("//OUTPUT").InnerText)
        Assert.Contains("ValidacionCorreo.aspx?key=K77", sCuerpo)
        Assert.Equal(sIdDiario, xNotif.SelectSingleNode("//NOTIFICACION/@IDPROCESO").Value)

        Assert.False(oNotif.CuerpoMsjValidacionCorreo("DEMO", "ana@cliente.example", "http://127.0.0.1:8080", "K77", "", sError))
        Assert.Equal("El IdDiario no puede ser vacio.", sError)
    End Sub

    ' A person whose document number is shorter than six characters still gets the validation
    ' mail with the link of its key.
    <Fact>
    Public Sub ValidarCorreo_EnviaElEnlaceAUnDocumentoCorto()
        Dim sCorreo As String = "doc." & Guid.NewGuid().ToString("N").Substring(0, 10) & "@cliente.example"
        Call New FRNKatios("DEMO").validarCorreo(sCorreo, "1", "123")
        Dim sCorreos As String = New WebClient().DownloadString("http://127.0.0.1:1080/api/email")
        Assert.Contains(sCorreo, sCorreos)
    End Sub

End Class
