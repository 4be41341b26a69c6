Imports RenveRex
Imports PrisaDex
Imports WE8Persistencia
Imports GSQL = WE8Persistencia.GSQL
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Imports System.Text
Imports Newtonsoft.Json.Linq

Imports Newtonsoft.Json
Imports System.Configuration

Imports System.Security.Cryptography
Imports System.Xml.Xsl
Imports ElraZo
Imports System.Collections.Generic

''' <summary>
''' RNGeneral is bound to one company by the one-argument constructor, which fills gsIdLorrinix and
''' gsConexion. Most methods create their own GSQL from gsConexion, run a stored procedure or a
''' built query, and return the XML, JSON, string or deserialized object that results. Several
''' methods can instead join a command and transaction passed in by the caller. An instance built
''' with the parameterless constructor has no company id or connection string, so only the methods
''' that never touch the database are usable from it, such as serializarClase, transformXMLToHtml
''' and EnviarMail.
''' </summary>
Public Class RNGeneral

    ''' <summary>
    ''' Connection string read from conectBD in the one-argument constructor. Every GSQL this class
    ''' creates is built from it, so it must be set before any data method is called.
    ''' </summary>
    Private gsConexion As String
    ''' <summary>
    ''' Company identifier given to the constructor. It is sent as a procedure parameter or placed
    ''' in the WHERE clause of almost every query, which limits results to that company.
    ''' persona_Ingreso treats an empty or unset value as an unknown company.
    ''' </summary>
    Private gsIdLorrinix As String
    ''' <summary>
    ''' Used only to obtain gsConexion. It is created from gsIdLorrinix, so the id must be assigned
    ''' before it.
    ''' </summary>
    Private goConectBD As conectBD
    ''' <summary>
    ''' Document number of the acting user. cambiarEstadoProceso overwrites it, through
    ''' UsuarioActual, with the part after the "-" of its user argument.
    ''' </summary>
    Private gsUsuarioActual As String
    ''' <summary>
    ''' Document type of the acting user. cambiarEstadoProceso overwrites it, through
    ''' TDocUsuarioActual, with the part before the "-" of its user argument.
    ''' </summary>
    Private gsTDocUsuarioActual As String
    ''' <summary>
    ''' Storage object from Storage.getStorage(), created by both constructors. EnviarMail reads the
    ''' default mail text and the base path of attachments from it.
    ''' </summary>
    Private aoStorage As ABSStorage

    Public Property UsuarioActual() As String
        Get
            Return gsUsuarioActual
        End Get
        Set(value As String)
            gsUsuarioActual = value
        End Set
    End Property

    Public Property TDocUsuarioActual() As String
        Get
            Return gsTDocUsuarioActual
        End Get
        Set(value As String)
            gsTDocUsuarioActual = value
        End Set
    End Property

    ''' <summary>
    ''' Sets up storage only; no company, connection string or conectBD exists afterwards.
    ''' </summary>
    Public Sub New()
        aoStorage = New Storage().getStorage()
    End Sub

    ''' <summary>
    ''' The parameter has no declared type, so it arrives as Object and is converted when it is
    ''' assigned to the String field. The order matters: conectBD is built from the id, and
    ''' gsConexion is then read from it.
    ''' </summary>
    Public Sub New(isIdLorrinix)
        aoStorage = New Storage().getStorage()
        gsIdLorrinix = isIdLorrinix
        goConectBD = New conectBD(gsIdLorrinix)
        gsConexion = goConectBD.getEmpresaBDat
    End Sub
    ''' <summary>
    ''' Validates document type, number and password through persona_Ingreso. When the response has
    ''' ERROR "0" and a TDOC node, it loads the user row with usuariosSistema_getUsuario,
    ''' deserializes it as UsuarioSistema and copies ERROR and DESCRIPCION into ErrorD. Otherwise it
    ''' returns a new UsuarioSistema that carries only the error code and description. Callers
    ''' therefore check ErrorD.Nivel instead of testing for Nothing.
    ''' </summary>
    Public Function persona_IngresoWE8(isTDoc As String, isNDoc As String, isClave As String) As UsuarioSistema
        Dim xDoc As XmlDocument
        xDoc = persona_Ingreso(isTDoc, isNDoc, isClave)
        ' Both conditions are required. A response of
        ' "<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>..." with no TDOC takes the Else branch, so the
        ' caller gets an empty user whose Nivel is still "0".
        If xDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText() = "0" AndAlso xDoc.SelectSingleNode("/RESPUESTA/TDOC") IsNot Nothing Then
            Dim xDocUsuVal As XmlDocument
            Dim oUser As UsuarioSistema
            xDocUsuVal = usuariosSistema_getUsuario(isTDoc, isNDoc)
            ' Only the inner XML of the root element is deserialized, so the RESPUESTA wrapper is
            ' dropped and the first child must be the UsuarioSistema element.
            oUser = serializarClase(xDocUsuVal.DocumentElement.InnerXml, "USUA")
            If oUser IsNot Nothing Then
                oUser.ErrorD.Nivel = xDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText()
                oUser.ErrorD.Descripcion = xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText()


                Return oUser
            Else
                Return Nothing
            End If
        Else
            Dim oUser As New UsuarioSistema
            oUser.ErrorD.Nivel = xDoc.SelectSingleNode("/RESPUESTA/ERROR").InnerText()
            oUser.ErrorD.Descripcion = xDoc.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText()
            Return oUser
        End If
    End Function

    ''' <summary>
    ''' Login by user name for this company. The password is encrypted, then
    ''' SP_LoginPersonaConUserNameReglas receives the company, user, encrypted password and IP. Its
    ''' result is read from the attributes of /RESPUESTA/RES. On success, RetomarInfoUsuSistema
    ''' loads the user and writes the login journal entry. On failure, a UsuarioSistema holding only
    ''' the error code, description, TDOC and NDOC is returned.
    ''' </summary>
    Public Function persona_IngresoTCI(isUser As String, isClave As String, ip As String, Optional sTipoAuth As String = "1") As UsuarioSistema
        Dim xDatos As New XmlDocument
        Dim oUser As UsuarioSistema
        Dim sTDoc, sNDoc As String
        Dim Encripcion As New Encripcion
        ' The plain password is replaced by its encrypted form before it is sent as @ClaveEncIn.
        ' The procedure can match it only against values encrypted with the same key.
        isClave = Encripcion.Encrypt(isClave, "<ENCRYPTION_KEY>")
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim ofrnLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        ' crearComando returns Nothing when no command could be made. lError and sError hold the
        ' reason, but they are dropped here and the caller only receives Nothing.
        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_LoginPersonaConUserNameReglas"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@userName", SqlDbType.VarChar)
        sqlParametro.Value = isUser

        sqlParametro = oCmdEjecutar.Parameters.Add("@ClaveEncIn ", SqlDbType.VarChar)
        sqlParametro.Value = isClave

        sqlParametro = oCmdEjecutar.Parameters.Add("@Ip ", SqlDbType.VarChar)
        sqlParametro.Value = ip

        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)

        ' IPOrigen is set on ofrnLorrinix before either branch calls crearTransaccionDiario
        ' through it.
        ofrnLorrinix.IPOrigen = ip

        ' Success needs both Codigo "0" and a TDoc attribute. Any other combination goes to the
        ' failure branch.
        If xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText = "0" AndAlso xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc") IsNot Nothing Then
            sTDoc = xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc").InnerText
            sNDoc = xDatos.SelectSingleNode("/RESPUESTA/RES/@NDoc").InnerText
            Return RetomarInfoUsuSistema(sTDoc, sNDoc, ofrnLorrinix, oCmdEjecutar, xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText, xDatos.SelectSingleNode("/RESPUESTA/RES/@Descripcion").InnerText, sTipoAuth)
        Else
            oUser = New UsuarioSistema
            oUser.ErrorD.Nivel = xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText
            oUser.ErrorD.Descripcion = xDatos.SelectSingleNode("/RESPUESTA/RES/@Descripcion").InnerText
            ' TDOC defaults to "5" when the procedure returns none, and NDOC falls back to the
            ' typed user name. A failed login by "jdoe" with no document data is therefore
            ' journaled under the reference "5-jdoe".
            oUser.TDOC = "5"
            If xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc") IsNot Nothing Then oUser.TDOC = xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc").InnerText
            If xDatos.SelectSingleNode("/RESPUESTA/RES/@NDoc") IsNot Nothing Then
                oUser.NDOC = xDatos.SelectSingleNode("/RESPUESTA/RES/@NDoc").InnerText
            Else
                oUser.NDOC = isUser
            End If
            ' Only sTipoAuth "1", the default, writes a journal entry for a failed attempt; any
            ' other value skips it.
            Select Case sTipoAuth
                Case "1"
                    ofrnLorrinix.crearTransaccionDiario("0035", 0, oUser.TDOC + "-" + oUser.NDOC, "Ingreso Aplicacion: " + xDatos.SelectSingleNode("/RESPUESTA/RES/@Descripcion").InnerText, "6901", "", Now.Date, oCmdEjecutar, "P", "0", "0", "", oUser.TDOC, oUser.NDOC, "", "", "")
            End Select
            Return oUser
        End If
    End Function

    ''' <summary>
    ''' Runs SP_ViewRoleDet with TDoc, NDoc and ID and returns a JObject. "error" holds sError when
    ''' the procedure call reported one, and "data" holds the parsed JSON from the reader. Both keys
    ''' can be present at once. When there is no error and no rows, the result is an empty JObject.
    ''' </summary>
    Public Function roleDetail(TDoc As String, NDoc As String, ID As String) As JObject
        Dim json As New JObject
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ViewRoleDet"
        sqlParametro = oCmdEjecutar.Parameters.Add("@TDoc ", SqlDbType.VarChar)
        sqlParametro.Value = TDoc


        sqlParametro = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar)
        sqlParametro.Value = NDoc


        sqlParametro = oCmdEjecutar.Parameters.Add("@ID ", SqlDbType.VarChar)
        sqlParametro.Value = ID

        ' lError and sError are filled by this call. The rows read below come from a reader opened
        ' afterwards on the same command.
        oSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)

        Dim reader As SqlClient.SqlDataReader = oCmdEjecutar.ExecuteReader()

        If lError <> 0 Then
            json.Add("error", sError)
        End If

        ' With no rows, "data" is not added and JToken.Parse is never reached.
        If reader.HasRows Then
            Dim str As String = ""
            While reader.Read()
                ' Only the first column is read, and the pieces are joined in row order before
                ' parsing. JSON split over rows, such as "{\"a\":" and "1}", is parsed as {"a":1}.
                str = str + reader.GetString(0)
            End While
            json.Add("data", JToken.Parse(str))
        End If

        reader.Close()
        Return json
    End Function

    Public Function fleteDet(ID As String) As JObject
        Dim json As New JObject
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ConsultListEnc"


        sqlParametro = oCmdEjecutar.Parameters.Add("@IDLista ", SqlDbType.VarChar)
        sqlParametro.Value = ID

        oSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)

        Dim reader As SqlClient.SqlDataReader = oCmdEjecutar.ExecuteReader()

        If lError <> 0 Then
            json.Add("error", sError)
        End If

        If reader.HasRows Then
            Dim str As String = ""
            While reader.Read()
                str = str + reader.GetString(0)
            End While
            json.Add("data", JToken.Parse(str))
        End If

        reader.Close()
        Return json
    End Function

    ''' <summary>
    ''' Applies every item of jData, each with IDLista, SKU and PRECIO, through SP_ADDMODLP in one
    ''' transaction. The first failing item rolls back all previous ones and stops the loop. Only a
    ''' run without errors is committed and answered with "Exito". On failure the JObject carries
    ''' "error" with sError.
    ''' </summary>
    Public Function ADDMODLP(jData As JArray) As JObject
        Dim json As New JObject
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearTransaccion(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        For Each jItem As JToken In jData
            ' The same command object is reused for each item, so its parameters are cleared
            ' first. Otherwise a second "@IDLista" would be added next to the first one.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_ADDMODLP"

            oCmdEjecutar.Parameters.Add("@IDLista", SqlDbType.VarChar).Value = jItem("IDLista")
            oCmdEjecutar.Parameters.Add("@SKU", SqlDbType.VarChar).Value = jItem("SKU")
            ' PRECIO is declared as Float. The JToken is assigned as the value and converted by
            ' the provider when the command executes.
            oCmdEjecutar.Parameters.Add("@PRECIO ", SqlDbType.Float).Value = jItem("PRECIO")

            oSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)
            ' The rollback happens inside the loop. A nonzero lError after the loop therefore
            ' means the transaction is already undone, and only the error is reported.
            If lError <> 0 Then
                oCmdEjecutar.Transaction.Rollback()
                Exit For
            End If
        Next

        ' An empty jData never enters the loop. lError stays 0, so an empty transaction is
        ' committed and "Exito" is returned.
        If lError <> 0 Then
            json.Add("error", sError)
        Else
            json.Add("Exito", "Proceso exitoso!")
            oCmdEjecutar.Transaction.Commit()
        End If
        oSql.closeConnection()

        Return json
    End Function
    ''' <summary>
    ''' Loads the user row with usuariosSistema_getUsuario, deserializes it as UsuarioSistema and
    ''' stamps it with the given level and description. When sTipoAuth is "1", it adds a "0035"
    ''' journal entry through ofrnLorrinix on the caller's command. persona_IngresoTCI calls it
    ''' after a successful login and GetUsuSistema calls it directly.
    ''' </summary>
    Public Function RetomarInfoUsuSistema(isTDoc As String, isNDoc As String, ofrnLorrinix As FRNLorrinix, oCmdEjecutar As SqlClient.SqlCommand, sNivel As String, sDescripcion As String, Optional sTipoAuth As String = "1") As UsuarioSistema
        Dim xDocUsuVal As XmlDocument
        Dim oUser As UsuarioSistema

        Dim xDocRta As XmlDocument

        xDocUsuVal = usuariosSistema_getUsuario(isTDoc, isNDoc)
        oUser = serializarClase(xDocUsuVal.DocumentElement.InnerXml, "USUA")
        oUser.ErrorD.Nivel = sNivel
        oUser.ErrorD.Descripcion = sDescripcion
        Select Case sTipoAuth
            Case "1"
                ' The journal reference is "TDoc-NDoc", such as "1-12345", and its description is
                ' "Ingreso Aplicacion: " plus sDescripcion. The returned document is not
                ' inspected.
                xDocRta = ofrnLorrinix.crearTransaccionDiario("0035", 0, isTDoc + "-" + isNDoc, "Ingreso Aplicacion: " + sDescripcion, "6901", "", Now.Date, oCmdEjecutar, "P", "0", "0", "", isTDoc, isNDoc)
        End Select
        If oUser IsNot Nothing Then
            Return oUser

        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Loads a user without a password check and reports level "0" and description "OK". sTipoAuth
    ''' keeps its default "1", so this also writes the "0035" journal entry on a command created
    ''' here.
    ''' </summary>
    Public Function GetUsuSistema(isTDoc As String, isNDoc As String) As UsuarioSistema
        Dim ofrnLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim oSql As New GSQL(gsConexion)

        Dim lError As Long
        Dim sError As String

        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        Return RetomarInfoUsuSistema(isTDoc, isNDoc, ofrnLorrinix, oCmdEjecutar, "0", "OK")

    End Function

    ''' <summary>
    ''' Login by user name without a company id, through
    ''' SP_LoginPersonaConUserNameReglasSinIdLorrinix. On success, every company record of the
    ''' person is loaded with usuariosSistema_allUsuario and returned as UsuariosSistemasC, with
    ''' Codigo and Descripcion in ErrorD. On failure, the collection carries the error, and its
    ''' ListaUsuario holds one UsuarioSistema with only TDOC and NDOC.
    ''' </summary>
    Public Function persona_IngresoGARRIREX(isUser As String, isClave As String, ip As String) As UsuariosSistemasC
        Dim xDatos As New XmlDocument
        Dim oUser As UsuarioSistema
        Dim xDocUsuario As XmlDocument
        Dim sTDoc, sNDoc As String
        Dim Encripcion As New Encripcion
        isClave = Encripcion.Encrypt(isClave, "<ENCRYPTION_KEY>")
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim ofrnLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oUsuarios As New UsuariosSistemasC
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_LoginPersonaConUserNameReglasSinIdLorrinix"
        sqlParametro = oCmdEjecutar.Parameters.Add("@userName", SqlDbType.VarChar)
        sqlParametro.Value = isUser

        sqlParametro = oCmdEjecutar.Parameters.Add("@ClaveEncIn ", SqlDbType.VarChar)
        sqlParametro.Value = isClave


        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)

        ofrnLorrinix.IPOrigen = ip

        If xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText = "0" AndAlso xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc") IsNot Nothing Then
            sTDoc = xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc").InnerText

            sNDoc = xDatos.SelectSingleNode("/RESPUESTA/RES/@NDoc").InnerText
            ' The result lists the user rows of this person in every company, not only the company
            ' of this instance.
            xDocUsuario = usuariosSistema_allUsuario(sTDoc, sNDoc)
            ' serializar returns the object that is used from here on, so the instance created at
            ' declaration is replaced.
            oUsuarios = oUsuarios.serializar(xDocUsuario)
            oUsuarios.ErrorD.Nivel = xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText
            oUsuarios.ErrorD.Descripcion = xDatos.SelectSingleNode("/RESPUESTA/RES/@Descripcion").InnerText

            Dim xDocRta As XmlDocument
            ' The reference uses the typed user name instead of NDoc, so TDoc "1" and user "jdoe"
            ' give "1-jdoe". The description carries the result code, not the message.
            xDocRta = ofrnLorrinix.crearTransaccionDiario("0035", 0, sTDoc + "-" + isUser, "Ingreso Aplicacion: " + xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText, "6901", "", Now.Date, oCmdEjecutar, "P", "0", "0", "", sTDoc, isUser, "", "", "")
            If oUsuarios IsNot Nothing Then
                Return oUsuarios
            Else
                Return Nothing
            End If

        Else

            ' On failure ErrorD is set on the collection, not on oUser. A journal entry is written
            ' only when the procedure still returned a TDoc.
            oUser = New UsuarioSistema
            oUsuarios.ErrorD.Nivel = xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText
            oUsuarios.ErrorD.Descripcion = xDatos.SelectSingleNode("/RESPUESTA/RES/@Descripcion").InnerText
            If xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc") IsNot Nothing Then
                oUser.TDOC = xDatos.SelectSingleNode("/RESPUESTA/RES/@TDoc").InnerText
                sTDoc = oUser.TDOC
                Dim xDocRta As XmlDocument
                xDocRta = ofrnLorrinix.crearTransaccionDiario("0035", 0, sTDoc + "-" + isUser, "Ingreso Aplicacion: " + xDatos.SelectSingleNode("/RESPUESTA/RES/@Codigo").InnerText, "6901", "", Now.Date, oCmdEjecutar, "P", "0", "0", "", sTDoc, isUser, "", "", "")
            End If
            If xDatos.SelectSingleNode("/RESPUESTA/RES/@NDoc") IsNot Nothing Then
                oUser.NDOC = xDatos.SelectSingleNode("/RESPUESTA/RES/@NDoc").InnerText
            Else
                ' Without an NDoc attribute, the typed user name stands in as the document number
                ' of the placeholder user.
                oUser.NDOC = isUser
            End If
            oUsuarios.ListaUsuario.Add(oUser)
            Return oUsuarios
        End If

    End Function

    ''' <summary>
    ''' Returns the person's user records in every company, read through usuariosSistema_allUsuario.
    ''' ErrorD.Nivel is set to 0 without inspecting the returned XML, and Descripcion is left as
    ''' serializar produced it.
    ''' </summary>
    Public Function geEmpresasUsuarioSistema(tdoc As String, ndoc As String) As UsuariosSistemasC
        Dim xDocUsuVal As XmlDocument
        Dim usuarios As New UsuariosSistemasC

        xDocUsuVal = usuariosSistema_allUsuario(tdoc, ndoc)
        usuarios = usuarios.serializar(xDocUsuVal)
        usuarios.ErrorD.Nivel = 0

        Return usuarios

    End Function

    ''' <summary>
    ''' Loads and deserializes one user of this company and reports level "0" and "OK". Unlike
    ''' GetUsuSistema, it creates no journal entry.
    ''' </summary>
    Public Function getUsuarioSistema(isTDoc As String, isNDoc As String) As UsuarioSistema
        Dim xDoc As New XmlDocument
        Dim oUser As UsuarioSistema
        xDoc = usuariosSistema_getUsuario(isTDoc, isNDoc)
        oUser = serializarClase(xDoc.DocumentElement.InnerXml, "USUA")
        oUser.ErrorD.Nivel = "0"
        oUser.ErrorD.Descripcion = "OK"
        If oUser IsNot Nothing Then
            Return oUser
        Else
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Chooses the target type from sIdProceso without regard to case, because the key is
    ''' upper-cased, then deserializes the XML string isProyecto with XmlSerializer. "PDETALLE3"
    ''' maps to PDetalleM3 and "PQR" maps to PQRS. An unknown key returns Nothing. XML whose root
    ''' does not match what the serializer expects for the chosen type makes Deserialize throw.
    ''' </summary>
    Public Function serializarClase(isProyecto As String, sIdProceso As String) As Object
        Dim oResultado As Object = Nothing
        Select Case sIdProceso.ToUpper()
            Case "CAPTURASDOCUMENTO"
                Dim oCapturas As New CapturasDocumento
                Dim oStringReader As StringReader
                Dim oXmlReader As XmlTextReader
                Dim oSerializer As New XmlSerializer(oCapturas.GetType())
                oStringReader = New StringReader(isProyecto)
                oXmlReader = New XmlTextReader(oStringReader)
                oCapturas = oSerializer.Deserialize(oXmlReader)
                oResultado = oCapturas
            Case "PRSTMSCC"
                Dim oPrstmsCC As New PrstmsCC
                Dim oStringReader As StringReader
                Dim oXmlReader As XmlTextReader
                Dim oSerializer As New XmlSerializer(oPrstmsCC.GetType())
                oStringReader = New StringReader(isProyecto)
                oXmlReader = New XmlTextReader(oStringReader)
                oPrstmsCC = oSerializer.Deserialize(oXmlReader)
                oResultado = oPrstmsCC
            Case "PRSTMSLIQUIDACION"
                Dim oLiquidacion As New PrstmsLiquidacion
                Dim oStringReader As StringReader
                Dim oXmlReader As XmlTextReader
                Dim oSerializer As New XmlSerializer(oLiquidacion.GetType())
                oStringReader = New StringReader(isProyecto)
                oXmlReader = New XmlTextReader(oStringReader)
                oLiquidacion = oSerializer.Deserialize(oXmlReader)
                oResultado = oLiquidacion
            Case "PDETALLE3"
                Dim oDetalle As New PDetalleM3
                Dim oStringReader As StringReader
                Dim oXmlReader As XmlTextReader
                Dim oSerializer As New XmlSerializer(oDetalle.GetType())
                oStringReader = New StringReader(isProyecto)
                oXmlReader = New XmlTextReader(oStringReader)
                oDetalle = oSerializer.Deserialize(oXmlReader)
                oResultado = oDetalle
            Case "PQR"
                Dim oPQRS As New PQRS
                Dim oStringReader As StringReader
                Dim oXmlReader As XmlTextReader
                Dim oSerializer As New XmlSerializer(oPQRS.GetType())
                oStringReader = New StringReader(isProyecto)
                oXmlReader = New XmlTextReader(oStringReader)
                oPQRS = oSerializer.Deserialize(oXmlReader)
                oResultado = oPQRS
            Case "USUA"
                Dim oUsuario As New UsuarioSistema
                Dim oStringReader As StringReader
                Dim oXmlReader As XmlTextReader
                Dim oSerializer As New XmlSerializer(oUsuario.GetType())
                oStringReader = New StringReader(isProyecto)
                oXmlReader = New XmlTextReader(oStringReader)
                oUsuario = oSerializer.Deserialize(oXmlReader)
                oResultado = oUsuario
            Case "CONFIGURACIONGENERALPAGOS"
                Dim oConfiguracion As New ConfiguracionGeneralPagos
                Dim oStringReader As StringReader
                Dim oXmlReader As XmlTextReader
                Dim oSerializer As New XmlSerializer(oConfiguracion.GetType())
                oStringReader = New StringReader(isProyecto)
                oXmlReader = New XmlTextReader(oStringReader)
                oConfiguracion = oSerializer.Deserialize(oXmlReader)
                oResultado = oConfiguracion
        End Select
        Return oResultado
    End Function

    Public Function persona_Ingreso(isTDoc As String, isNDoc As String, isClave As String) As XmlDocument
        Dim oPersona As Personas
        Dim xDoc As New XmlDocument
        ' In VB a String compared with "" by = is also true when it is Nothing. An instance made
        ' with the parameterless constructor therefore gets error 1 here without reaching the
        ' database.
        If gsIdLorrinix = "" Then
            xDoc.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Codigo Empresa no Existe</DESCRIPCION></RESPUESTA>")
            Return xDoc
        Else
            ' The check result is read from xRespuesta immediately after Personas is constructed
            ' with the connection, company and credentials.
            oPersona = New Personas(gsConexion, gsIdLorrinix, isTDoc, isNDoc, isClave)
            Return oPersona.xRespuesta
        End If
    End Function

    ''' <summary>
    ''' Delegates to Perfil for this company and returns its XML for the given profile.
    ''' </summary>
    Public Function Empresa_getPerfil(isPerfil As String) As XmlDocument
        Dim oPerfil As New Perfil(gsConexion, gsIdLorrinix)
        Return oPerfil.getPerfil(isPerfil)
    End Function

    ''' <summary>
    ''' Runs SP_GetUsuarioSistema for this company, TDOC and NDOC and returns the FOR XML EXPLICIT
    ''' result. The connection is closed on both paths, and errors while closing are ignored. On
    ''' failure it returns RESPUESTA with code 10003, where DESCRIPCION is lError followed directly
    ''' by sError, so 50000 and "x" give "50000x".
    ''' </summary>
    Public Function usuariosSistema_getUsuario(tdoc As String, ndoc As String) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "usuariosSistema_getUsuario", "Entró: sTDoc: " + tdoc + " ndoc: " + ndoc)
        Dim xDocError As New XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GetUsuarioSistema"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@TDOC ", SqlDbType.VarChar)
        sqlParametro.Value = tdoc

        sqlParametro = oCmdEjecutar.Parameters.Add("@Ndoc ", SqlDbType.VarChar)
        sqlParametro.Value = ndoc

        Dim xDatos As New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch ex As Exception
            End Try
            Return xDatos
        Else
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch ex As Exception
            End Try
            xDocError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(0, "usuariosSistema_getUsuario", "Salio: lError: " & lError.ToString() & " sError: " & sError)
            Return xDocError
        End If
    End Function

    ''' <summary>
    ''' Same flow as usuariosSistema_getUsuario, but get_AllUsuarioSistemaSinIdLorrinix takes no
    ''' company id. It returns the person's user rows across companies, with the same 10003 error
    ''' document on failure.
    ''' </summary>
    Public Function usuariosSistema_allUsuario(tdoc As String, ndoc As String) As XmlDocument
        Dim xDocError As New XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "get_AllUsuarioSistemaSinIdLorrinix"
        sqlParametro = oCmdEjecutar.Parameters.Add("@TDOC ", SqlDbType.VarChar)
        sqlParametro.Value = tdoc

        sqlParametro = oCmdEjecutar.Parameters.Add("@Ndoc ", SqlDbType.VarChar)
        sqlParametro.Value = ndoc

        Dim xDatos As New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch ex As Exception
            End Try
            Return xDatos
        Else
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch ex As Exception
            End Try
            xDocError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xDocError
        End If
    End Function

    ''' <summary>
    ''' Copies rows of configured tables from this company to sIdLorrinixDestino in one transaction.
    ''' For each TABLA of the requested TIPO, getCambioEmpresa supplies COLUMNAS, REEMPLAZAR and an
    ''' optional VALIDACION. The method builds an INSERT ... SELECT over the source rows, with
    ''' replaced columns turned into literals. The first failing insert rolls everything back and
    ''' returns its error. Otherwise it commits and returns RESPUESTA with the last lError and
    ''' sError.
    ''' </summary>
    Public Function cambiarEmpresa(sId As String, sTipo As String, sIdLorrinixDestino As String, isTDocUsu As String, isNDocUsu As String) As XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim sCtivo As String
        Dim xDocCambio As New XmlDocument
        Dim xDocRes As New XmlDocument
        Dim sInsert, sColumnas, sValor, sConsulta As String
        Dim xDocSolicitud As New XmlDocument
        Dim oSql As New GSQL(gsConexion)
        ' Built for the destination company, so the journal transaction created for IDSOLICITUD
        ' belongs to the destination.
        Dim ofrnLorrinix As New FRNLorrinix(sIdLorrinixDestino)
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearTransaccion(lError, sError)
        Dim bValidar As Boolean = False

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        ' The configuration is read on a separate command, outside the transaction opened above.
        xDocCambio = getCambioEmpresa()
        Select Case sTipo.ToUpper()
            ' Only "SOLICITUD" loads a source request and sets sCtivo to "-1", which marks "no new
            ' id generated yet". For any other type sCtivo stays Nothing and xDocSolicitud stays
            ' empty.
            Case "SOLICITUD"
                xDocSolicitud = getSolicitudById(sId, "")
                sCtivo = "-1"
        End Select

        ' Selects TABLA elements whose TIPO attribute equals sTipo exactly as passed. Unlike the
        ' Select Case above, this match is not upper-cased.
        For Each oTabla As XmlNode In xDocCambio.SelectNodes("RESPUESTA/CAMBIOEMPRESA/TablasInsert/INSERT/TABLA[@TIPO='" + sTipo + "']")
            sColumnas = oTabla.Attributes("COLUMNAS").InnerText
            bValidar = False
            ' Each name listed in REEMPLAZAR is a column whose source value is replaced in the
            ' SELECT list by a quoted constant.
            For Each sCampo As String In oTabla.Attributes("REEMPLAZAR").InnerText.Split(","c)
                sValor = String.Empty
                Select Case sCampo.ToUpper()
                    Case "IDKATIOS"
                        sValor = sIdLorrinixDestino
                        ' Plain Replace swaps every occurrence of the name in the list, so
                        ' "IDKATIOS,Nombre" becomes "'DEST',Nombre". The generic replacement below
                        ' then finds nothing left for it.
                        sColumnas = sColumnas.Replace(sCampo, "'" + Replace(sValor, "'", "''") + "'")
                    Case "IDSOLICITUD"
                        ' The first IDSOLICITUD column met creates a "0055" journal transaction on
                        ' the shared command and takes its Ctivo as the new id. Later tables reuse
                        ' that id because sCtivo is no longer "-1".
                        If sCtivo = "-1" Then
                            Dim xDocTrx As New XmlDocument
                            xDocTrx = ofrnLorrinix.crearTransaccionDiario("0055", 0, "", "", "6901", "", Now.Date, oCmdEjecutar, "P", "0", "0", "", isTDocUsu, isNDocUsu, "", "", "")
                            sCtivo = xDocTrx.SelectSingleNode("//TRANSACCION/@Ctivo").Value
                        End If
                        sValor = sCtivo
                        Select Case oTabla.Attributes("ID").InnerText
                            Case "SolicitudesxFondo"
                                ' In SolicitudesxFondo, the Descripcion column becomes the source
                                ' description with the six-digit old id swapped for the new one.
                                ' With IdSolicitud 42 and new Ctivo 57, "Sol 000042" becomes "Sol
                                ' 000057", and single quotes are doubled.
                                sColumnas = sColumnas.Replace(",Descripcion,", ",'" + Replace(xDocSolicitud.SelectSingleNode("SolicitudesxFondo/@Descripcion").InnerText.Replace(Format(CLng(xDocSolicitud.SelectSingleNode("SolicitudesxFondo/@IdSolicitud").InnerText), "000000"), Format(CLng(sCtivo), "000000")), "'", "''") + "',")
                        End Select
                    Case "CTIVO"
                        ' CTIVO takes the new id only in TProcesos and TDetalleProcesos. In other
                        ' tables sValor stays empty, and the column becomes the literal ''.
                        Select Case oTabla.Attributes("ID").InnerText
                            Case "TProcesos", "TDetalleProcesos"
                                sValor = sCtivo
                        End Select
                    Case "IDENTIDAD"
                        sValor = sCtivo
                End Select
                ' Only a name enclosed by commas is replaced. With sCtivo 57, "A,IDENTIDAD,B"
                ' becomes "A,'57',B", while a name that is first or last in the list is left as a
                ' source column.
                sColumnas = sColumnas.Replace("," + sCampo + ",", ",'" + Replace(sValor, "'", "''") + "',")
            Next

            sInsert = String.Empty
            ' sConsulta counts rows already in the destination. sInsert uses the original COLUMNAS
            ' as the target column list and the rewritten sColumnas as the SELECT list over the
            ' source company's rows.
            sConsulta = " SELECT COUNT(*) FROM " + oTabla.Attributes("ID").InnerText + " WHERE IDKATIOS='" + Replace(sIdLorrinixDestino, "'", "''") + "' "
            sInsert = "INSERT INTO " + oTabla.Attributes("ID").InnerText + " (" + oTabla.Attributes("COLUMNAS").InnerText + ") SELECT " + sColumnas + " FROM " + oTabla.Attributes("ID").InnerText + " WHERE IDKATIOS='" + Replace(gsIdLorrinix, "'", "''") + "' "

            If oTabla.Attributes("VALIDACION") IsNot Nothing Then
                ' Each VALIDACION entry has the form "Column-XPath", and the XPath is evaluated
                ' against the source request. "IdSolicitud-SolicitudesxFondo/@IdSolicitud" with
                ' value 42 appends " AND IdSolicitud='42' " to both queries and enables the
                ' existence check.
                For Each sValidacion As String In oTabla.Attributes("VALIDACION").InnerText.Split(","c)
                    Dim sCampoValidacion As String
                    sValor = sValidacion.Split("-"c)(1)
                    sCampoValidacion = sValidacion.Split("-"c)(0)
                    If xDocSolicitud.SelectSingleNode(sValor) IsNot Nothing Then
                        sValor = xDocSolicitud.SelectSingleNode(sValor).InnerText
                        sInsert = sInsert + " AND " + sCampoValidacion + "='" + Replace(sValor, "'", "''") + "' "
                        sConsulta = sConsulta + " AND " + sCampoValidacion + "='" + Replace(sValor, "'", "''") + "' "
                        bValidar = True
                    End If
                Next
            End If

            ' With validation, the insert runs only when the destination has no matching row, so a
            ' repeated run does not copy the same request twice. Without validation, the insert
            ' always runs.
            If bValidar Then
                If CDbl(oSql.sql_SeleccionValor(sConsulta, oCmdEjecutar, lError, sError)) = 0 Then
                    oSql.SQL_EjecutaSentencia(sInsert, oCmdEjecutar, lError, sError)
                    ' The error code -707070707 does not stop the copy. Any other nonzero code
                    ' rolls back and returns that code and message.
                    If lError <> 0 AndAlso Not lError = -707070707 Then
                        xDocRes.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
                        oCmdEjecutar.Transaction.Rollback()
                        oSql.closeConnection()
                        Return xDocRes
                    End If
                End If
            Else
                oSql.SQL_EjecutaSentencia(sInsert, oCmdEjecutar, lError, sError)
                If lError <> 0 AndAlso Not lError = -707070707 Then
                    xDocRes.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
                    oCmdEjecutar.Transaction.Rollback()
                    oSql.closeConnection()
                    Return xDocRes
                End If
            End If
        Next

        oCmdEjecutar.Transaction.Commit()
        oSql.closeConnection()
        ' The response carries lError and sError from the last statement run, so it can show
        ' -707070707 even after a commit.
        xDocRes.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
        Return xDocRes
    End Function

    Public Function getMascaraDirecciones() As XmlDocument
        ' Casts the company's XMLMascaraDIR column to XML. With tipo "1", ejecutarQueryGenerico
        ' returns an XmlDocument typed as Object, which is converted to the declared return type.
        Dim sQuery As String = "select CAST(XMLMascaraDIR AS XML) from Lorrinix with(nolock) where idkatios='" + Replace(gsIdLorrinix, "'", "''") + "' FOR XML AUTO, TYPE "
        Return ejecutarQueryGenerico(sQuery, "1", "0", Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Runs SP_GETSolicitud for this company. When the result has a RESPUESTA with children, the
    ''' SolicitudesxFondo element is imported as the root of a new document, so callers such as
    ''' cambiarEmpresa address "SolicitudesxFondo/@..." from the root. A missing request returns
    ''' ERROR "0" with a "NO EXISTE" description, so callers must test for the SolicitudesxFondo
    ''' node, not the code.
    ''' </summary>
    Public Function getSolicitudById(isSolicitud As String, Optional sTipoEntidad As String = "") As XmlDocument
        Dim xDocError As New XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)
        Dim xDatos As XmlDocument

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETSolicitud"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IdSolicitud ", SqlDbType.VarChar)
        sqlParametro.Value = isSolicitud

        sqlParametro = oCmdEjecutar.Parameters.Add("@IDLorrinix ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@TipoEntidad", SqlDbType.VarChar)
        sqlParametro.Value = sTipoEntidad

        xDatos = New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            Dim xDocSolicitud As New XmlDocument
            If xDatos.DocumentElement.SelectSingleNode("//RESPUESTA") IsNot Nothing AndAlso xDatos.DocumentElement.SelectSingleNode("//RESPUESTA").HasChildNodes Then
                xDocSolicitud.AppendChild(xDocSolicitud.ImportNode(xDatos.DocumentElement.SelectSingleNode("SolicitudesxFondo"), True))
            Else
                xDocSolicitud.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>NO EXISTE LA SOLICITUD CONSULTADA</DESCRIPCION></RESPUESTA>")
            End If
            Return xDocSolicitud
        Else
            xDocError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xDocError
        End If
    End Function

    ''' <summary>
    ''' Returns the table-copy configuration of this company that cambiarEmpresa iterates. Whatever
    ''' the XML helper returns is passed through, with no 10003 wrapping.
    ''' </summary>
    Public Function getCambioEmpresa() As XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim xDatos As New XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETCAMBIOEMPRESA"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IDLorrinix", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        Return xDatos
    End Function

    ''' <summary>
    ''' Builds a FOR XML RAW query over ProductosxFondo for this company, with single quotes
    ''' doubled. A Nothing, empty or all-blank sProducto, such as "  ", lists every product with a
    ''' non-null Nombre. Any other value filters on an exact Nombre match.
    ''' </summary>
    Public Function empresa_ProductosxFondo(Optional sProducto As String = "") As XmlDocument
        Trace.we7Trace.GetInstance.escribir(2, "empresa_ProductosxFondo", "Entro")
        Dim sQuery As String
        Dim xDatos As XmlDocument
        Dim oSql As New GSQL(gsConexion)
        sQuery = "SELECT * "
        sQuery += "FROM ProductosxFondo pxf WITH(NOLOCK) "
        sQuery = sQuery + "WHERE pxf.idkatios = '" + Replace(gsIdLorrinix, "'", "''") + "' "
        ' Or evaluates both sides. The right side tests IsNot Nothing before Trim, so Nothing
        ' reaches no method call.
        If sProducto Is Nothing Or (sProducto IsNot Nothing AndAlso sProducto.Trim().Equals(String.Empty)) Then
            sQuery += "AND pxf.Nombre IS NOT NULL FOR XML RAW, TYPE "
        Else
            sQuery = sQuery + "AND pxf.Nombre = '" + Replace(sProducto, "'", "''") + "' FOR XML RAW, TYPE "
        End If
        Trace.we7Trace.GetInstance.escribir(2, "empresa_ProductosxFondo", "Query: " + sQuery)
        Dim lError As Long
        Dim sError As String
        xDatos = oSql.sql_SeleccionRegistrosXML(sQuery, lError, sError)
        ' Both paths close the connection. On error the same xDatos object is reloaded with the
        ' 10003 document.
        If lError = 0 Then
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch ex As Exception
                oSql.closeConnection()
                oSql = Nothing
                Trace.we7Trace.GetInstance.escribir(2, "empresa_ProductosxFondo", "Error: " + ex.Message)
            End Try
            Trace.we7Trace.GetInstance.escribir(2, "empresa_ProductosxFondo", "Termino")
            Return xDatos
        Else
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch ex As Exception
                oSql.closeConnection()
                oSql = Nothing
            End Try
            xDatos.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(2, "empresa_ProductosxFondo", "Termino")
            Return xDatos
        End If
    End Function

    ''' <summary>
    ''' Runs SP_GETCodigosDane with no parameters and returns its XML as produced.
    ''' </summary>
    Public Function getCodigosDane() As XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim xDatos As New XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETCodigosDane"
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        Return xDatos
    End Function

    ''' <summary>
    ''' Runs a raw query as XML when tipo is "1", or as a single value otherwise, and returns an
    ''' XmlDocument or a String as Object. A GSQL is created, and closed afterwards, only when the
    ''' caller passes none. When respuesta is "1", the data are replaced by a status document; with
    ''' lError 0 that is ERROR 0 and an empty DESCRIPCION, which suits INSERT statements.
    ''' </summary>
    Public Function ejecutarQueryGenerico(sQuery As String, Optional tipo As String = "1", Optional respuesta As String = "0", Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing, Optional oSql As GSQL = Nothing) As Object
        Dim sSql As String = Nothing
        Dim xDatos As New XmlDocument
        Dim lError As Long
        Dim sError, sValor As String
        Dim bCerrarConexion As Boolean = False
        sSql = sQuery
        If oSql Is Nothing Then
            oSql = New GSQL(gsConexion)
            bCerrarConexion = True
            If oCmdEjecutar Is Nothing Then
                ' Literals are passed for the error outputs, so the reason for a failed command
                ' creation is not kept.
                oCmdEjecutar = oSql.crearComando(0, "")
            End If
        End If
        If tipo = "1" Then
            xDatos = oSql.sql_SeleccionRegistrosXMLTrx(sSql, oCmdEjecutar, lError, sError)
            ' respuesta is converted with CDbl, so a non-numeric value throws InvalidCastException
            ' after the query has already run.
            If CDbl(respuesta) = 1 Then
                xDatos = New XmlDocument
                xDatos.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            End If
            If bCerrarConexion Then oSql.closeConnection()
            Return xDatos
        Else
            sValor = oSql.sql_SeleccionValor(sSql, oCmdEjecutar, lError, sError)
            If bCerrarConexion Then oSql.closeConnection()
            Return sValor
        End If
    End Function

    ''' <summary>
    ''' The body is isTexto when it is not empty. Otherwise it is the content of
    ''' Notas\GeneracionArchivos.txt in storage, or Nothing when that file does not exist. The
    ''' attachment path is relative to the storage base unless isPathOriginal is True, in which case
    ''' sArchivo is used as given.
    ''' </summary>
    Public Sub EnviarMail(destinatario As String, sAsunto As String, sArchivo As String, Optional isPathOriginal As Boolean = False, Optional isTexto As String = "")
        Dim oMail As New SM1968
        Dim oTexto As Object = Nothing
        Dim sRuta As String = "Notas\GeneracionArchivos.txt"
        Dim sError As String
        If aoStorage.existe(sRuta, sError) Then oTexto = aoStorage.getString(sRuta, sError)
        If isPathOriginal Then
            oMail.PathArchivo = sArchivo
        Else
            ' The storage base and the file name are joined with "/".
            oMail.PathArchivo = aoStorage.PathBase & "/" & sArchivo
        End If
        If isTexto <> "" Then
            oMail.Texto = isTexto
        Else
            oMail.Texto = oTexto
        End If
        oMail.Para = destinatario
        oMail.Asunto = sAsunto
        oMail.Send(False, "", "", False)
    End Sub

    ''' <summary>
    ''' Reads a single mail address from M3_GETEMAILMOTOR3 for this company, the given id and the
    ''' process. Any error yields "", which setEmail treats as "no address found".
    ''' </summary>
    Public Function GetEmailMotorM3(idM3 As String, idProceso As String) As String
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "M3_GETEMAILMOTOR3"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@IDM3 ", SqlDbType.VarChar)
        sqlParametro.Value = idM3

        sqlParametro = oCmdEjecutar.Parameters.Add("@IDPROCESO ", SqlDbType.VarChar)
        sqlParametro.Value = idProceso

        Dim sEmail As String = oSql.sql_valorSPQuery(oCmdEjecutar, lError, sError)
        If lError <> 0 Then sEmail = ""
        Return sEmail
    End Function

    ''' <summary>
    ''' Runs SP_GETProcesosEmpresa for this company and the given type. On error it returns the
    ''' 10003 document, with lError and sError joined in DESCRIPCION.
    ''' </summary>
    Public Function empresa_ProcesosV2(tipo As String) As XmlDocument
        Dim xDocError As New XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETProcesosEmpresa"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@Tipo ", SqlDbType.VarChar)
        sqlParametro.Value = tipo

        Dim xDatos As New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            Return xDatos
        Else
            xDocError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xDocError
        End If
    End Function

    ''' <summary>
    ''' Calls SPObtenerCtivo as text on the caller's command, so the call joins the caller's
    ''' transaction. Col0 is read as the code and Col1 as the counter, and the result is
    ''' "Ctivo-Codigo": Col0 3 and Col1 120 give "120-3". An error or missing row gives "0-0", and
    ''' lError reaches the caller by reference.
    ''' </summary>
    Public Function get_CtivoFondo(gsIdTrx As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As String
        Dim oSql As New GSQL(gsConexion)
        Dim sQuery As String
        Dim xDatos As New XmlDocument
        Dim iCodigo As Integer
        Dim lCtivo As Long
        Dim oFila As XmlNode
        Dim sError As String = ""
        sQuery = "SPObtenerCtivo '" + Replace(gsIdLorrinix, "'", "''") + "' ,'" + Replace(gsIdTrx, "'", "''") + "'"
        xDatos = oSql.sql_SP(sQuery, oCmdEjecutar, lError, sError)
        iCodigo = 0
        lCtivo = 0
        If lError = 0 Then
            oFila = xDatos.SelectSingleNode("/RESPUESTA/row")
            If oFila IsNot Nothing Then
                iCodigo = CInt(oFila.Attributes("Col0").InnerText)
                ' CInt is used although lCtivo is a Long, so a counter above the Int32 range
                ' throws OverflowException.
                lCtivo = CInt(oFila.Attributes("Col1").InnerText)
            End If
        End If
        Return lCtivo & "-" & iCodigo
    End Function

    ''' <summary>
    ''' Same query and "Ctivo-Codigo" format as the overload above, run on its own connection with
    ''' no outside transaction. lError is not returned.
    ''' </summary>
    Public Function get_CtivoFondo(gsIdTrx As String, traeCtivoYCod As Boolean) As String
        Dim oSql As New GSQL(gsConexion)
        Dim sQuery As String
        Dim xDatos As New XmlDocument
        Dim iCodigo As Integer
        Dim lCtivo As Long
        Dim oFila As XmlNode
        Dim lError As Long
        Dim sError As String = ""
        sQuery = "SPObtenerCtivo '" + Replace(gsIdLorrinix, "'", "''") + "' ,'" + Replace(gsIdTrx, "'", "''") + "'"
        xDatos = oSql.sql_SP(sQuery, lError, sError)
        iCodigo = 0
        lCtivo = 0
        If lError = 0 Then
            oFila = xDatos.SelectSingleNode("/RESPUESTA/row")
            If oFila IsNot Nothing Then
                iCodigo = CInt(oFila.Attributes("Col0").InnerText)
                lCtivo = CInt(oFila.Attributes("Col1").InnerText)
            End If
        End If
        Return lCtivo & "-" & iCodigo
    End Function

    ''' <summary>
    ''' Records a counter, journal id and function name in LogTF..CtivoContable through
    ''' ejecutarQueryGenerico. Every exception is swallowed, so a failed log entry never interrupts
    ''' the caller.
    ''' </summary>
    Public Sub guardarConsumoCtivoContable(sCtivo As String, sIDDiario As String, sFuncion As String)
        Try
            ejecutarQueryGenerico("INSERT INTO LogTF..CtivoContable([Ctivo],[IDDiario], [Funcion])VALUES('" + Replace(sCtivo, "'", "''") + "','" + Replace(sIDDiario, "'", "''") + "','" + Replace(sFuncion, "'", "''") + "')", "1", "0", Nothing, Nothing)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads SP_GETConfiguracionV2 for this company. When the caller passes a command, it runs in
    ''' that command's transaction, and commit and close are left to the caller. Otherwise a
    ''' transaction is opened here and committed or rolled back here. A GSQL passed in is never
    ''' closed here. On error it returns the 10003 document.
    ''' </summary>
    Public Function empresa_Configuracionv2(Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing, Optional oSql As GSQL = Nothing) As XmlDocument
        Dim xDocError As New XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim bCerrarConexion As Boolean = False
        Dim bTransaccion As Boolean = False
        Dim sqlParametro As New SqlClient.SqlParameter
        If oSql Is Nothing Then
            oSql = New GSQL(gsConexion)
            bCerrarConexion = True
        End If
        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = oSql.crearTransaccion(lError, sError)
            bTransaccion = True
        End If
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        ' A command supplied by the caller may still hold parameters from earlier calls, so they
        ' are cleared before @IDLorrinix is added.
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandText = "SP_GETConfiguracionV2"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IDLorrinix ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        Dim xDatos As New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            ' Errors during commit or close are ignored, so the data read is returned even when
            ' cleanup fails.
            Try
                If bTransaccion Then oCmdEjecutar.Transaction.Commit()
                If bCerrarConexion Then
                    oSql.closeConnection()
                    oSql = Nothing
                End If
            Catch ex As Exception
            End Try
            Return xDatos
        Else
            Try
                If bTransaccion Then oCmdEjecutar.Transaction.Rollback()
                If bCerrarConexion Then
                    oSql.closeConnection()
                    oSql = Nothing
                End If
            Catch ex As Exception
            End Try
            xDocError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xDocError
        End If
    End Function

    ''' <summary>
    ''' Calls SPObtenerCtivoFondeador and returns "Codigo-Ctivo", the reverse of get_CtivoFondo:
    ''' Col0 3 and Col1 120 give "3-120". An empty idLorrinix falls back to this company. Without a
    ''' caller command, a transaction is opened here and then committed and closed on both the
    ''' success and error paths. An error or missing row gives "0-0".
    ''' </summary>
    Public Function get_CtivoFondondeador(gsIdTrx As String, Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing, Optional idLorrinix As String = "") As String
        Dim oSql As New GSQL(gsConexion)
        Dim sQuery As String
        Dim xDatos As New XmlDocument
        Dim lCodigo, lCtivo As Long
        Dim oFila As XmlNode
        Dim sError As String = ""
        Dim lError As Long
        Dim bTransaccion As Boolean = False
        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = oSql.crearTransaccion(lError, sError)
            bTransaccion = True
        End If
        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If
        If idLorrinix = String.Empty Then idLorrinix = gsIdLorrinix
        sQuery = "SPObtenerCtivoFondeador '" + Replace(idLorrinix, "'", "''") + "' ,'" + Replace(gsIdTrx, "'", "''") + "'"
        xDatos = oSql.sql_SP(sQuery, oCmdEjecutar, lError, sError)
        lCodigo = 0
        lCtivo = 0
        If lError = 0 Then
            If bTransaccion Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            End If
            oFila = xDatos.SelectSingleNode("/RESPUESTA/row")
            If oFila IsNot Nothing Then
                lCodigo = CLng(oFila.Attributes("Col0").InnerText)
                lCtivo = CLng(oFila.Attributes("Col1").InnerText)
            End If
        Else
            If bTransaccion Then
                oCmdEjecutar.Transaction.Commit()
                oCmdEjecutar.Connection.Close()
            End If
        End If
        Return lCodigo & "-" & lCtivo
    End Function

    ''' <summary>
    ''' Selects this company's row for one transaction id from TRX as FOR XML RAW. On error, the
    ''' 10003 document replaces the data.
    ''' </summary>
    Public Function getDetalleTRX(isIdTRX As String) As XmlDocument
        Dim sQuery As String
        Dim xDatos As New XmlDocument
        Dim oSql As New GSQL(gsConexion)
        sQuery = "SELECT * FROM TRX WITH(NOLOCK) WHERE IdLorrinix ='" + Replace(gsIdLorrinix, "'", "''") + "' AND IdTrx='" + Replace(isIdTRX, "'", "''") + "' FOR XML RAW,TYPE"
        Dim lError As Long
        Dim sError As String
        xDatos = oSql.sql_SeleccionRegistrosXML(sQuery, lError, sError)
        If lError = 0 Then
            Return xDatos
        Else
            xDatos.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xDatos
        End If
    End Function

    ''' <summary>
    ''' Changes the state of a process. First it writes a journal entry for sIDTrx through RNDiario,
    ''' which must return ERROR "0" and the IdDiario, CodCtivo and Ctivo attributes. Then it calls
    ''' RNProceso.cambiarEstado with that IdDiario. Without ioCmdEjecutar, it owns the transaction
    ''' and commits or rolls back here; with one, it leaves both to the caller. The result is always
    ''' a message string, never an exception.
    ''' </summary>
    Public Function cambiarEstadoProceso(IDProceso As String, estado As String, subestado As String, estadoAnt As String, subEstadoAnt As String, gsUsuarioActivo As String, sIDTrx As String, sTipoProceso As String, Optional ioCmdEjecutar As SqlClient.SqlCommand = Nothing) As String
        Dim lError As Long
        Dim sError As String
        Try
            Trace.we7Trace.GetInstance.escribir(1, "cambiarEstadoPQRS", "Entro")
            Dim xDocTrx As New XmlDocument
            Dim oSql As New GSQL(gsConexion)
            ' gsUsuarioActivo must be "TDoc-NDoc". A value with no "-" throws
            ' IndexOutOfRangeException, which the Catch below turns into the generic error
            ' message.
            TDocUsuarioActual = gsUsuarioActivo.Split("-"c)(0)
            UsuarioActual = gsUsuarioActivo.Split("-"c)(1)
            Dim oCmdEjecutar As SqlClient.SqlCommand
            Dim iResultado As Integer
            Dim sIdDiario As String
            Dim bTransaccionExterna As Boolean
            Dim oRNProceso As New RNProceso(gsIdLorrinix, TDocUsuarioActual, UsuarioActual)
            Dim oRNDiario As New RNDiario(gsIdLorrinix)
            If ioCmdEjecutar Is Nothing Then
                oCmdEjecutar = oSql.crearTransaccion(lError, sError)
                bTransaccionExterna = False
            Else
                bTransaccionExterna = True
                oCmdEjecutar = ioCmdEjecutar
            End If
            If oCmdEjecutar Is Nothing Then
                oSql.closeConnection()
                Return Nothing
            End If
            xDocTrx = oRNDiario.crearTransaccionDiario(sIDTrx, 0, "", "Actualizacion estado, proceso: " + sTipoProceso, "6901", "", Now.Date, oCmdEjecutar, "P", "0", "0", "", gsUsuarioActivo.Split("-"c)(0), gsUsuarioActivo.Split("-"c)(1), "", "", "", "<CATEGORIAS></CATEGORIAS>", "", "", "", Nothing)
            ' Every exception thrown in these checks lands in this method's own Catch. The caller
            ' gets only "Error en cambio de estado", and the detail is written only to the trace.
            If xDocTrx.SelectSingleNode("//ERROR").InnerText <> "0" Then
                If Not bTransaccionExterna Then
                    oCmdEjecutar.Transaction.Rollback()
                    oCmdEjecutar.Connection.Close()
                End If
                oSql.closeConnection()
                Throw New Exception("Error creando transaccion en el diario")
            End If
            If xDocTrx.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                If Not bTransaccionExterna Then
                    oCmdEjecutar.Transaction.Rollback()
                    oCmdEjecutar.Connection.Close()
                End If
                oSql.closeConnection()
                Throw New Exception("Error al crear la transaccion")
            End If
            If xDocTrx.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                If Not bTransaccionExterna Then
                    oCmdEjecutar.Transaction.Rollback()
                    oCmdEjecutar.Connection.Close()
                End If
                oSql.closeConnection()
                Throw New Exception("Error al crear la transaccion")
            End If
            If xDocTrx.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                If Not bTransaccionExterna Then
                    oCmdEjecutar.Transaction.Rollback()
                    oCmdEjecutar.Connection.Close()
                End If
                oSql.closeConnection()
                Throw New Exception("Error al crear la transaccion")
            End If
            sIdDiario = xDocTrx.SelectSingleNode("//TRANSACCION/@IdDiario").Value
            ' Both estado and subestado are required. For example, estado "A" with an empty
            ' subestado gives error 99 and no state change.
            If lError = 0 AndAlso estado <> "" And subestado <> "" Then
                iResultado = oRNProceso.cambiarEstado(gsIdLorrinix, sTipoProceso, IDProceso, estado, subestado, estadoAnt, subEstadoAnt, "PROCESO", TDocUsuarioActual, UsuarioActual, sIdDiario, False, False, False, "", "", oCmdEjecutar, "")
                ' Any nonzero result from cambiarEstado is reported as error 100. The journal
                ' entry created above is rolled back only when the transaction is owned here.
                If iResultado <> 0 Then
                    lError = 100
                    sError = "Error al crear proceso"
                    Trace.we7Trace.GetInstance.escribir(1, "cambiarEstadoPQRS", "Error al crear proceso")
                End If
            Else
                lError = 99
                sError = "Error al buscar en la matriz de proceso, el estado inicial"
                Trace.we7Trace.GetInstance.escribir(1, "cambiarEstadoPQRS", "Error al buscar en la matriz de proceso, el estado inicial")
            End If
            If lError = 0 Then
                If Not bTransaccionExterna Then
                    oCmdEjecutar.Transaction.Commit()
                    oCmdEjecutar.Connection.Close()
                End If
                oSql.closeConnection()
                Return "Cambio de estado realizado correctamente"
            End If
            If Not bTransaccionExterna Then
                oCmdEjecutar.Transaction.Rollback()
                oCmdEjecutar.Connection.Close()
            End If
            oSql.closeConnection()
            ' The failure text joins the code and description, for example "Error en cambio de
            ' estado 99 Descripcion" followed by the message.
            Return "Error en cambio de estado " & lError & " Descripcion" & sError
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "cambiarEstadoPQRS", "Salio error: " + ex.Message)
            Return "Error en cambio de estado"
        End Try
    End Function

    ''' <summary>
    ''' Commits when lError is 0, otherwise rolls back, in both cases only when the command has a
    ''' transaction, then closes loSQL. Every exception is swallowed. The ByRef arguments are never
    ''' reassigned.
    ''' </summary>
    Public Sub cerrarConexion(ByRef oCmdEjecutar As SqlClient.SqlCommand, ByRef loSQL As GSQL, lError As Long)
        Try
            If lError = 0 Then
                If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Commit()
            Else
                If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Rollback()
            End If
            loSQL.closeConnection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends each list item as one line to isNombreArchivo + ".csv", and each item is converted
    ''' to String on assignment. The first line that cannot be written throws IOException with the
    ''' file name. Lines written before it stay in the file.
    ''' </summary>
    Public Sub ga_pt_escribirLineaExcelCVS(isListaExcelCVS As List(Of Object), isNombreArchivo As String)
        Try
            Dim sLinea As String
            For i As Integer = 0 To isListaExcelCVS.Count - 1
                sLinea = String.Empty
                sLinea = isListaExcelCVS(i)
                If Not ga_pt_escribirLineaArch(sLinea, isNombreArchivo + ".csv") Then Throw New System.IO.IOException(isNombreArchivo + ".csv")
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file through the COM FileSystemObject for appending, creating it when missing, in
    ''' ASCII mode because of TristateFalse. The file is opened and closed once per line. A write
    ''' error returns False after closing the file.
    ''' </summary>
    Private Function ga_pt_escribirLineaArch(pi_sCadena As String, pi_sNombreArch As String) As Boolean
        Trace.we7Trace.GetInstance.escribir(1, "Escribir lienas ", "Entro")
        Dim oFSO As New Scripting.FileSystemObject
        Dim oArchivo As Object = Nothing
        If pi_sNombreArch <> "" Then oArchivo = oFSO.OpenTextFile(pi_sNombreArch, Scripting.IOMode.ForAppending, True, Scripting.Tristate.TristateFalse)
        Try
            oArchivo.WriteLine(pi_sCadena)
            oArchivo.Close()
            Trace.we7Trace.GetInstance.escribir(1, "Escribir lienas ", "Salio")
            Return True
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "Escribir lienas ", "Error ex: " + ex.Message)
            oArchivo.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compiles the stylesheet at sPathXsl with embedded script enabled and an XmlUrlResolver, so
    ''' includes and imports in the stylesheet can be resolved. It then transforms the whole
    ''' document with no arguments and returns the output as a string.
    ''' </summary>
    Public Function transformXMLToHtml(xDoc As XmlDocument, sPathXsl As String) As String
        Dim oNavegador As System.Xml.XPath.XPathNavigator
        Dim oTransformacion As XslCompiledTransform
        Dim oEscritor As StringWriter
        Dim sHtml As String
        Dim oConfiguracion As New XsltSettings
        oNavegador = xDoc.CreateNavigator()
        oTransformacion = New XslCompiledTransform
        oConfiguracion.EnableScript = True
        oTransformacion.Load(sPathXsl, oConfiguracion, New XmlUrlResolver)
        oEscritor = New StringWriter
        oTransformacion.Transform(oNavegador, Nothing, oEscritor)
        sHtml = oEscritor.ToString()
        oEscritor.Close()
        Return sHtml
    End Function

    ''' <summary>
    ''' Records a notification in three ways. With xsl set, it fills xObject through SetData,
    ''' renders the body from the company template, optionally builds a PDF from xslAdjunto, and
    ''' records the result under IDProducto. With only HtmlAdjunto, it builds a PDF, looks up a
    ''' recipient when Valor is empty and records it under "6901". With neither, it calls a shorter
    ''' overload. The journal result is then checked.
    ''' </summary>
    Public Function enviarNotificacion(oNotificacion As Notificacion, Optional ubicacion As String = "", Optional hub As String = "") As XmlDocument
        Dim xDocRespuesta As New XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim xDocDiario As New XmlDocument
        Dim sHtml As String = ""
        Dim sAdjunto As String = String.Empty
        Dim oRNDiario As New RNDiario(gsIdLorrinix)
        Try
            If oNotificacion.xsl.Trim() <> String.Empty Then
                Trace.we7Trace.GetInstance.escribir("1", "Empezo:", "SetData")
                SetData(oNotificacion)
                Trace.we7Trace.GetInstance.escribir("1", "oData:", oNotificacion.data)
                Trace.we7Trace.GetInstance.escribir("1", "Termino:", "SetData")
                Trace.we7Trace.GetInstance.escribir("1", "Empezo:", "transformXMLToHtml")
                Trace.we7Trace.GetInstance.escribir("1", "xObject:", oNotificacion.xObject.InnerText)
                ' Template names are resolved inside the company's Docs folder by
                ' rutaPlantillaEmpresa, which throws for a name that leads outside it. That
                ' exception becomes an error 1 response.
                sHtml = transformXMLToHtml(oNotificacion.xObject, rutaPlantillaEmpresa(oNotificacion.xsl))
                Trace.we7Trace.GetInstance.escribir("1", "Termino:", "transformXMLToHtml")
                ' A PDF is built only when ObligaAdjunto is set and an attachment stylesheet is
                ' named. Otherwise sAdjunto stays empty.
                If oNotificacion.ObligaAdjunto AndAlso oNotificacion.xslAdjunto <> String.Empty Then
                    Trace.we7Trace.GetInstance.escribir("1", "Empezo:", "generarPDF")
                    sAdjunto = generarPDF(oNotificacion, rutaPlantillaEmpresa(oNotificacion.xslAdjunto))
                    Trace.we7Trace.GetInstance.escribir("1", "Termino:", "generarPDF")
                End If
                Trace.we7Trace.GetInstance.escribir("1", "Empezo:", "AddDiarioNotificacion " + oNotificacion.IDProducto)
                xDocDiario = oRNDiario.AddDiarioNotificacion(oNotificacion.Tdoc, oNotificacion.Ndoc, oNotificacion.IDProducto, oNotificacion.Valor, oNotificacion.ObligaAdjunto, oNotificacion.Mensaje, sAdjunto, oNotificacion.ClaveValidacion, sHtml, Nothing, Nothing, ubicacion, hub, "1", "", oNotificacion.IDProducto)
                Trace.we7Trace.GetInstance.escribir("1", "Termino:", "AddDiarioNotificacion")
            Else
                If oNotificacion.HtmlAdjunto <> "" Then
                    sAdjunto = generarPDFFromHTML(oNotificacion, oNotificacion.HtmlAdjunto)
                    ' setEmail fills Valor only when a lookup finds an address. An empty Valor
                    ' after the lookup returns error 1001 without recording anything.
                    If oNotificacion.Valor = "" Then setEmail(oNotificacion, ubicacion, hub)
                    If oNotificacion.Valor <> "" Then
                        ' HtmlAsunto, when present, is passed in the position where the rendered
                        ' body is passed in the xsl branch. Otherwise an empty string is passed.
                        If oNotificacion.HtmlAsunto <> "" Then
                            xDocDiario = oRNDiario.AddDiarioNotificacion(oNotificacion.Tdoc, oNotificacion.Ndoc, "6901", oNotificacion.Valor, True, oNotificacion.Mensaje, sAdjunto, oNotificacion.ClaveValidacion, oNotificacion.HtmlAsunto, Nothing, Nothing, ubicacion, hub, "1", "", "0")
                        Else
                            xDocDiario = oRNDiario.AddDiarioNotificacion(oNotificacion.Tdoc, oNotificacion.Ndoc, "6901", oNotificacion.Valor, True, oNotificacion.Mensaje, sAdjunto, oNotificacion.ClaveValidacion, "", Nothing, Nothing, ubicacion, hub, "1", "", "0")
                        End If
                    Else
                        xDocRespuesta.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION> NO HAY MAIL ASOCIADO. </DESCRIPCION></RESPUESTA>")
                        Return xDocRespuesta
                    End If
                Else
                    xDocDiario = oRNDiario.AddDiarioNotificacion(oNotificacion.Tdoc, oNotificacion.Ndoc, oNotificacion.IDProducto, oNotificacion.Valor, oNotificacion.Mensaje, oNotificacion.ClaveValidacion, Nothing, Nothing, "1", "", "")
                End If
            End If
            ' Both checks can set an error. When IdDiario is also missing, the second message
            ' replaces the first.
            If xDocDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                lError = 1
                sError = "Error creando transaccion en el diario"
            End If
            If xDocDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                lError = 1
                sError = "Error al crear la transaccion"
            End If
            If lError = 0 Then
                ' Loading OuterXml gives the caller an independent copy of the journal response.
                xDocRespuesta.LoadXml(xDocDiario.OuterXml)
            Else
                Trace.we7Trace.GetInstance.escribir("1", "error en enviar mensaje", sError)
                xDocRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" + sError + "</DESCRIPCION></RESPUESTA>")
            End If
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir("1", "excepcion en enviar mensaje", ex.Message)
            xDocRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" + ex.Message + "</DESCRIPCION></RESPUESTA>")
        End Try
        Return xDocRespuesta
    End Function

    ''' <summary>
    ''' Joins pathBase, "/Docs/", the company id and the name, and normalizes both the base and the
    ''' result with GetFullPath. Any result outside the base is rejected, using a case-insensitive
    ''' prefix test. With base C:\app\Docs\7\, the name "..\8\a.xsl" resolves to C:\app\Docs\8\a.xsl
    ''' and throws ArgumentException. A missing pathBase setting fails at ToString.
    ''' </summary>
    Private Function rutaPlantillaEmpresa(sNombre As String) As String
        Dim sBase As String = Path.GetFullPath(ConfigurationManager.AppSettings("pathBase").ToString() + "/Docs/" + gsIdLorrinix + "/")
        Dim sRuta As String = Path.GetFullPath(sBase + sNombre)
        If Not sRuta.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Plantilla no valida: " + sNombre)
        End If
        Return sRuta
    End Function

    ''' <summary>
    ''' Picks the lookup from Motor. "M3" uses GetEmailMotorM3 with IDProducto and IDProceso, and
    ''' "M3Perfiles" uses getDatosFromPerfiles with "MAIL". Any other Motor, or an empty result,
    ''' leaves Valor unchanged.
    ''' </summary>
    Public Sub setEmail(oNotificacion As Notificacion, idUbic As String, idHub As String)
        Dim sEmail As String = ""
        Select Case oNotificacion.Motor
            Case "M3"
                sEmail = GetEmailMotorM3(oNotificacion.IDProducto, oNotificacion.IDProceso)
            Case "M3Perfiles"
                sEmail = getDatosFromPerfiles("MAIL", oNotificacion.Perfiles, idUbic, idHub)
        End Select
        If sEmail <> "" Then oNotificacion.Valor = sEmail
    End Sub

    ''' <summary>
    ''' Runs getDatosFromPerfiles for this company, contact type, profiles, location and hub. It
    ''' joins the VALOR attributes of every RESPUESTA/RESPUESTA/CONTACTO with ";", so three contacts
    ''' give "a@x;b@x;c@x". A procedure error, a result without RESPUESTA, or any exception yields
    ''' "".
    ''' </summary>
    Public Function getDatosFromPerfiles(tipoContacto As String, sPerfiles As String, idUbic As String, idHub As String) As String
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As SqlClient.SqlParameter
        Dim xDatos As New XmlDocument
        Dim sDatos As String = ""
        Dim oContactos As XmlNodeList
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)
        Trace.we7Trace.GetInstance.escribir(1, "getDatosFromPerfiles", "Entró sPerfiles: " + sPerfiles)
        Trace.we7Trace.GetInstance.escribir(2, "getDatosFromPerfiles", "tipoContacto: " + tipoContacto)
        Trace.we7Trace.GetInstance.escribir(2, "getDatosFromPerfiles", "idUbic: " + idUbic)
        Trace.we7Trace.GetInstance.escribir(2, "getDatosFromPerfiles", "idHub: " + idHub)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        Try
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "getDatosFromPerfiles"
            sqlParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            sqlParametro.Value = gsIdLorrinix

            sqlParametro = oCmdEjecutar.Parameters.Add("@TIPOCONTACTO", SqlDbType.VarChar)
            sqlParametro.Value = tipoContacto

            sqlParametro = oCmdEjecutar.Parameters.Add("@PERFILES", SqlDbType.VarChar)
            sqlParametro.Value = sPerfiles

            sqlParametro = oCmdEjecutar.Parameters.Add("@IDUBICACION", SqlDbType.VarChar)
            sqlParametro.Value = idUbic

            sqlParametro = oCmdEjecutar.Parameters.Add("@IDHUB", SqlDbType.VarChar)
            sqlParametro.Value = idHub

            xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
            ' The replacement documents in the two fallback branches are never read afterwards, so
            ' both leave sDatos as "".
            If lError <> 0 Then
                xDatos = New XmlDocument
                xDatos.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            ElseIf xDatos.SelectSingleNode("RESPUESTA") Is Nothing Then
                xDatos = New XmlDocument
                xDatos.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
            Else
                Dim i As Integer = 0
                oContactos = xDatos.SelectNodes("RESPUESTA/RESPUESTA/CONTACTO")
                While i < oContactos.Count
                    sDatos += oContactos.Item(i).Attributes("VALOR").Value
                    ' The separator is added after every value except the last, so a single
                    ' contact gives just its value.
                    If Not i = oContactos.Count - 1 Then sDatos += ";"
                    i += 1
                End While
            End If
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "getDatosFromPerfiles", "CatchError: " + ex.Message)
            sDatos = ""
        End Try
        oSql.closeConnection()
        Return sDatos
    End Function

    ''' <summary>
    ''' Renders xObject with the given stylesheet and hands the HTML to GeneracionDocs. The PDF is
    ''' named after Mensaje, under pathBase/LocalStorage, and the return value is whatever
    ''' generarPDFdesdeArchivo returns.
    ''' </summary>
    Private Function generarPDF(ByRef oNotificacion As Notificacion, pathXSL As String) As String
        Dim ofrnLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim oGeneracionDocs As New GeneracionDocs(ofrnLorrinix)
        Dim sPathBase As String = ConfigurationManager.AppSettings("pathBase").ToString()
        Dim sHtml As String = transformXMLToHtml(oNotificacion.xObject, pathXSL)
        Return oGeneracionDocs.generarPDFdesdeArchivo(sHtml, sPathBase + "/LocalStorage/" + oNotificacion.Mensaje + ".pdf")
    End Function

    ''' <summary>
    ''' Writes the PDF under pathBase/LocalStorage/M3/&lt;company id&gt;, creating the folder when
    ''' it is missing. The file is named from the current time to the second with the format
    ''' yyyyMMddhhmmss.
    ''' </summary>
    Private Function generarPDFFromHTML(oNotificacion As Notificacion, sHTML As String) As String
        Dim ofrnLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim oGeneracionDocs As New GeneracionDocs(ofrnLorrinix)
        Dim sRuta As String = ConfigurationManager.AppSettings("pathBase").ToString() + "/LocalStorage/M3/" + gsIdLorrinix
        If Not Directory.Exists(sRuta) Then Directory.CreateDirectory(sRuta)
        Return oGeneracionDocs.generarPDFdesdeArchivo(sHTML, sRuta + "/" + Now.ToString("yyyyMMddhhmmss") + ".pdf")
    End Function

    ''' <summary>
    ''' Fills xObject according to TipoData. For "STOREDIARIO", data is JSON with idDiario and
    ''' IdEncabezado, and the journal XML is loaded through getXmlDiario. For "SIMULADOR", xObject
    ''' is kept as it is. Any other type converts the data JSON to XML under the root name
    ''' "Respuesta".
    ''' </summary>
    Public Sub SetData(ByRef oNotificacion As Notificacion)
        Dim oConvertJson As New ConvertJson
        Select Case oNotificacion.TipoData
            Case "STOREDIARIO"
                Dim jData As New JObject
                jData = JObject.Parse(oNotificacion.data)
                ' A missing key makes jData(key) Nothing, so ToString throws. In
                ' enviarNotificacion this becomes an error 1 response.
                oNotificacion.xObject = getXmlDiario(jData("idDiario").ToString(), jData("IdEncabezado").ToString())
            Case "SIMULADOR"
            Case Else
                oNotificacion.xObject = oConvertJson.convertJsonToXML(oNotificacion.data, "Respuesta")
        End Select
    End Sub

    ''' <summary>
    ''' Runs SP_EXPORTARDIARIO for this company, journal id and header id, and returns the XML as
    ''' produced, with no error wrapping.
    ''' </summary>
    Public Function getXmlDiario(idDiario As String, idEncabezado As String) As XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_EXPORTARDIARIO"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@IDDIARIO", SqlDbType.VarChar)
        sqlParametro.Value = idDiario

        sqlParametro = oCmdEjecutar.Parameters.Add("@IDENCABEZADO", SqlDbType.VarChar)
        sqlParametro.Value = idEncabezado

        Dim xDatos As New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        Return xDatos
    End Function

    ''' <summary>
    ''' Runs SP_GETProcesoEA for a state, this company and a service type. Each child of the result
    ''' root is deserialized into a ProcesosEA, so no children gives an empty list. The list is
    ''' built before lError is checked. Commit or rollback happens only when the command carries a
    ''' transaction.
    ''' </summary>
    Public Function get_ProcesosxEstado(isEstado As String, TipoServicio As String) As List(Of ProcesosEA)
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)
        Dim xDatos As XmlDocument
        Dim lstProcesos As List(Of ProcesosEA)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETProcesoEA"
        sqlParametro = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar)
        sqlParametro.Value = isEstado

        sqlParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@TipoServicio", SqlDbType.VarChar)
        sqlParametro.Value = TipoServicio

        xDatos = New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        lstProcesos = New List(Of ProcesosEA)
        For Each oNodo As XmlNode In xDatos.DocumentElement.ChildNodes
            Dim oProceso As ProcesosEA
            Dim oStringReader As StringReader
            Dim oXmlReader As XmlTextReader
            Dim oSerializer As XmlSerializer
            oProceso = New ProcesosEA
            oSerializer = New XmlSerializer(oProceso.GetType())
            oStringReader = New StringReader(oNodo.OuterXml)
            oXmlReader = New XmlTextReader(oStringReader)
            oProceso = oSerializer.Deserialize(oXmlReader)
            lstProcesos.Add(oProceso)
        Next

        If lError = 0 Then
            If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Commit()
        Else
            If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Rollback()
        End If
        Try
            oSql.closeConnection()
            oSql = Nothing
        Catch ex As Exception
        End Try
        Return lstProcesos
    End Function

    ''' <summary>
    ''' Does nothing when IdProceso is empty. Archivo Nothing is sent as a single space. ErrDesc and
    ''' IdPlantilla Nothing are set to "" on the caller's object itself, and FechaF is stamped with
    ''' the current time. IdProceso is declared Int, so a non-numeric value fails when the procedure
    ''' runs.
    ''' </summary>
    Public Sub updateProceso(oProceso As ProcesosEA)
        Dim oSql As GSQL
        Dim lError As Long
        Dim sError As String
        If oProceso.IdProceso <> "" Then
            oSql = New GSQL(gsConexion)
            Dim sqlParametro As New SqlClient.SqlParameter
            Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearComando(lError, sError)

            If oCmdEjecutar Is Nothing Then
                oSql.closeConnection()
                Return
            End If

            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_UPDProcesoEA"
            sqlParametro = oCmdEjecutar.Parameters.Add("@Archivo", SqlDbType.VarChar)
            If oProceso.Archivo Is Nothing Then
                sqlParametro.Value = " "
            Else
                sqlParametro.Value = oProceso.Archivo
            End If

            sqlParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
            sqlParametro.Value = gsIdLorrinix

            sqlParametro = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar)
            sqlParametro.Value = oProceso.Estado

            sqlParametro = oCmdEjecutar.Parameters.Add("@IdProceso", SqlDbType.Int)
            sqlParametro.Value = oProceso.IdProceso

            sqlParametro = oCmdEjecutar.Parameters.Add("@TipoProceso", SqlDbType.VarChar)
            sqlParametro.Value = oProceso.TipoProceso

            sqlParametro = oCmdEjecutar.Parameters.Add("@FEchaF", SqlDbType.DateTime)
            sqlParametro.Value = DateTime.Now

            sqlParametro = oCmdEjecutar.Parameters.Add("@Avance", SqlDbType.Int)
            sqlParametro.Value = oProceso.Avance

            sqlParametro = oCmdEjecutar.Parameters.Add("@nombreArchivo", SqlDbType.VarChar)
            sqlParametro.Value = oProceso.NombreArchivoE

            sqlParametro = oCmdEjecutar.Parameters.Add("@Error", SqlDbType.VarChar)
            If oProceso.ErrDesc Is Nothing Then oProceso.ErrDesc = String.Empty
            sqlParametro.Value = oProceso.ErrDesc

            sqlParametro = oCmdEjecutar.Parameters.Add("@IdPlantilla", SqlDbType.VarChar)
            If oProceso.IdPlantilla Is Nothing Then oProceso.IdPlantilla = String.Empty
            sqlParametro.Value = oProceso.IdPlantilla

            oSql.sql_EjecutaSPQuery(oCmdEjecutar, lError, sError)
            If lError = 0 Then
                If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Commit()
            Else
                If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Rollback()
            End If
            Try
                oSql.closeConnection()
                oSql = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Transforms xDatos into HTML, writes it to folderFiles\html.html, reads it back, converts it
    ''' to ADJUNTO-yyyyMMdd.PDF in the same folder and deletes the HTML file. Every call on the same
    ''' day targets the same PDF name. Any exception returns the string "Error" instead of a path,
    ''' so callers must compare the result with it.
    ''' </summary>
    Public Function guardar_pdf_adjunto(xDatos As XmlDocument, path_xsl As String, folderFiles As String) As String
        Try
            Dim oLector As StreamReader
            Dim oEscritor As StreamWriter
            Dim oPdfConverter As New Winnovative.PdfConverter
            Dim sHtml As String
            Dim oHtml As Object
            Dim sArchivoHtml As String = folderFiles + "\html.html"
            Dim sArchivoPdf As String = folderFiles + "\ADJUNTO-" + DateTime.Now.ToString("yyyyMMdd") + ".PDF"
            If Not Directory.Exists(folderFiles) Then Directory.CreateDirectory(folderFiles)
            ' The writer below opens in append mode, so an older html.html is deleted first.
            ' Without this step, earlier content would be converted together with the new HTML.
            If File.Exists(sArchivoHtml) Then File.Delete(sArchivoHtml)
            oHtml = transformXMLToHtml(xDatos, path_xsl)
            oEscritor = My.Computer.FileSystem.OpenTextFileWriter(sArchivoHtml, True)
            oEscritor.WriteLine(oHtml)
            oEscritor.Close()
            oLector = New StreamReader(sArchivoHtml)
            sHtml = oLector.ReadToEnd()
            oPdfConverter.LicenseKey = "<WINNOVATIVE_LICENSE_KEY>"
            oPdfConverter.SavePdfFromHtmlStringToFile(sHtml, sArchivoPdf)
            oLector.Close()
            File.Delete(sArchivoHtml)
            Return sArchivoPdf
        Catch ex As Exception
            Return "Error"
        End Try
    End Function

    ''' <summary>
    ''' Runs SP_ValidarHuella for this company and a document number in its own transaction. On
    ''' success it commits, closes and returns the data. On error it rolls back, closes and returns
    ''' the 10003 document.
    ''' </summary>
    Public Function ValidarHuella(isNDoc As String) As XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim ofrnLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim xDocError As New XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearTransaccion(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ValidarHuella"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@NDoc ", SqlDbType.VarChar)
        sqlParametro.Value = isNDoc

        Dim xDatos As New XmlDocument
        xDatos = oSql.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Commit()
            If oCmdEjecutar.Connection.State = ConnectionState.Open Then oCmdEjecutar.Connection.Close()
            Return xDatos
        Else
            If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Rollback()
            If oCmdEjecutar.Connection.State = ConnectionState.Open Then oCmdEjecutar.Connection.Close()
            xDocError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
            Return xDocError
        End If
    End Function

    ''' <summary>
    ''' Stores a pattern for a person through SP_EnrolarPersona in its own transaction, sending the
    ''' pattern as Text. Success commits and returns only ERROR 0. Failure rolls back and returns
    ''' code 10004, with lError and sError joined in DESCRIPCION.
    ''' </summary>
    Public Function EnrolarPersona(isTDoc As String, isNDoc As String, isPatronHuella As String) As XmlDocument
        Dim oSql As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim ofrnLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim sqlParametro As New SqlClient.SqlParameter
        Dim sResultado As String
        Dim xDocRespuesta As New XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand = oSql.crearTransaccion(lError, sError)

        If oCmdEjecutar Is Nothing Then
            oSql.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_EnrolarPersona"
        sqlParametro = oCmdEjecutar.Parameters.Add("@IdLorrinix ", SqlDbType.VarChar)
        sqlParametro.Value = gsIdLorrinix

        sqlParametro = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar)
        sqlParametro.Value = isTDoc

        sqlParametro = oCmdEjecutar.Parameters.Add("@NDoc ", SqlDbType.VarChar)
        sqlParametro.Value = isNDoc

        sqlParametro = oCmdEjecutar.Parameters.Add("@Huella ", SqlDbType.Text)
        sqlParametro.Value = isPatronHuella

        sResultado = oSql.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sError)
        If lError = 0 Then
            xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Commit()
            If oCmdEjecutar.Connection.State = ConnectionState.Open Then oCmdEjecutar.Connection.Close()
        Else
            If oCmdEjecutar.Transaction IsNot Nothing Then oCmdEjecutar.Transaction.Rollback()
            If oCmdEjecutar.Connection.State = ConnectionState.Open Then oCmdEjecutar.Connection.Close()
            xDocRespuesta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & sError & "</DESCRIPCION></RESPUESTA>")
        End If
        Return xDocRespuesta
    End Function

End Class
