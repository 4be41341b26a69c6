''' <summary>
''' Builds and sends one e-mail from the values set on its properties, using SMTP settings from the
''' application configuration and sender rules from Configuracion.xml, loaded from storage. Send
''' checks whether De is listed under CONFIGURACION/EMAILFROM and reads the folder id, which comes
''' from the session when one was passed to the constructor and from IdKatios otherwise. Together
''' these choose the sender address. The same folder id then decides which account logs in to the
''' SMTP server. Failures in the SMTP step are reported through NError and SError instead of being
''' thrown, so callers must check NError after Send.
''' </summary>
Public Class SM1968

  Private asPara As String
  Private asDe As String
  Private asCC As String
  Private asAsunto As String
  Private asTexto As String
  ''' <summary>
  ''' Set to 0 after a successful send and to 1 when the SMTP step throws. An exception raised while
  ''' the message is being built leaves it unchanged and escapes from Send.
  ''' </summary>
  Private aiError As Integer
  Private asError As String
  Private asPathArchivo As String
  ''' <summary>
  ''' Starts as empty text so the Trim in Send works when no session was given.
  ''' </summary>
  Private asIdkatios As String = ""
  Private osession As PrisaDex.Parametros
  Private aoStorage As ElraZo.ABSStorage
  Public Property NError As Integer
    Get
      Return aiError
    End Get
    Set(ByVal value As Integer)
      aiError = value
    End Set
  End Property
  Public Property SError As String
    Get
      Return asError
    End Get
    Set(ByVal value As String)
      asError = value
    End Set
  End Property
  Public Property Para As String
    Get
      Return asPara
    End Get
    Set(ByVal value As String)
      asPara = value
    End Set
  End Property

  Public Property De As String
    Get
      Return asDe
    End Get
    Set(ByVal value As String)
      asDe = value
    End Set
  End Property
  Public Property IdKatios As String
    Get
      Return asIdkatios
    End Get
    Set(ByVal value As String)
      asIdkatios = value
    End Set
  End Property
  Public Property CC As String
    Get
      Return asCC
    End Get
    Set(ByVal value As String)
      asCC = value
    End Set
  End Property
  Public Property Asunto As String
    Get
      Return asAsunto
    End Get
    Set(ByVal value As String)
      asAsunto = value
    End Set
  End Property
  Public Property Texto As String
    Get
      Return asTexto
    End Get
    Set(ByVal value As String)
      asTexto = value
    End Set
  End Property
  Public Property PathArchivo As String
    Get
      Return asPathArchivo
    End Get
    Set(ByVal value As String)
      asPathArchivo = value
    End Set
  End Property
  Public Sub New()
    aoStorage = (New RenveRex.Storage).getStorage()
  End Sub
  Public Sub New(ioSession As PrisaDex.Parametros)
    aoStorage = (New RenveRex.Storage).getStorage()
    osession = ioSession
  End Sub
  Public Sub Send(Optional isHtml As Boolean = False, Optional remitente As String = "", Optional clave As String = "", Optional bCorreosCCO As Boolean = False)
    Dim oXML As New Xml.XmlDocument
    Dim oNodx As Xml.XmlNode
    Dim sDe As String
    Dim sIdKatios As String
    Dim sError As String = ""
    Dim sMensaje As String = ""
    Dim Correo As System.Net.Mail.MailMessage
    oXML = aoStorage.getXML("Configuracion.xml", sError)
    ' An apostrophe in De would end the quoted XPath literal, so such an address skips the lookup
    ' and counts as not listed.
    If Trim(Me.asDe).Contains("'") Then
      oNodx = Nothing
    Else
      oNodx = oXML.SelectSingleNode("/CONFIGURACION/EMAILFROM[EMAIL='" & Trim(Me.asDe) & "']")
    End If
    If osession IsNot Nothing Then
      sIdKatios = osession.Carpeta.Trim()
    Else
      sIdKatios = Me.IdKatios.Trim
    End If
    ' For these folder ids, an unlisted De falls back to the remitente argument, or to a fixed
    ' notification account when remitente is empty. A listed De is always used as given.
    Select Case sIdKatios
      Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
        If oNodx Is Nothing Then
          If remitente <> "" Then
            sDe = remitente
          Else
            sDe = " notificaciones@remitente.example"
          End If
        Else
          sDe = Me.asDe
        End If
      Case Else
        ' For any other folder id, an unlisted De is replaced by the fixed support account.
        If oNodx Is Nothing Then
          sDe = "soporte@notificador.example"
        Else
          sDe = Me.asDe
        End If
    End Select
    Correo = New System.Net.Mail.MailMessage(sDe, Me.asPara)
    With Correo
      'siempre debe haber un chp posterior al correo del usuario remitente
      .CC.Add(New System.Net.Mail.MailAddress(sDe))


      'Agregar copia oculta
      If bCorreosCCO Then
        ' With bCorreosCCO the CC list goes to Bcc instead, but the sender added as CC above stays
        ' visible. Each comma-separated piece becomes a MailAddress, and an empty piece, such as
        ' one left by a trailing comma, throws before the Try.
        If Not String.IsNullOrEmpty(asCC) Then
          'Si no es nulo, agregamos la informacion del correo
          'Separamos cada uno de los correos por la coma (,)
          Dim aNuevaCopiaCorreos = asCC.Split(","c)
          For Each correo2 As String In aNuevaCopiaCorreos
            .Bcc.Add(New System.Net.Mail.MailAddress(correo2))
          Next
        End If
      Else
        'Por defecto mantenemos que el correo tenga copia
        If Not String.IsNullOrEmpty(asCC) Then
          'Si no es nulo, agregamos la informacion del correo
          'Separamos cada uno de los correos por la coma (,)
          Dim aNuevaCopiaCorreos = asCC.Split(","c)
          For Each correo2 As String In aNuevaCopiaCorreos
            .CC.Add(New System.Net.Mail.MailAddress(correo2))
          Next
        End If
      End If

      .Subject = Me.asAsunto
      .Body = Me.asTexto
      If isHtml Then
        .IsBodyHtml = True
      End If
      If Me.asPathArchivo <> "" Then
        Dim datach As System.Net.Mail.Attachment
        ' A value with no semicolon is attached directly, so a missing file throws out of Send.
        ' With several semicolon-separated paths, each one is attached only if File.Exists finds
        ' it, and missing ones are skipped.
        If Me.asPathArchivo.Trim.Split(";"c).Count = 1 Then
          datach = New System.Net.Mail.Attachment(Me.asPathArchivo)
          .Attachments.Add(datach)
        Else
          For Each sArchivo As String In Me.asPathArchivo.Trim.Split(";"c)
            If System.IO.File.Exists(sArchivo) Then
              datach = New System.Net.Mail.Attachment(sArchivo)
              .Attachments.Add(datach)
            End If
          Next
        End If
      End If
    End With
    Dim SmtpMail As System.Net.Mail.SmtpClient = Nothing
    Try
      Dim sClave As String = ""
      ' Credentials follow the same folder grouping as the sender: the fixed notification account
      ' is used unless remitente and clave are supplied.
      Select Case sIdKatios
        Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
          ' A missing or non-numeric SMTPPort makes CInt throw here, which the Catch reports as
          ' NError 1.
          SmtpMail = New System.Net.Mail.SmtpClient(System.Configuration.ConfigurationManager.AppSettings("SMTPServer"), CInt(System.Configuration.ConfigurationManager.AppSettings("SMTPPort")))
          SmtpMail.UseDefaultCredentials = False
          If remitente = "" Then
            SmtpMail.Credentials = New Net.NetworkCredential("notificaciones@remitente.example", "<SMTP_PASSWORD>")
          Else
            SmtpMail.Credentials = New Net.NetworkCredential(remitente, clave)
          End If
          ' SSL is enabled only when SMTPEnableSsl is exactly the lowercase text true; True or a
          ' missing key leaves it off.
          SmtpMail.EnableSsl = (System.Configuration.ConfigurationManager.AppSettings("SMTPEnableSsl") = "true")
        Case Else
          SmtpMail = New System.Net.Mail.SmtpClient(System.Configuration.ConfigurationManager.AppSettings("SMTPServer"), CInt(System.Configuration.ConfigurationManager.AppSettings("SMTPPort")))
          SmtpMail.UseDefaultCredentials = False
          ' The support account's password is the trimmed Clave attribute of its USUARIOS entry in
          ' the same configuration document, with a built-in value used when the entry or the
          ' attribute is absent.
          If oXML.SelectSingleNode("/CONFIGURACION/USUARIOS[ID='soporte@notificador.example']") IsNot Nothing Then
            If oXML.SelectSingleNode("/CONFIGURACION/USUARIOS[ID='soporte@notificador.example']").Attributes("Clave") IsNot Nothing Then
              sClave = oXML.SelectSingleNode("/CONFIGURACION/USUARIOS[ID='soporte@notificador.example']").Attributes("Clave").Value.Trim
            Else
              sClave = "<SMTP_SUPPORT_PASSWORD>"
            End If
          Else
            sClave = "<SMTP_SUPPORT_PASSWORD>"
          End If
          SmtpMail.Credentials = New Net.NetworkCredential("soporte@notificador.example", sClave)
          SmtpMail.EnableSsl = (System.Configuration.ConfigurationManager.AppSettings("SMTPEnableSsl") = "true")
      End Select
      SmtpMail.Send(Correo)
      Me.NError = 0
    Catch err As Exception
      Me.NError = 1
      Me.SError = err.Message
    Finally
      If SmtpMail IsNot Nothing Then
        SmtpMail.Dispose()
      End If
      ' Disposing the message also disposes its attachments, so the attached files are released
      ' after both success and failure.
      Correo.Dispose()
    End Try
  End Sub
End Class
