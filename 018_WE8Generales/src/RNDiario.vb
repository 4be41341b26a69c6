' Records notification entries in the Diario journal for one tenant key and reads entry data back.
' Entries are created through crearTransaccionDiario, which hands the work to Caja under an
' instance lock, can add UBICACION and HUB rows, and commits only a transaction it opened itself.
' The two AddDiarioNotificacion overloads wrap it: one creates the entry directly in state ESPERA;
' the other first writes CMENSAJE HTML and an ADJUNTO copy under a per-entry folder, then switches
' Ref2 to ESPERA. A SqlCommand carrying a transaction can be passed through every write method so
' the caller commits once, and each method that opens a connection itself also closes it. Results
' are XmlDocuments, either RESPUESTA with ERROR and DESCRIPCION or XML returned by the database
' layer.
Imports System
Imports System.Configuration
Imports System.IO
Imports System.Xml
Imports WE8Persistencia.conectBD
Imports WE8Persistencia.GSQL
Imports RenveRex
Imports PrisaDex
Imports ElraZo
Imports System.Data.Common
Imports Trace

Public Class RNDiario
    ''' <summary>
    ''' Instance-level lock: crearTransaccionDiario serializes only calls made on the same RNDiario
    ''' object, so separate instances can create entries at the same time.
    ''' </summary>
    Private lockObject As New Object
    ''' <summary>
    ''' Tenant key from the constructor; it goes into the IdKatios filter of every query here and,
    ''' upper-cased, names the tenant folder under PathArchivosXIdDiario.
    ''' </summary>
    Private gsIdKatios As String
    ''' <summary>
    ''' Connection string resolved once in the constructor and handed to every GSQL, ListaCuentas
    ''' and Caja created by this class.
    ''' </summary>
    Private gsConexion As String
    Private goConectBD As WE8Persistencia.conectBD
    Private gsUsuarioActual As String
    ''' <summary>
    ''' Set through IPOrigen before creating entries; crearTransaccionDiario passes it to the Caja
    ''' constructor together with gsUsuarioActual.
    ''' </summary>
    Private gsIPOrigen As String

    Public Property IPOrigen() As String
        Get
            IPOrigen = gsIPOrigen
        End Get
        Set(ByVal Value As String)
            gsIPOrigen = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds conectBD for the key and takes its getEmpresaBDat value as the connection string, so
    ''' every later call targets that database.
    ''' </summary>
    Public Sub New(ByVal isIdKatios As String)
        gsIdKatios = isIdKatios
        goConectBD = New WE8Persistencia.conectBD(gsIdKatios)
        gsConexion = goConectBD.getEmpresaBDat
    End Sub
    ''' <summary>
    ''' Creates a notification entry already in state ESPERA, with no files: sRef2 is passed as
    ''' ESPERA and sValores travels as sDato3. bTransaccionLocal is True when the caller supplied
    ''' oSQL and its command. Only when it is False does this method commit, roll back and close, so
    ''' a transaction owned by the caller is left untouched.
    ''' </summary>
    Public Function AddDiarioNotificacion(ByVal TDoc As String, ByVal NDoc As String, ByVal sIdPrestamo As String, ByVal sValores As String, ByVal sTextoSMS As String, ByVal sClaveValidacion As String, Optional ByVal oSQL As WE8Persistencia.GSQL = Nothing, Optional ByVal oCdmEjecutar As SqlClient.SqlCommand = Nothing, Optional ByVal Observacion As String = "1", Optional ByVal KAsociada As String = "", Optional ByVal Dato1 As String = "") As XmlDocument
        Dim doc As New Xml.XmlDocument
        Dim param As SqlClient.SqlParameter
        Dim giRetorno As Long
        Dim gsRetorno As String
        Dim lxRtaDiario As New Xml.XmlDocument
        Dim sNodo As String
        Dim bTransaccionLocal As Boolean = True

        Try
            If oSQL Is Nothing Then
                oSQL = New WE8Persistencia.GSQL(gsConexion)
                bTransaccionLocal = False
                ' If no transaction can be opened, the connection is closed and oCdmEjecutar stays
                ' Nothing. crearTransaccionDiario then opens and commits its own transaction, so
                ' the rollback branches below cannot undo the entry.
                oCdmEjecutar = oSQL.crearTransaccion(giRetorno, gsRetorno)
                If oCdmEjecutar Is Nothing Then
                    oSQL.closeConnection()
                End If
            End If

            ' The beneficiary is TDoc-NDoc, e.g. TDoc "A" and NDoc "42" give "A-42". sIdPrestamo
            ' goes in as the origin account and sClaveValidacion as the reference.
            lxRtaDiario = crearTransaccionDiario("0903", 0, TDoc + "-" + NDoc, sTextoSMS, sIdPrestamo, sClaveValidacion, String.Empty, oCdmEjecutar, "P", "0", Dato1, "", TDoc, NDoc, "ESPERA", Observacion, sValores, "<CATEGORIAS></CATEGORIAS>", "", "", KAsociada, Nothing)
            ' Two separate checks: a non-zero ERROR or a missing IdDiario attribute each sets
            ' giRetorno to 1, which selects the rollback branch and the error response.
            If lxRtaDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                giRetorno = 1
                gsRetorno = "Error creando transaccion en el diario"
            End If
            If lxRtaDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                giRetorno = 1
                gsRetorno = "Error al crear la transaccion"
            End If

            If giRetorno = 0 Then
                If Not (oCdmEjecutar Is Nothing) AndAlso Not (oCdmEjecutar.Transaction Is Nothing) AndAlso bTransaccionLocal = False Then
                    oCdmEjecutar.Transaction.Commit()
                End If
                ' On success the caller gets a copy of the creation response, which carries the
                ' new IdDiario.
                doc.LoadXml(lxRtaDiario.OuterXml)
            Else
                If Not (oCdmEjecutar Is Nothing) AndAlso Not (oCdmEjecutar.Transaction Is Nothing) AndAlso bTransaccionLocal = False Then
                    oCdmEjecutar.Transaction.Rollback()
                End If
                doc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & gsRetorno & "</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception
            If Not (oCdmEjecutar Is Nothing) AndAlso Not (oCdmEjecutar.Transaction Is Nothing) AndAlso bTransaccionLocal = False Then
                oCdmEjecutar.Transaction.Rollback()
            End If
            doc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
        Finally
            ' Closes only a connection this method created; a caller that passed oSQL keeps its
            ' connection open.
            If bTransaccionLocal = False Then
                oSQL.closeConnection()
            End If
        End Try
        AddDiarioNotificacion = doc
    End Function

    'Funcion que evalua si tiene una plantilla para hacer el html final del adjunto final
    Public Function AddDiarioNotificacionn_con_xsl_body(ByVal TDoc As String, ByVal NDoc As String, ByVal sIdPrestamo As String, ByVal sValores As String, ByVal bObligaAdjunto As Boolean, ByVal sDescDocumento As String, ByVal sPathSaved As String, ByVal x_body As XmlDocument,
                                              ByVal path_xsl As String, Optional ByVal sClaveValidacion As String = "IMPRIMIR") As XmlDocument

        ' Renders x_body through the XSL into HTML, can save a PDF attachment, and hands both to
        ' the file-writing AddDiarioNotificacion overload, so CMensaje.html is built from this
        ' HTML instead of the configured template.
        Dim doc As New Xml.XmlDocument
        Dim objrngen As New RNGeneral(gsIdKatios)
        Dim sHtml As String
        Try


            sHtml = objrngen.transformXMLToHtml(x_body, path_xsl)

            If bObligaAdjunto Then
                ' guardar_pdf_adjunto signals failure with the literal "Error" in place of a path;
                ' the check below compares against that value.
                sPathSaved = objrngen.guardar_pdf_adjunto(x_body, path_xsl, sPathSaved)
            End If

            ' When no attachment is required, the incoming sPathSaved is passed on unchanged and
            ' is copied later only if it names an existing file.
            If bObligaAdjunto = False OrElse (bObligaAdjunto AndAlso sPathSaved <> "Error") Then
                ' The positional arguments map onto the second overload as sClaveValidacion and
                ' sHtml, then no oSQL or command (so it opens and commits its own transaction),
                ' empty ubicacion and hub, Observacion "1", empty KAsociada and Dato1 "0".
                doc = AddDiarioNotificacion(TDoc, NDoc, sIdPrestamo, sValores, bObligaAdjunto, sDescDocumento, sPathSaved, sClaveValidacion, sHtml, Nothing, Nothing, "", "", "1", "", "0")
            Else
                doc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & "No se pudo crear adjunto" & "</DESCRIPCION></RESPUESTA>")
                Return doc
            End If

        Catch ex As Exception
            ' Escape keeps characters such as < or & in the message from breaking the response
            ' XML.
            doc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            Return doc
        End Try
        Return doc
    End Function
    ''' <summary>
    ''' Creates an entry with sRef2 GENADJUNTOS, writes its files, then sets Ref2 to ESPERA, all on
    ''' one command and transaction. The order matters: the folder path needs the IdDiario, and the
    ''' state changes only after CMENSAJE and ADJUNTO exist. Any exception on the way rolls back a
    ''' transaction opened here, but files already written stay on disk. A transaction supplied by
    ''' the caller is neither committed nor rolled back here.
    ''' </summary>
    Public Function AddDiarioNotificacion(ByVal TDoc As String, ByVal NDoc As String, ByVal sIdPrestamo As String, ByVal sValores As String, ByVal bObligaAdjunto As Boolean, ByVal sDescDocumento As String, ByVal sPathSaved As String,
                                          Optional ByVal sClaveValidacion As String = "IMPRIMIR", Optional ByVal sHtml As String = "", Optional ByVal oSQL As WE8Persistencia.GSQL = Nothing, Optional ByVal oCdmEjecutar As SqlClient.SqlCommand = Nothing, Optional ByVal ubicacion As String = "", Optional ByVal hub As String = "", Optional ByVal Observacion As String = "1", Optional ByVal KAsociada As String = "", Optional ByVal Dato1 As String = "0") As XmlDocument
        Dim doc As New Xml.XmlDocument
        Dim param As SqlClient.SqlParameter
        Dim giRetorno As Long
        Dim gsRetorno As String
        Dim lxRtaDiario As New Xml.XmlDocument
        Dim IdDiario As String
        Dim sPathBaseFiles As String
        Dim swFile As StreamWriter
        Dim bTransaccionLocal As Boolean = True
        Try
            If oSQL Is Nothing Then
                oSQL = New WE8Persistencia.GSQL(gsConexion)
                bTransaccionLocal = False
                oCdmEjecutar = oSQL.crearTransaccion(giRetorno, gsRetorno)


            End If
            If oCdmEjecutar Is Nothing Then
                oSQL.closeConnection()
            End If

            lxRtaDiario = crearTransaccionDiario("0903", 0, TDoc + "-" + NDoc, sDescDocumento, sIdPrestamo, sClaveValidacion, String.Empty, oCdmEjecutar, "P", "0", Dato1, "", TDoc, NDoc, "GENADJUNTOS", Observacion, sValores, "<CATEGORIAS></CATEGORIAS>", ubicacion, hub, KAsociada, Nothing)
            we7Trace.GetInstance.escribir(3, "AddDiarioNotificacion", "lxRtaDiario: " & lxRtaDiario.InnerText)
            we7Trace.GetInstance.escribir(1, "AddDiarioNotificacion", "Dato1: " & Dato1)

            If lxRtaDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                giRetorno = 1
                ' The whole creation response becomes the message; the Catch escapes it, so the
                ' returned DESCRIPCION holds that XML as text.
                gsRetorno = lxRtaDiario.OuterXml
            End If
            If lxRtaDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                giRetorno = 1
                gsRetorno = lxRtaDiario.OuterXml
            End If

            If giRetorno = 1 Then
                ' Throwing sends both failures through the Catch, which logs them and rolls back a
                ' transaction opened here.
                Throw New Exception(gsRetorno)
            End If

            ' Read only after both checks have passed, so the attribute is present at this point.
            IdDiario = lxRtaDiario.SelectSingleNode("//TRANSACCION/@IdDiario").Value

            If bObligaAdjunto Then
                ' When an attachment is required, an empty path or a missing file stops the call
                ' before any folder is created.
                If sPathSaved = String.Empty OrElse Not (File.Exists(sPathSaved)) Then
                    Throw New Exception("No se encuentra el archivo: " & sPathSaved)
                End If
            End If

            ' The base folder is required even when there is no attachment, because CMENSAJE
            ' content is placed under it on every successful path.
            If Not (ConfigurationManager.AppSettings("PathArchivosXIdDiario") Is Nothing) Then
                sPathBaseFiles = ConfigurationManager.AppSettings("PathArchivosXIdDiario").ToString
            Else
                Throw New Exception("No esta configurado el XPath para consultar los generar los documentos (PathArchivosXIdDiario)")
            End If

            ' Layout is <PathArchivosXIdDiario>\<IDKATIOS in upper case>\<IdDiario>\CMENSAJE.
            ' For example, base D:\Files, IdKatios "abc" and IdDiario 1520 give
            ' D:\Files\ABC\1520\CMENSAJE.
            ' The separator is "/", which Windows and Linux both take.
            If Not (Directory.Exists(sPathBaseFiles & "/" & gsIdKatios.ToUpper & "/" & IdDiario & "/CMENSAJE")) Then
                ' CreateDirectory also creates any missing tenant and IdDiario levels.
                Directory.CreateDirectory(sPathBaseFiles & "/" & gsIdKatios & "/" & IdDiario & "/CMENSAJE")
            End If
            ' An empty sHtml copies the template named by PathHtmlCMensajeNotificacion. Its
            ' Boolean result is not checked, so a missing template leaves CMENSAJE empty without
            ' failing the call. Otherwise sHtml is written as CMensaje.html, and append False
            ' replaces any existing file.
            If sHtml = "" Then
                GenerarCMensajeNotificacion(sPathBaseFiles & "/" & gsIdKatios.ToUpper & "/" & IdDiario & "/CMENSAJE")
            Else
                swFile = New StreamWriter(sPathBaseFiles & "/" & gsIdKatios.ToUpper & "/" & IdDiario & "/CMENSAJE/" & "CMensaje.html", False)
                swFile.WriteLine(sHtml)
                swFile.Close()
            End If


            we7Trace.GetInstance.escribir(1, "AddDiarioNotificacion", "sPathSaved: " & sPathSaved)
            we7Trace.GetInstance.escribir(1, "AddDiarioNotificacion", "sPathBaseFiles: " & sPathBaseFiles)

            'COPY FILE
            If sPathSaved <> String.Empty AndAlso File.Exists(sPathSaved) Then

                ' Reached for any existing sPathSaved, required or not. File.Copy without
                ' overwrite throws if a file with that name is already in ADJUNTO, which lands in
                ' the Catch.
                If Not (Directory.Exists(sPathBaseFiles & "/" & gsIdKatios.ToUpper & "/" & IdDiario & "/ADJUNTO")) Then
                    Directory.CreateDirectory(sPathBaseFiles & "/" & gsIdKatios & "/" & IdDiario & "/ADJUNTO")
                End If
                File.Copy(sPathSaved, sPathBaseFiles & "/" & gsIdKatios.ToUpper & "/" & IdDiario & "/ADJUNTO/" & Path.GetFileName(sPathSaved))
            End If

            'FINALMENTE ACTUALIZAR EL ESTADO DE LA TRANSACCION EN EL DIARIO LUEGO DE GENERAR EL CMENSAJE MANUALMENTE
            Dim XMLRespuestaEjecucion As New Xml.XmlDocument
            ' Uses the same command and oSQL, so the update joins this transaction and does not
            ' commit by itself. A Nothing response or an ERROR above 0 leads to the rollback
            ' branch.
            XMLRespuestaEjecucion = updEstadoDiarioNotificacion("ESPERA", IdDiario, oCdmEjecutar, oSQL)
            If Not XMLRespuestaEjecucion Is Nothing Then
                If CInt(XMLRespuestaEjecucion.DocumentElement.SelectSingleNode("ERROR").InnerText) > 0 Then
                    giRetorno = 1
                    gsRetorno = "No se cambio el estado de la transaccion a ESPERA."
                End If
            Else
                giRetorno = 1
                gsRetorno = "No se cambio el estado de la transaccion a ESPERA."
            End If

            If giRetorno = 0 Then
                If Not (oCdmEjecutar Is Nothing) AndAlso Not (oCdmEjecutar.Transaction Is Nothing) AndAlso bTransaccionLocal = False Then
                    oCdmEjecutar.Transaction.Commit()
                End If
                ' The success response is the creation response, not the response from the state
                ' update.
                doc.LoadXml(lxRtaDiario.OuterXml)
            Else
                If Not (oCdmEjecutar Is Nothing) AndAlso Not (oCdmEjecutar.Transaction Is Nothing) AndAlso bTransaccionLocal = False Then
                    oCdmEjecutar.Transaction.Rollback()
                End If
                doc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & gsRetorno & "</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception
            If Not (oCdmEjecutar Is Nothing) AndAlso Not (oCdmEjecutar.Transaction Is Nothing) AndAlso bTransaccionLocal = False Then
                oCdmEjecutar.Transaction.Rollback()
            End If
            we7Trace.GetInstance.escribir(0, "AddDiarioNotificacion", "catch: " & ex.Message)
            doc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
        Finally
            If bTransaccionLocal = False Then
                oSQL.closeConnection()
            End If
        End Try
        AddDiarioNotificacion = doc
    End Function


    ''' <summary>
    ''' Shared entry-creation routine. Under lockObject it defaults the payment date, opens a
    ''' transaction if none was given, parses sCategoria as XML, and calls
    ''' Caja.crearTransaccionDiario with 0D in the slot after isCuentaOrigen. When the result
    ''' carries an IdDiario, it stores UBICACION and HUB as extra attributes on the same command.
    ''' Only a transaction opened here (bContinuaTrxLocal) is committed or rolled back here; a
    ''' caller's transaction stays pending for the caller.
    ''' </summary>
    Public Function crearTransaccionDiario(ByVal iIdTrxPPal As String, ByVal idValor As Double, _
                                     ByVal isBeneficiario As String, ByVal isDescripcion As String, _
                                     ByVal isCuentaOrigen As String, ByVal sRef As String, ByVal sFPago As String, ByVal oCmdEjecutar As SqlClient.SqlCommand, Optional ByVal sHerencia As String = "P", Optional ByVal sIdSeguimiento As String = "0", Optional ByVal sDato1 As String = "0", Optional ByVal sXMLGiro As String = "", Optional ByVal sTDocUsuario As String = "", Optional ByVal sNDocUsuario As String = "", Optional ByVal sRef2 As String = "", Optional ByVal sObservacion As String = "", Optional ByVal sDato3 As String = "", Optional ByVal sCategoria As String = "<CATEGORIAS></CATEGORIAS>", Optional ByVal id_ubicacion As String = "", Optional ByVal id_hub As String = "", Optional ByVal KAsociada As String = "", Optional ByVal oSQL As WE8Persistencia.GSQL = Nothing) As XmlDocument


        Dim giRetorno As Long
        Dim gsRetorno As String
        Dim xRtaDiario As New Xml.XmlDocument
        Dim lxCat As New Xml.XmlDocument
        ' A new ListaCuentas is built on each call from the connection and the key, and Caja
        ' receives it.
        Dim ocuentas As New ListaCuentas(gsConexion, gsIdKatios)
        Dim objCaja As Caja
        Dim sIdDiario As String
        Dim bContinuaTrxLocal As Boolean = False

        Dim xRespuesta As Xml.XmlDocument
        Dim bTransaccionLocal As Boolean = False

        Try

            ' An oSQL created here (bTransaccionLocal) is closed after the Try; an oSQL passed in
            ' is left open and is also used for auDiarioAdicionales.
            If oSQL Is Nothing Then
                oSQL = New WE8Persistencia.GSQL(gsConexion)
                bTransaccionLocal = True
            End If
            we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Entro " & gsIdKatios)
            SyncLock lockObject

                we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Entro lock " & gsIdKatios & ": " & gsConexion)

                If sFPago = String.Empty Then
                    ' Today's date as yyyy/MM/dd, converted back by CType below. A caller-supplied
                    ' sFPago must also convert to Date; if it does not, the Catch returns error
                    ' 10004.
                    sFPago = Date.Now.ToString("yyyy/MM/dd")
                End If

                If oCmdEjecutar Is Nothing Then
                    we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "No es TRX")
                    oCmdEjecutar = oSQL.crearTransaccion(giRetorno, gsRetorno)

                    If oCmdEjecutar Is Nothing Then
                        oSQL.closeConnection()
                        ' Returning inside SyncLock releases the lock; the caller gets Nothing
                        ' instead of a RESPUESTA document.
                        Return Nothing
                    End If

                    bContinuaTrxLocal = True

                End If

                ' sCategoria must be well-formed XML. The default is an empty CATEGORIAS element,
                ' and a malformed value ends in the 10004 response.
                lxCat.LoadXml(sCategoria)
                objCaja = New Caja(ocuentas, gsConexion, gsIdKatios, gsUsuarioActual, gsIPOrigen)
                xRtaDiario = objCaja.crearTransaccionDiario(CType(sFPago, Date), isBeneficiario, isDescripcion, lxCat, _
                                                            idValor, isCuentaOrigen, _
                                                        0D, iIdTrxPPal, sDato1, sRef, oCmdEjecutar, KAsociada, sHerencia,
                                                        sIdSeguimiento, sXMLGiro, sTDocUsuario, sNDocUsuario, sRef2, sObservacion, sDato3)

                ' Without an IdDiario attribute no extra rows are written, and the Caja response
                ' is returned as it is for the caller to inspect.
                If Not xRtaDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                    sIdDiario = xRtaDiario.SelectSingleNode("//TRANSACCION/@IdDiario").Value
                    we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Creo diario: " & gsIdKatios & "-" & sIdDiario)

                    If id_ubicacion <> "" Then
                        ' Runs on the same command, so the attribute row is in the same
                        ' transaction as the entry. An ERROR other than 0 throws, which rolls back
                        ' only a transaction opened here.
                        xRespuesta = auDiarioAdicionales(sIdDiario, "UBICACION", id_ubicacion, oSQL, oCmdEjecutar)
                        If xRespuesta.SelectSingleNode("RESPUESTA/ERROR") IsNot Nothing And xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText <> "0" Then
                            we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Error al insertar DiarioAdicionales: UBICACION: " & xRespuesta.OuterXml)
                            Throw New Exception("Error al insertar DiarioAdicionales: UBICACION: " & xRespuesta.OuterXml)
                        End If
                    End If

                    If id_hub <> "" Then
                        xRespuesta = auDiarioAdicionales(sIdDiario, "HUB", id_hub, oSQL, oCmdEjecutar)
                        If xRespuesta.SelectSingleNode("RESPUESTA/ERROR") IsNot Nothing And xRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText <> "0" Then
                            we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Error al insertar DiarioAdicionales: HUB: " & xRespuesta.OuterXml)
                            Throw New Exception("Error al insertar DiarioAdicionales: HUB: " & xRespuesta.OuterXml)
                        End If
                    End If
                End If
                ' Commits and closes only what this call opened; with a caller's command the
                ' transaction is left pending.
                If bContinuaTrxLocal Then
                    If Not (oCmdEjecutar.Transaction Is Nothing) Then
                        oCmdEjecutar.Transaction.Commit()
                    End If
                    If oCmdEjecutar.Connection.State = ConnectionState.Open Then
                        oCmdEjecutar.Connection.Close()
                    End If
                End If
                we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Salió lock " & gsIdKatios)
            End SyncLock

            Return xRtaDiario

        Catch ex As Exception
            we7Trace.GetInstance.escribir(0, "crearTransaccionDiario", "Salió Error: " & gsIdKatios & " - " & ex.Message)
            ' Error 10004 replaces whatever Caja returned, so callers find no IdDiario and treat
            ' the call as failed.
            xRtaDiario.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
            If bContinuaTrxLocal Then
                If Not (oCmdEjecutar.Transaction Is Nothing) Then
                    oCmdEjecutar.Transaction.Rollback()
                End If
                If oCmdEjecutar.Connection.State = ConnectionState.Open Then
                    oCmdEjecutar.Connection.Close()
                End If
            End If
        End Try
        If bTransaccionLocal Then
            oSQL.closeConnection()
        End If
        Return xRtaDiario

    End Function

    ''' <summary>
    ''' Writes one attribute/value pair for the entry through the auDiarioAdicionales procedure on
    ''' the caller's command, so it shares the caller's transaction and never commits. It clears the
    ''' parameters and switches the command to a stored procedure, so the caller must reset
    ''' CommandType, CommandText and parameters before reusing it. The result is ERROR 0 on success,
    ''' the GSQL code and text on failure, or 9999 on an exception.
    ''' </summary>
    Public Function auDiarioAdicionales(ByVal idDiario As String, ByVal atributo As String, ByVal valor As String, ByVal loSQL As WE8Persistencia.GSQL, ByVal oCmdEjecutar As SqlClient.SqlCommand) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        Dim param As SqlClient.SqlParameter
        Dim giRetorno As Long
        Dim gsRetorno As String

        Try

            param = New SqlClient.SqlParameter
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure

            oCmdEjecutar.CommandText = "auDiarioAdicionales"

            param = oCmdEjecutar.Parameters.Add("@IDKATIOS ", SqlDbType.VarChar)
            param.Value = gsIdKatios
            param = oCmdEjecutar.Parameters.Add("@IDDIARIO ", SqlDbType.VarChar)
            param.Value = idDiario
            param = oCmdEjecutar.Parameters.Add("@ATRIBUTO ", SqlDbType.VarChar)
            param.Value = atributo
            param = oCmdEjecutar.Parameters.Add("@VALOR ", SqlDbType.VarChar)
            param.Value = valor

            loSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, giRetorno, gsRetorno, False, False)

            If giRetorno = 0 Then
                doc.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                doc.LoadXml("<RESPUESTA><ERROR>" & giRetorno & "</ERROR><DESCRIPCION>" & gsRetorno & "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            doc.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
        End Try
        Return doc
    End Function

    ''' <summary>
    ''' Copies the template named by PathHtmlCMensajeNotificacion into the folder under its own file
    ''' name. It returns False when the setting is absent, when the template is missing, or when the
    ''' copy throws, for example because the target already exists and File.Copy is called without
    ''' overwrite.
    ''' </summary>
    Public Function GenerarCMensajeNotificacion(ByVal sPathCopyFileHtml As String) As Boolean
        Try

            If Not (System.Configuration.ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion") Is Nothing) Then
                If File.Exists(ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion")) Then
                    File.Copy(ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion"), sPathCopyFileHtml & "\" & Path.GetFileName(ConfigurationManager.AppSettings("PathHtmlCMensajeNotificacion")))
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes sEstado into the entry's Ref2 column. Without a command it opens its own transaction,
    ''' commits or rolls it back, and closes it, and it returns Nothing if no transaction can be
    ''' opened. With a command it only executes the update, so the caller must also pass the
    ''' matching oSQL, because SQL_EjecutaSentencia is called on it.
    ''' </summary>
    Public Function updEstadoDiarioNotificacion(ByVal sEstado As String, ByVal sIdDiario As String, Optional ByVal oCmdEjecutar As SqlClient.SqlCommand = Nothing, Optional ByVal oSQL As WE8Persistencia.GSQL = Nothing) As Xml.XmlDocument
        Dim xRespuesta As New Xml.XmlDocument
        Dim gsRetorno As String = ""
        Dim giRetorno As Long
        Dim bResultado As Boolean = False
        Dim bTransaccionLocal As Boolean = False

        If oCmdEjecutar Is Nothing Then
            oSQL = New WE8Persistencia.GSQL(gsConexion)
            oCmdEjecutar = oSQL.crearTransaccion(giRetorno, gsRetorno)
            If oCmdEjecutar Is Nothing Then
                oSQL.closeConnection()
                Return Nothing
            End If
            bTransaccionLocal = True
        End If

        oCmdEjecutar.CommandType = CommandType.Text
        oCmdEjecutar.Parameters.Clear()
        ' Nothing values become empty strings so every parameter is bound. Filtering on IdKatios
        ' as well as IdDiario keeps the update within this tenant.
        oCmdEjecutar.CommandText = "UPDATE D SET D.Ref2 = @ESTADO FROM Diario D WITH(NOLOCK) WHERE IdDiario = @IDDIARIO AND IdKatios = @IDKATIOS"
        oCmdEjecutar.Parameters.Add("@ESTADO", SqlDbType.VarChar).Value = If(sEstado, String.Empty)
        oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar).Value = If(sIdDiario, String.Empty)
        oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar).Value = If(gsIdKatios, String.Empty)
        bResultado = oSQL.SQL_EjecutaSentencia(oCmdEjecutar, giRetorno, gsRetorno)

        If bResultado Then
            If bTransaccionLocal Then
                oCmdEjecutar.Transaction.Commit()
                oSQL.closeConnection()
            End If
            xRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            If bTransaccionLocal Then
                oCmdEjecutar.Transaction.Rollback()
                oSQL.closeConnection()
            End If
            ' DESCRIPCION joins the numeric code and the message with no separator, e.g. code 2
            ' and text X give 2X.
            xRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & giRetorno & gsRetorno & "</DESCRIPCION></RESPUESTA>")
        End If

        Return xRespuesta
    End Function

    ''' <summary>
    ''' Sets Dato1 on an entry using the caller's command and transaction, and commits nothing. The
    ''' GSQL exists only to run the statement. It returns False when no command is given or an
    ''' exception occurs, and otherwise the result of SQL_EjecutaSentencia.
    ''' </summary>
    Public Function actualizarDato1Diario(ByVal oCmdEjecutar As SqlClient.SqlCommand, ByVal sDato1 As String, ByVal sIDdiario As String) As Boolean


        Dim xData As New XmlDocument
        Dim xRespuesta As New Xml.XmlDocument  'Respuesta
        Dim objSQL As WE8Persistencia.GSQL
        Dim param As SqlClient.SqlParameter
        Dim Retorno As Long, sError As String
        Try


            objSQL = New WE8Persistencia.GSQL(gsConexion)
            param = New SqlClient.SqlParameter
            If oCmdEjecutar Is Nothing Then
                objSQL.closeConnection()
                Return False
            End If
            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = " UPDATE Diario SET Dato1 = @DATO1 WHERE IdDiario = @IDDIARIO AND IdKatios = @IDKATIOS "
            param = oCmdEjecutar.Parameters.Add("@DATO1", SqlDbType.VarChar)
            param.Value = If(sDato1, String.Empty)
            param = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar)
            param.Value = If(sIDdiario, String.Empty)
            param = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            param.Value = If(gsIdKatios, String.Empty)
            Return objSQL.SQL_EjecutaSentencia(oCmdEjecutar, Retorno, sError)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getDiarioESK(ByVal sBusqueda As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        Dim objSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim giRetorno As Long
        Dim gsRetorno As String = String.Empty
        Dim oCmdTrx As SqlClient.SqlCommand = objSQL.crearComando(giRetorno, gsRetorno)
        Dim sParam As New SqlClient.SqlParameter
        Dim LXRtaSQL As New XmlDocument


        If oCmdTrx Is Nothing Then
            objSQL.closeConnection()
            Return Nothing
        Else
            oCmdTrx.CommandType = CommandType.StoredProcedure

            oCmdTrx.CommandText = "ESK_GETDIARIO"

            sParam = oCmdTrx.Parameters.Add("@IDKATIOS ", SqlDbType.VarChar)
            sParam.Value = gsIdKatios

            sParam = oCmdTrx.Parameters.Add("@IDPRESTAMO ", SqlDbType.VarChar)
            sParam.Value = sBusqueda

            LXRtaSQL = objSQL.sql_SeleccionRegistrosXMLExplicit(oCmdTrx, giRetorno, gsRetorno, False, False)

            objSQL.closeConnection()
            objSQL = Nothing

            Return LXRtaSQL

        End If

    End Function
    ''' <summary>
    ''' Same read pattern as getDiarioESK, calling GET_DIARIOTCI and adding the document type and
    ''' number to the filter.
    ''' </summary>
    Public Function getDiarioTCI(ByVal Tdoc As String, ByVal Ndoc As String, ByVal sBusqueda As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        Dim objSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim giRetorno As Long
        Dim gsRetorno As String = String.Empty
        Dim oCmdTrx As SqlClient.SqlCommand = objSQL.crearComando(giRetorno, gsRetorno)
        Dim sParam As New SqlClient.SqlParameter
        Dim LXRtaSQL As New XmlDocument


        If oCmdTrx Is Nothing Then
            objSQL.closeConnection()
            Return Nothing
        Else
            oCmdTrx.CommandType = CommandType.StoredProcedure

            oCmdTrx.CommandText = "GET_DIARIOTCI"

            sParam = oCmdTrx.Parameters.Add("@IDKATIOS ", SqlDbType.VarChar)
            sParam.Value = gsIdKatios
            sParam = oCmdTrx.Parameters.Add("@TDOC ", SqlDbType.VarChar)
            sParam.Value = Tdoc
            sParam = oCmdTrx.Parameters.Add("@NDOC ", SqlDbType.VarChar)
            sParam.Value = Ndoc
            sParam = oCmdTrx.Parameters.Add("@IDPRESTAMO ", SqlDbType.VarChar)
            sParam.Value = sBusqueda

            LXRtaSQL = objSQL.sql_SeleccionRegistrosXMLExplicit(oCmdTrx, giRetorno, gsRetorno, False, False)

            objSQL.closeConnection()
            objSQL = Nothing

            Return LXRtaSQL


        End If

    End Function

    ''' <summary>
    ''' Turns a comma-separated column list into bracket-quoted identifiers so the two column
    ''' getters below can put it into SQL text. Each item is trimmed and * stays bare. An item
    ''' already in brackets is unwrapped and its ]] unescaped first, so it is not quoted twice.
    ''' Example: "IdDiario, [Ref]]2],*" gives "[IdDiario], [Ref]]2], *". Any other text, such as a
    ''' dotted name or an expression, becomes one quoted identifier, and an empty or Nothing list
    ''' yields [].
    ''' </summary>
    Private Function citarColumnas(ByVal sColumnas As String) As String
        Dim partes As String() = If(sColumnas, String.Empty).Split(","c)
        For i As Integer = 0 To partes.Length - 1
            Dim nombre As String = partes(i).Trim()
            If nombre = "*" Then
                partes(i) = nombre
                Continue For
            End If
            If nombre.Length > 1 AndAlso nombre.StartsWith("[") AndAlso nombre.EndsWith("]") Then
                nombre = nombre.Substring(1, nombre.Length - 2).Replace("]]", "]")
            End If
            partes(i) = "[" & nombre.Replace("]", "]]") & "]"
        Next
        Return String.Join(", ", partes)
    End Function

    Public Function get_columna_x_iddiario(ByVal id_diario As String, ByVal nombre_columna As String) As String
        Dim objSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim giRetorno As Long = 0
        Dim gsRetorno As String = String.Empty
        Dim lsSQL As String = ""
        Try

            ' The key values are written in as literals with single quotes doubled, e.g. id 7'
            ' becomes '7'''. On an exception the connection is closed and Nothing is returned.
            lsSQL = "SELECT " & citarColumnas(nombre_columna) & "  FROM DIARIO WITH(NOLOCK)"
            lsSQL = lsSQL & " WHERE IdKatios='" & Replace(gsIdKatios, "'", "''") & "' and IdDIario='" & Replace(id_diario, "'", "''") & "'"


            Dim resp As String = objSQL.sql_SeleccionValor(lsSQL, giRetorno, gsRetorno)
            objSQL.closeConnection()
            Return resp
        Catch ex As Exception
            If objSQL IsNot Nothing Then
                objSQL.closeConnection()
            End If
            Return Nothing
        End Try
    End Function

    Public Function get_columnas_x_iddiario(ByVal id_diario As String, ByVal nombres_columna As String) As XmlDocument
        Dim objSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim giRetorno As Long = 0
        Dim gsRetorno As String = String.Empty
        Dim lsSQL As String = ""
        Try

            lsSQL = "SELECT " & citarColumnas(nombres_columna) & "  FROM DIARIO WITH(NOLOCK)"
            lsSQL = lsSQL & " WHERE IdKatios='" & Replace(gsIdKatios, "'", "''") & "' and IdDIario='" & Replace(id_diario, "'", "''") & "'"
            ' FOR XML AUTO, TYPE makes SQL Server return the row as XML, one element named after
            ' DIARIO with an attribute for each selected non-NULL column; an unmatched id yields
            ' no element.
            lsSQL = lsSQL & " FOR XML AUTO, TYPE"

            Dim resp As XmlDocument = objSQL.sql_SeleccionRegistros(lsSQL, giRetorno, gsRetorno)
            objSQL.closeConnection()
            Return resp
        Catch ex As Exception
            If objSQL IsNot Nothing Then
                objSQL.closeConnection()
            End If
            Return Nothing
        End Try
    End Function

    Public Function GetFeAdicionalesDiario(ByVal sIdM3 As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        Dim objSQL As New WE8Persistencia.GSQL(gsConexion)
        Dim giRetorno As Long
        Dim gsRetorno As String = String.Empty
        Dim oCmdTrx As SqlClient.SqlCommand = objSQL.crearComando(giRetorno, gsRetorno)
        Dim sParam As New SqlClient.SqlParameter
        Dim LXRtaSQL As New XmlDocument


        If oCmdTrx Is Nothing Then
            objSQL.closeConnection()
            Return Nothing
        Else
            oCmdTrx.CommandType = CommandType.StoredProcedure

            oCmdTrx.CommandText = "GET_FEADICIONALESDIARIO"

            sParam = oCmdTrx.Parameters.Add("@IDKATIOS ", SqlDbType.VarChar)
            sParam.Value = gsIdKatios

            sParam = oCmdTrx.Parameters.Add("@IDM3 ", SqlDbType.VarChar)
            sParam.Value = sIdM3

            LXRtaSQL = objSQL.sql_SeleccionRegistrosXMLExplicit(oCmdTrx, giRetorno, gsRetorno, False, False)

            objSQL.closeConnection()
            objSQL = Nothing

            Return LXRtaSQL

        End If
    End Function
End Class
