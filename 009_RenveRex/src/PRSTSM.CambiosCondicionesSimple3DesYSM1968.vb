Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Net.Mail

Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization

Imports PrisaDex
Imports ElraZo


Partial Public Class PRSTSM

#Region "Propiedades"

#End Region

    Public Function aplicaCambioCondicionesMismoValorConcepto(ByVal xNodeConcepto As Xml.XmlNode, ByVal bInsert As Boolean, ByRef dValor As Double) As Boolean
        aplicaCambioCondicionesMismoValorConcepto = False
        Try
            Trace.we7Trace.GetInstance.escribir(1, "aplicaCambioCondiciones ", "aplicaCambioCondiciones Entro")
            Dim oNewCargo As New PrestamosCargos

            If bCambioCondiciones Then
                Trace.we7Trace.GetInstance.escribir(1, "aplicaCambioCondiciones ", "Aplica cambio de condiciones")
                If xNodeConcepto.Attributes("mismoValorCCondiciones") IsNot Nothing AndAlso xNodeConcepto.Attributes("mismoValorCCondiciones").Value = "1" Then
                    If bInsert Then


                        oNewCargo.IdPrestamo = IdPrestamo
                        oNewCargo.TipoCargo = "CUOTA"
                        oNewCargo.Nombre = xNodeConcepto.Attributes("Nombre").Value.ToUpper
                        oNewCargo.Valor = xNodeConcepto.Attributes("ValorCalculado").Value
                        dValor = oNewCargo.Valor
                        oNewCargo.FinIncluido = xNodeConcepto.Attributes("IncluidoC").Value
                        oNewCargo.Metodo = xNodeConcepto.Attributes("Metodo").Value
                        oNewCargo.Cuenta = ""
                        oNewCargo.ValorCargo = xNodeConcepto.Attributes("Valor").Value

                        If buscarCargo(oNewCargo.Nombre) Is Nothing Then
                            oPrestamosCargos.Add(oNewCargo)
                            oNewCargo = New PrestamosCargos
                        Else
                            deleteCargo(oNewCargo.Nombre)
                            oPrestamosCargos.Add(oNewCargo)
                            oNewCargo = New PrestamosCargos
                        End If

                        Return True
                    End If
                End If
            Else
                Trace.we7Trace.GetInstance.escribir(1, "aplicaCambioCondiciones ", "NO Aplica cambio de condiciones")
            End If
            aplicaCambioCondicionesMismoValorConcepto = False
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "aplicaCambioCondiciones ", "Excepcion no controlada: " & ex.Message)
            aplicaCambioCondicionesMismoValorConcepto = False
        End Try

    End Function

    Public Function cargarOnlyAdministrativos() As Boolean

        Dim oPFinanzas As New List(Of PrestamosCargos)
        cargarOnlyAdministrativos = False


        Dim fKatios As New FRNKatios(gsIdKatios)
        oPFinanzas = fKatios.get_PrestamosCargos(IdPrestamo, Me)

        For Each pFinanza As PrestamosCargos In oPFinanzas
            If Not cargarOnlyAdministrativos Then
                cargarOnlyAdministrativos = True
            End If
            If pFinanza.TipoCargo = "ADMIN" Then
                PrestamosCargos.Add(pFinanza)
            End If
        Next

        If gxAdministrativos <> "" Then
            cargarOnlyAdministrativos = False
        End If

    End Function

    Public Function tieneFactorK(ByVal xPagocuota As XmlDocument) As Boolean
        tieneFactorK = False
        tieneFactorK = (xPagocuota.SelectSingleNode("PGCUOTA/PCUOTA[@REGLA ='FACTORK']") IsNot Nothing)
        tieneFactorK = tieneFactorK Or (xPagocuota.SelectSingleNode("PGCUOTA/PCUOTA[@REGLA ='SEGUROTD']") IsNot Nothing)
    End Function


    Public Function cambiosGenerales(ByVal xmlCambios As XmlDocument, ByVal lIddiario As Int64, ByVal oCmdEjecutar As SqlCommand, ByRef lError As Int64, ByRef sError As String) As XmlDocument

        Dim sTipoFondoHoraExtra As String = "5005"

        Dim lIddiarioCtivo As Int64
        Dim sCtivo As String = ""

        Dim fNomina As New FRNKatios(IdKatios)
        Dim xDatosPagaduria As New XmlDocument
        Dim rtaXml As New XmlDocument
        Dim tipoCambio As String = xmlCambios.FirstChild.Attributes("tipo").Value.ToUpper
        sCtivo = fNomina.get_CtivoFondo(sTipoFondoHoraExtra, oCmdEjecutar, lError)
        Me.Ctivo = CLng(sCtivo.Split("-")(0))
        lIddiarioCtivo = CLng(sCtivo.Split("-")(1))

        Trace.we7Trace.GetInstance.escribir(0, "cambiosGenerales()", "Inicio")


        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear detalle de credito")
        oDetalle = New ADetalle
        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear encabezado de causacion Inicio")
        oDetalle.addEValor(1, sTipoFondoHoraExtra, 0, 0, PRSTMSSALDOS.Cpagadas, _
                           "CCGENERAL", lIddiario, IdPrestamo, lIddiarioCtivo, Ctivo)
        Trace.we7Trace.GetInstance.escribir(0, "generarCausacion()", "Crear encabezado de causacion Fin")
        Try
            Select Case tipoCambio
                Case "PAGADURIA"

                    If Not xmlCambios Is Nothing AndAlso Not xmlCambios.SelectSingleNode("cambiosGenerales/cambio").Attributes("fechaCambio").Value Is Nothing AndAlso _
                        Not xmlCambios.SelectSingleNode("cambiosGenerales/cambio").Attributes("valorActual").Value Is Nothing AndAlso _
                        Not xmlCambios.SelectSingleNode("cambiosGenerales/cambio").Attributes("valoranterior").Value Is Nothing AndAlso _
                        Not xmlCambios.SelectSingleNode("cambiosGenerales/cambio").Attributes("tipo").Value Is Nothing Then

                        Dim sPagaduria, sTipoDoc, sDoc, sUsuario, sTipoCambio As String
                        Dim dtmFechaCambio, dtmActual As DateTime
                        Dim sAnterior, sactual As String
                        xDatosPagaduria = fNomina.getDatosPagaduria(IdKatios, sPagaduria, oCmdEjecutar)
                        If xDatosPagaduria.SelectSingleNode("PGVF") Is Nothing OrElse xDatosPagaduria.SelectSingleNode("PGVF").Attributes("TDOC").Value Is Nothing OrElse xDatosPagaduria.SelectSingleNode("PGVF").Attributes("NDOC").Value Is Nothing Then
                            Throw New Exception("No se encontro información asociada a la pagaduria")
                        End If
                        sTipoDoc = xDatosPagaduria.SelectSingleNode("PGVF").Attributes("TDOC").Value
                        sDoc = xDatosPagaduria.SelectSingleNode("PGVF").Attributes("NDOC").Value
                        dtmFechaCambio = xmlCambios.SelectSingleNode("cambiosGenerales/cambio").Attributes("fechaCambio").Value
                        sTipoCambio = xmlCambios.SelectSingleNode("cambiosGenerales/cambio").Attributes("tipo").Value

                        sactual = xmlCambios.FirstChild.Attributes("valorActual").Value

                        oDetalle.addValor("PGCodigo", "Actualizacion", sactual, PGCodigo, "0", IdPrestamo, NDoc, TDoc, "0", "")
                        Me.PGCodigo = xmlCambios.FirstChild.Attributes("valorActual").Value

                        fNomina.InsertarEndosos(IdKatios, IdPrestamo, sTipoDoc, sDoc, dtmFechaCambio, sTipoCambio, sactual, lError, sError)
                        If lError = 0 Then
                            Me.procesar(sTipoFondoHoraExtra, lIddiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                        End If

                        If lError = 0 Then
                            rtaXml.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                        Else
                            rtaXml.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(sError) & "</DESCRIPCION></RESPUESTA>")
                        End If
                    End If
            End Select

        Catch ex As Exception
            rtaXml.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message.ToString) & "</DESCRIPCION></RESPUESTA>")
        End Try
        Trace.we7Trace.GetInstance.escribir(0, "cambiosGenerales()", "Fin")

        Return rtaXml

    End Function

    Public Function procesarCondonacionLiquidacion(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Int64, ByVal lIdiario As Int64, ByVal sIDEncabezado As String, ByVal xParametros As XmlDocument) As XmlDocument

        Dim Globales As Globales = Globales.GetInstance

        Dim lIddiarioFondo As Int64
        Dim lIddiarioEncabezado As Int64
        Dim sEncabezado As String = ""

        Dim sFondo As String = "5023"
        Dim fNomina As FRNKatios

        Dim xDoc As XmlDocument
        Dim xLiquidacion As XmlDocument

        Try
            Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Inicio")
            fNomina = New FRNKatios(IdKatios)
            xLiquidacion = New XmlDocument
            xDoc = New XmlDocument

            If (Not xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONDONACIONES']") Is Nothing) Then xDoc.LoadXml(xParametros.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='CONDONACIONES']").InnerXml)

            For Each xPrstmsLiquidacion As XmlNode In xDoc.SelectNodes("/LIQUIDACIONES/PrstmsLiquidacion")
                If Not xPrstmsLiquidacion Is Nothing AndAlso Not xPrstmsLiquidacion.Attributes("IdLiquidacion") Is Nothing AndAlso Not xPrstmsLiquidacion.Attributes("Condonacion") Is Nothing Then
                    Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Traer consecutivos encabezado de liquidacion Inicio")
                    sEncabezado = fNomina.get_CtivoFondo(sFondo, oCmdEjecutar, lError)
                    lIddiarioFondo = sEncabezado.Split("-")(0)
                    lIddiarioEncabezado = sEncabezado.Split("-")(1)
                    Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Traer consecutivos encabezado de liquidacion Fin")
                    Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Crear detalle de credito")
                    oDetalle = New ADetalle
                    Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Crear encabezado de liquidacion Inicio")
                    oDetalle.addEValor(sIDEncabezado, sFondo, xPrstmsLiquidacion.Attributes("Condonacion").Value, 0, PRSTMSSALDOS.Cpagadas, "PROCESAMIENTO CONDONACION", lIdiario, IdPrestamo, lIddiarioEncabezado, lIddiarioFondo)
                    oDetalle.addValor("EstadoLiquidacion", "Actualizacion", "PR", "", "0", IdPrestamo, NDoc, TDoc, "0", "")
                    oDetalle.addValor("IDProcPagoLiquidacion", "Actualizacion", xPrstmsLiquidacion.Attributes("IdLiquidacion").Value, "", "0", IdPrestamo, NDoc, TDoc, "0", "")
                    Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Crear encabezado de liquidacion Fin")
                    Me.procesar(sFondo, lIdiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
                    xLiquidacion = fNomina.procesarPagoLiquidacion(oCmdEjecutar, lError, xPrstmsLiquidacion.Attributes("IdLiquidacion").Value, xPrstmsLiquidacion.Attributes("Tipo").Value, IdPrestamo)
                    If Not xLiquidacion.SelectSingleNode("/RESPUESTA/ERROR") Is Nothing AndAlso xLiquidacion.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
                    Else
                        lError = -999
                        Return xLiquidacion
                    End If
                End If
            Next

            Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Fin")

            Return Globales.ArmarRtaError("0", "OK")
        Catch ex As Exception
            lError = -999
            Trace.we7Trace.GetInstance.escribir(0, "procesarCondonacionLiquidacion()", "Fin Error:" & ex.Message)
            Return Globales.ArmarRtaError("-999", "ERROR NO CONTROLADO AL MOMENTO DE PROCESAR LA CONDONACION")
        End Try
    End Function

End Class

Public NotInheritable Class Simple3Des

    Private TripleDes As New TripleDESCryptoServiceProvider

    Private Function TruncateHash(ByVal key As String, _
                                  ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key 
        Dim keyBytes() As Byte = _
            System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash 
        ReDim Preserve hash(length - 1)
        Return hash
    End Function
    Sub New(ByVal key As String)
        ' Initialize the crypto provider.
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    Public Function EncryptData( _
            ByVal plaintext As String) As String

        ' Convert the plaintext string to a byte array. 
        Dim plaintextBytes() As Byte = _
            System.Text.Encoding.Unicode.GetBytes(plaintext)

        ' Create the stream. 
        Dim ms As New System.IO.MemoryStream
        ' Create the encoder to write to the stream. 
        Dim encStream As New CryptoStream(ms, _
            TripleDes.CreateEncryptor(), _
            System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()

        ' Convert the encrypted stream to a printable string. 
        Return Convert.ToBase64String(ms.ToArray)
    End Function

    Public Function DecryptData( _
            ByVal encryptedtext As String) As String

        ' Convert the encrypted text string to a byte array. 
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

        ' Create the stream. 
        Dim ms As New System.IO.MemoryStream
        ' Create the decoder to write to the stream. 
        Dim decStream As New CryptoStream(ms, _
            TripleDes.CreateDecryptor(), _
            System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()

        ' Convert the plaintext stream to a string. 
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function

End Class

Public Class SM1968

    Private asPara As String
    Private asDe As String
    Private asCC As String
    Private asAsunto As String
    Private asTexto As String
    Private aiError As Integer
    Private asError As String
    Private asPathArchivo As String
    Private asIdkatios As String = ""
    Private osession As Parametros
    Private aoStorage As ABSStorage

    Public Property NError() As Integer
        Get
            Return aiError

        End Get
        Set(ByVal Value As Integer)
            aiError = Value

        End Set

    End Property


    Public Property SError() As String
        Get
            Return asError

        End Get
        Set(ByVal Value As String)
            asError = Value

        End Set
    End Property

    Public Property Para() As String
        Get
            Return asPara
        End Get

        Set(ByVal Value As String)
            asPara = Value
        End Set

    End Property

    Public Property De() As String
        Get
            Return asDe
        End Get

        Set(ByVal Value As String)
            asDe = Value
        End Set

    End Property

    Public Property IdKatios() As String
        Get
            Return asIdkatios
        End Get

        Set(ByVal Value As String)
            asIdkatios = Value
        End Set

    End Property

    Public Property CC() As String
        Get
            Return asCC
        End Get

        Set(ByVal Value As String)
            asCC = Value
        End Set

    End Property

    Public Property Asunto() As String
        Get
            Return asAsunto
        End Get

        Set(ByVal Value As String)
            asAsunto = Value
        End Set
    End Property

    Public Property Texto() As String
        Get
            Return asTexto
        End Get

        Set(ByVal Value As String)
            asTexto = Value
        End Set
    End Property

    Public Property PathArchivo() As String
        Get
            Return asPathArchivo
        End Get

        Set(ByVal Value As String)
            asPathArchivo = Value
        End Set
    End Property

    Sub New()
        MyBase.New()
        aoStorage = New Storage().getStorage
    End Sub

    Sub New(ByVal ioSession As Parametros)
        MyBase.New()
        aoStorage = New Storage().getStorage
        osession = ioSession
    End Sub

    Public Sub Send(Optional ByVal isHtml As Boolean = False, Optional ByVal remitente As String = "", Optional ByVal clave As String = "", Optional ByVal bCorreosCCO As Boolean = False)

        Dim sfromdirection, smail, scopia As String
        Dim xConfig As XmlDocument = New XmlDocument
        Dim regConfig As XmlNode
        Dim sPathConfig As String = ""
        Dim sclave As String = ""
        Dim sCarpeta As String

        xConfig = aoStorage.getXML("Configuracion.xml", sPathConfig)
        regConfig = xConfig.SelectSingleNode("/CONFIGURACION/EMAILFROM" & "[EMAIL='" & Trim(asDe) & "']")

        If osession IsNot Nothing Then
            sCarpeta = osession.Carpeta.Trim
        Else
            sCarpeta = IdKatios.Trim
        End If

        Select Case sCarpeta
            Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                If regConfig Is Nothing Then

                    If remitente <> "" Then
                        sfromdirection = remitente
                    Else
                        sfromdirection = " notificaciones@mail-client.example"
                    End If
                Else
                    sfromdirection = asDe
                End If
            Case Else
                If regConfig Is Nothing Then

                    sfromdirection = "soporte@support-vendor.example"
                Else
                    sfromdirection = asDe
                End If
        End Select

        Dim mail As New MailMessage(sfromdirection, asPara)

        mail.CC.Add(New MailAddress(sfromdirection))

        If bCorreosCCO Then
            If Not String.IsNullOrEmpty(asCC) Then
                Dim copias As String() = asCC.Split(",")
                For Each scopia In copias
                    mail.Bcc.Add(New MailAddress(scopia))
                Next
            End If
        Else
            If Not String.IsNullOrEmpty(asCC) Then
                Dim copias As String() = asCC.Split(",")
                For Each scopia In copias
                    mail.CC.Add(New MailAddress(scopia))
                Next
            End If
        End If

        mail.Subject = asAsunto
        mail.Body = asTexto

        If isHtml Then
            mail.IsBodyHtml = True
        End If

        If asPathArchivo <> "" Then
            If asPathArchivo.Trim.Split(";").Count = 1 Then
                Dim att As New Attachment(asPathArchivo)
                mail.Attachments.Add(att)
            Else
                For Each smail In asPathArchivo.Trim.Split(";")
                    If IO.File.Exists(smail) Then
                        Dim att As New Attachment(smail)
                        mail.Attachments.Add(att)
                    End If
                Next
            End If
        End If

        Dim client As SmtpClient

        Try

            Select Case sCarpeta
                Case "ORG", "CERT", "VENTAS", "FABRICAM2", "ORIGINAR", "USC", "CEXP"
                    client = New SmtpClient(System.Configuration.ConfigurationManager.AppSettings("SMTPServer"), CInt(System.Configuration.ConfigurationManager.AppSettings("SMTPPort")))
                    client.UseDefaultCredentials = False

                    If remitente = "" Then
                        client.Credentials = New Net.NetworkCredential("notificaciones@mail-client.example", "<NOTIFICATIONS_SMTP_PASSWORD>")
                    Else
                        client.Credentials = New Net.NetworkCredential(remitente, clave)
                    End If

                    client.EnableSsl = (System.Configuration.ConfigurationManager.AppSettings("SMTPEnableSsl") = "true")
                Case Else

                    client = New SmtpClient(System.Configuration.ConfigurationManager.AppSettings("SMTPServer"), CInt(System.Configuration.ConfigurationManager.AppSettings("SMTPPort")))
                    client.UseDefaultCredentials = False
                    If xConfig.SelectSingleNode("/CONFIGURACION/USUARIOS[ID='soporte@support-vendor.example']") IsNot Nothing AndAlso _
                    xConfig.SelectSingleNode("/CONFIGURACION/USUARIOS[ID='soporte@support-vendor.example']").Attributes("Clave") IsNot Nothing Then
                        sclave = xConfig.SelectSingleNode("/CONFIGURACION/USUARIOS[ID='soporte@support-vendor.example']").Attributes("Clave").Value.Trim
                    Else
                        sclave = "<SUPPORT_SMTP_PASSWORD>"
                    End If

                    client.Credentials = New Net.NetworkCredential("soporte@support-vendor.example", sclave)

                    client.EnableSsl = (System.Configuration.ConfigurationManager.AppSettings("SMTPEnableSsl") = "true")

            End Select
            client.Send(mail)

            aiError = 0
        Catch ex As Exception

            aiError = 1
            asError = ex.Message
        Finally
            mail.Dispose()
            If client IsNot Nothing Then client.Dispose()
        End Try
    End Sub

End Class
