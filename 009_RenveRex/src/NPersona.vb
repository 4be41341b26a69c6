' Reads persons from the database by document type and number, and either turns the result into
' PNatural, PJuridica, Asociados or Personas objects or returns the raw XmlDocument. Most lookups
' run in two steps on one command. First a text query reads TIPOPERSONA from PERSONAS, then the
' same command is switched to the stored procedure SP_GETPersona with that value as @TIPOPERSONA.
' GSQL returns the procedure result as an XmlDocument, and the first child under its root is
' deserialized with XmlSerializer. Every call passes the constructor's identifier, and the methods
' ending in Trx run on a command the caller supplies.
Imports Fachada
Imports PrisaDex
Imports System.xml
Imports System.Data
Imports Trace


''' <summary>
''' Holds only the connection string and identifier set in the constructor, besides the field
''' goGlobales. Each method builds its own GSQL and its own command, so nothing from one lookup
''' carries over to the next.
''' </summary>
Public Class NPersona


#Region "Inicializaciones"

    Private gsIdKatios As String
    ''' <summary>
    ''' Connection string that each method passes to a new GSQL; it is neither opened nor checked at
    ''' construction.
    ''' </summary>
    Private gsConexion As String
    Private goGlobales As Globales

    ''' <summary>
    ''' Only stores the two values; no connection or query happens until a lookup method runs.
    ''' </summary>
    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub

#End Region

#Region "Consulta de Datos"

    ''' <summary>
    ''' Metodo que nos devuelve una persona natural
    ''' Requiere tener activa una transacción en la conexion: oCmdEjecutar
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   19/10/2013  Creación
    ''' </history>
    Public Function get_PersonaxIDGeneralNTrx(ByVal sTDoc As String, ByVal sNDoc As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As PNatural

        ' Works on the caller's command, so both queries use whatever connection and transaction
        ' it carries. @Detalle is sent as False. Nothing is returned when no command is given or
        ' when the procedure yields no child element.
        Dim sSQL As String
        Dim ierrnum As Long

        ' Built here only for its query helpers and for closeConnection; both queries run on
        ' oCmdEjecutar, not on a command created by this object.
        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        ' param is reassigned by every Parameters.Add below, so the instance created here is never
        ' added to the command.
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaN As PNatural

        ' A missing command ends the call with Nothing before any query is built.
        If (oCmdEjecutar Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If


        oCmdEjecutar.CommandType = CommandType.Text
        ' The caller's command may still hold parameters from earlier work. Clearing them keeps
        ' them from going out with the text query, and later with SP_GETPersona next to the five
        ' parameters added below.
        oCmdEjecutar.Parameters.Clear()
        ' Single quotes in the document values are doubled so they stay inside the SQL literal;
        ' for example, AB'1 becomes AB''1.
        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        ' sSQL is reused: it now holds the TIPOPERSONA value read for this person, and that value
        ' is later sent as @TIPOPERSONA.
        sSQL = oSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ierrnum, sIDError)
        ' An empty type is only traced. The procedure is still called, with an empty @TIPOPERSONA.
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        ' Switching the same command to the procedure keeps its connection and transaction. Only
        ' CommandText, CommandType and the now empty parameter list change.
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETPersona"
        ' Each value is sent as VarChar with no size set, so SqlClient takes the length from the
        ' value itself.
        param = oCmdEjecutar.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = oCmdEjecutar.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios
        param = oCmdEjecutar.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        ' False here, while get_PersonaxIDNTrx sends True to the same procedure.
        param = oCmdEjecutar.Parameters.Add("@Detalle", SqlDbType.Bit)
        param.Value = False

        oDocumento = New XmlDocument
        ' The document built by GSQL from the procedure result replaces the empty XmlDocument
        ' created just above.
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ierrnum, sIDError, False)

        Dim objeto As XmlNode
        Dim xmlserm As System.Xml.Serialization.XmlSerializer

        oPersonaN = New PNatural
        xmlserm = New System.Xml.Serialization.XmlSerializer(oPersonaN.GetType)

        ' XmlNodeList returns Nothing for an index past its end, so a root with no children shows
        ' up here as Nothing.
        objeto = oDocumento.DocumentElement.ChildNodes(0)
        If Not objeto Is Nothing Then
            ' The node's OuterXml is read again through a StringReader, so the serializer sees
            ' only that element and ignores any later children.
            Dim readerm As New System.IO.StringReader(objeto.OuterXml)
            Dim xmlRdrm As New System.Xml.XmlTextReader(readerm)
            oPersonaN = CType(xmlserm.Deserialize(xmlRdrm), PNatural)

            oSQL.closeConnection()
            Return oPersonaN
        Else
            oSQL.closeConnection()
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Metodo que permite obtener una persona Natural a partir de su tipo y numero de documento
    ''' </summary>
    ''' <param name="sTDoc"></param>
    ''' <param name="sNDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   10/09/2013  Creación
    ''' </history>
    Public Function get_PersonaxIDGeneralNXml(ByVal sTDoc As String, ByVal sNDoc As String) As XmlDocument

        ' Same two-step lookup as get_PersonaxIDGeneralN, but it sends @Detalle True and returns
        ' the procedure's XmlDocument without deserializing it.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaN As PNatural


        ' crearComando builds a command on this GSQL. When it returns Nothing, the method closes
        ' the connection and returns Nothing.
        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If
        ' No CommandType is set before this text query, so it runs in whatever mode crearComando
        ' gives the new command.
        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios
        param = cmdSQL.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        ' True asks the procedure for the detailed form, while get_PersonaxIDGeneralN sends False.
        param.Value = True

        oDocumento = New XmlDocument
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)
        ' The connection is closed before returning. The caller only receives the XmlDocument.
        oSQL.closeConnection()
        Return oDocumento
    End Function

    ''' <summary>
    ''' Metodo que permite obtener una persona Natural a partir de su tipo y numero de documento
    ''' </summary>
    ''' <param name="sTDoc"></param>
    ''' <param name="sNDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   10/09/2013  Creación
    ''' </history>
    Public Function get_PersonaxIDGeneralN(ByVal sTDoc As String, ByVal sNDoc As String) As PNatural

        ' When the person is not found, this method returns an empty PNatural rather than Nothing,
        ' so callers must inspect its fields. Nothing comes back only when the command cannot be
        ' created.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaN As PNatural

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        ' The value read here decides nothing in this method; it is only passed on as
        ' @TIPOPERSONA.
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios
        param = cmdSQL.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        ' @Detalle False requests the same form as get_PersonaxIDGeneralNTrx.
        param.Value = False

        oDocumento = New XmlDocument
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)


        Dim objeto As XmlNode
        Dim xmlserm As System.Xml.Serialization.XmlSerializer

        ' This blank instance gives the serializer its type, and it is also what the caller
        ' receives when no row matches.
        oPersonaN = New PNatural
        xmlserm = New System.Xml.Serialization.XmlSerializer(oPersonaN.GetType)

        objeto = oDocumento.DocumentElement.ChildNodes(0)

        ' Both a missing node and an empty OuterXml leave oPersonaN as the blank object created
        ' above.
        If objeto Is Nothing OrElse objeto.OuterXml = "" Then
            'No se encontro la persona
        Else
            Dim readerm As New System.IO.StringReader(objeto.OuterXml)
            Dim xmlRdrm As New System.Xml.XmlTextReader(readerm)
            oPersonaN = CType(xmlserm.Deserialize(xmlRdrm), PNatural)
        End If

        ' Reached on both branches, so the connection is closed whether or not a person was found.
        oSQL.closeConnection()
        Return oPersonaN
    End Function

    ''' <summary>
    '''   Permite la consulta de un asociado dado su tipo y numero de documento.
    ''' </summary>
    ''' <param name="sTDoc">Cadena de caracateres con el tipo de documento del asociado.</param>
    ''' <param name="sNDoc">Cadena de caracateres con el numero de documento del asociado.</param>
    ''' <returns>
    '''   Devuelve un objeto de la clase <see cref="Asociados"/>.
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   09/04/2013  Creación
    '''   30/07/2013  Agregar LoadWith
    ''' </history>
    Public Function empresa_get_AsociadoxID(ByVal sTDoc As String, ByVal sNDoc As String) As Persona
        ' Unlike the other typed lookups, this one runs no TIPOPERSONA query. SP_GETPersonasxID
        ' gets @TDOC and @NDOC (without the IS prefix) plus @IDKatios, and the first child of the
        ' result is read as Asociados.
        Dim ierrnum As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)
        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersonasxID"
        param = cmdSQL.Parameters.Add("@TDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@NDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        oDocumento = New XmlDocument
        ' GSQL builds the XmlDocument from the procedure result; the instance created on the line
        ' before is replaced.
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        ' When nothing matches, oXMLnode is Nothing and the method returns Nothing.
        Dim oXMLnode As XmlNode = oDocumento.DocumentElement.ChildNodes(0)
        If oXMLnode Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        ' Deserialized as Asociados and handed back through the method's Persona return type.
        Dim soCred As Asociados = New Asociados

        Dim serializer As New System.Xml.Serialization.XmlSerializer(soCred.GetType)

        Dim reader As New System.IO.StringReader(oXMLnode.OuterXml)
        Dim xmlRdr As New System.Xml.XmlTextReader(reader)
        ' The element under the root must match the XML shape that the Asociados serializer
        ' expects.
        soCred = CType(serializer.Deserialize(xmlRdr), Asociados)
        oSQL.closeConnection()

        Return soCred
    End Function

    ''' <summary>
    ''' Retorna una persona
    ''' </summary>
    ''' <history>
    '''   28/04/2014  Creacion
    '''   26/11/2014  No se retorna si no se encuentra la persona, se requiere para la creación de white nit en el legalizar razón social
    ''' </history>
    Public Function get_Persona(ByVal sTDoc As String, ByVal sNDoc As String, ByVal ibDetalle As Boolean) As Persona

        ' Chooses the subtype from the TIPOPERSONA value rather than from the XML, and passes
        ' ibDetalle straight through as @Detalle.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim Obj As Asociados
        Dim oPersona As Persona

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        ' Unlike most methods here, this value also decides below which class is deserialized.
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        ' @Detalle is added before the type parameter here. The order of Add calls does not matter
        ' for a stored procedure call, because SqlClient sends the parameters by name.
        param.Value = ibDetalle

        param = cmdSQL.Parameters.Add("@TIPOPERSONA ", SqlDbType.VarChar)
        param.Value = sSQL

        oDocumento = New XmlDocument
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        Dim objeto As XmlNode
        Dim xmlser As System.Xml.Serialization.XmlSerializer
        Dim sTipoP As String

        objeto = oDocumento.DocumentElement.ChildNodes(0)
        ' Only ToUpper is applied. For example, 'natural' becomes 'NATURAL' and matches the first
        ' branch, while an empty or any other value matches neither.
        sTipoP = sSQL.ToUpper
        If sTipoP = "NATURAL" Then
            oPersona = New PNatural
            ' The serializer is built for PNatural, so the first child must have PNatural's XML
            ' shape.
            xmlser = New System.Xml.Serialization.XmlSerializer(oPersona.GetType)
            Dim reader As New System.IO.StringReader(objeto.OuterXml)
            Dim xmlRdr As New System.Xml.XmlTextReader(reader)
            oPersona = CType(xmlser.Deserialize(xmlRdr), PNatural)
        ElseIf sTipoP = "JURIDICA" Then
            ' Same steps as the NATURAL branch, with a serializer built for PJuridica.
            oPersona = New PJuridica
            Dim xmlser2 As New System.Xml.Serialization.XmlSerializer(oPersona.GetType)
            Dim reader2 As New System.IO.StringReader(objeto.OuterXml)
            Dim xmlRdr2 As New System.Xml.XmlTextReader(reader2)
            oPersona = CType(xmlser2.Deserialize(xmlRdr2), PJuridica)
        End If


        ' When the type matched neither name, oPersona was never assigned, so Nothing is returned.
        oSQL.closeConnection()
        Return oPersona
    End Function

    Public Function get_PersonaXml(ByVal sTDoc As String, ByVal sNDoc As String, ByVal ibDetalle As Boolean) As XmlDocument

        ' Raw-XML counterpart of get_Persona. It runs the same type query and sends the same
        ' procedure arguments, with ibDetalle as @Detalle, but returns the document without
        ' choosing a subtype.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim Obj As Asociados
        Dim oPersona As Persona

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        param.Value = ibDetalle

        param = cmdSQL.Parameters.Add("@TIPOPERSONA ", SqlDbType.VarChar)
        param.Value = sSQL

        oDocumento = New XmlDocument
        ' The procedure result goes back to the caller unparsed, after the connection below is
        ' closed.
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        oSQL.closeConnection()
        Return oDocumento
    End Function


    ''' <summary>
    ''' Metodo que permite obtener una persona Juridica a partir de su tipo y numero de documento
    ''' Requiere tener activa una transacción en la conexion: oCmdEjecutar
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   19/10/2013  Creación
    '''   28/04/2014  Modifica el manejo de las personas jurídicas y lo adapta para S7
    ''' </history>
    Public Function get_PersonaxIDGeneralJTrx(ByVal sTDoc As String, ByVal sNDoc As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As PJuridica

        ' Juridical counterpart of get_PersonaxIDGeneralNTrx, run on the caller's command with
        ' @Detalle True. Nothing comes back when the command is missing or the result root has no
        ' children.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)
        Dim oDocumento As XmlDocument
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaJ As PJuridica

        If (oCmdEjecutar Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If


        oCmdEjecutar.CommandType = CommandType.Text
        ' Clears leftover parameters on the shared command, which is then reused for both the text
        ' query and the procedure.
        oCmdEjecutar.Parameters.Clear()
        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        ' The type is read within the caller's command, so any open transaction on it also covers
        ' this read.
        sSQL = oSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ierrnum, sIDError)

        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETPersona"
        param = oCmdEjecutar.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = oCmdEjecutar.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        param = oCmdEjecutar.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = oCmdEjecutar.Parameters.Add("@Detalle", SqlDbType.Bit)
        param.Value = True

        oDocumento = New XmlDocument
        ' The procedure result is read on the caller's command as well.
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ierrnum, sIDError, False)

        Dim objeto As XmlNode
        Dim xmlSer As System.Xml.Serialization.XmlSerializer


        ' When the procedure returns no child, Nothing is returned.
        objeto = oDocumento.DocumentElement.ChildNodes(0)
        If objeto Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If

        ' A new PJuridica is created only to give the serializer its type; the deserialized object
        ' replaces it.
        oPersonaJ = New PJuridica
        xmlSer = New System.Xml.Serialization.XmlSerializer(oPersonaJ.GetType)
        Dim reader As New System.IO.StringReader(objeto.OuterXml)
        Dim xmlRdr As New System.Xml.XmlTextReader(reader)
        oPersonaJ = CType(xmlSer.Deserialize(xmlRdr), PJuridica)

        oSQL.closeConnection()
        Return oPersonaJ
    End Function


    ''' <summary>
    ''' Metodo que permite obtener una persona Juridica a partir de su tipo y numero de documento
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   10/09/2013   Creación
    '''   28/04/2014   Modifica el manejo de las personas jurídicas y lo adapta para S7
    ''' </history>
    Public Function get_PersonaxIDGeneralJ(ByVal sTDoc As String, ByVal sNDoc As String) As PJuridica

        ' Returns an empty PJuridica when no row is found, and Nothing only when the command
        ' cannot be created.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaJ As PJuridica


        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If


        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        param = cmdSQL.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        ' True asks the procedure for the detailed form, as get_PersonaxIDGeneralJTrx does.
        param.Value = True

        oDocumento = New XmlDocument

        ' The serializer is built before the query runs. This blank instance is what the caller
        ' gets back when the procedure returns no child.
        oPersonaJ = New PJuridica
        Dim xmlSer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(oPersonaJ.GetType)
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)
        Dim objeto As XmlNode

        objeto = oDocumento.DocumentElement.ChildNodes(0)

        ' When nothing is found, the branch is left empty, so oPersonaJ keeps the blank object.
        If objeto Is Nothing Then
            'No se encontro la persona
        Else
            Dim reader As New System.IO.StringReader(objeto.OuterXml)
            Dim xmlRdr As New System.Xml.XmlTextReader(reader)
            oPersonaJ = CType(xmlSer.Deserialize(xmlRdr), PJuridica)

        End If

        oSQL.closeConnection()
        Return oPersonaJ
    End Function

    ''' <summary>
    '''   Permite conocer las personas relacionadas a una solicitud específica.
    ''' </summary>
    ''' <param name="sIdSolicitud">Cadena de caracteres con el identificador de la solicitud.</param>
    ''' <returns>
    '''   Permite conocer las personas relacionadas a una solicitud específica.
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   09/07/2013  Creación
    '''   30/07/2013  Modificar estructura de:
    '''                     <xslt:value-of select="/NewDataSet/Table1/TDOC "/>
    ''' </history>
    Public Function empresa_get_PersonaxSol(ByVal sIdSolicitud As String) As XmlDocument
        ' Lists the persons tied to a request. The request id is trimmed and sent as @SOL together
        ' with @IDKatios to SP_GetPersonasXSol, and the resulting XmlDocument is returned
        ' unchanged.
        Dim ierrnum As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)
        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GetPersonasXSol"

        param = cmdSQL.Parameters.Add("@SOL", SqlDbType.VarChar)
        ' Trim drops surrounding spaces, so ' 123 ' is sent as '123'.
        param.Value = sIdSolicitud.Trim
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        oDocumento = New XmlDocument
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        ' Closed before returning; the document is returned without being read.
        oSQL.closeConnection()
        Return oDocumento
    End Function

    ''' <summary>
    ''' Metodo que nos devuelve una persona natural con su detalle
    ''' Requiere tener activa una transacción en la conexion: oCmdEjecutar
    ''' </summary>
    Public Function get_PersonaxIDNTrx(ByVal sTDoc As String, ByVal sNDoc As String, ByVal oCmdEjecutar As SqlClient.SqlCommand) As PNatural

        ' Transaction variant of get_PersonaxIDN on the caller's command, with @Detalle True. The
        ' type sent to the procedure is computed below rather than passed on as read.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)
        Dim oDocumento As XmlDocument
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaN As PNatural

        If (oCmdEjecutar Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If


        oCmdEjecutar.CommandType = CommandType.Text
        ' Clears any parameters left on the caller's command before it is reused.
        oCmdEjecutar.Parameters.Clear()
        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        sSQL = oSQL.sql_SeleccionValor(sSQL, oCmdEjecutar, ierrnum, sIDError)
        ' The read type matters only in one case. An empty result together with document type '3'
        ' sends JURIDICA, and every other case sends NATURAL, including a stored JURIDICA with
        ' another document type. For example, empty with '3' gives JURIDICA, while empty with '1'
        ' gives NATURAL. The test uses = without Trim, so a value of only spaces counts as
        ' non-empty, and no trace is written here.
        If sSQL = String.Empty And sTDoc.Equals("3") Then
            sSQL = "JURIDICA"
        Else
            sSQL = "NATURAL"
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_GETPersona"
        param = oCmdEjecutar.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = oCmdEjecutar.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = oCmdEjecutar.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios
        param = oCmdEjecutar.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = oCmdEjecutar.Parameters.Add("@Detalle", SqlDbType.Bit)
        param.Value = True

        oDocumento = New XmlDocument
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, ierrnum, sIDError, False)

        Dim objeto As XmlNode
        Dim xmlser As System.Xml.Serialization.XmlSerializer

        ' When no row comes back, Nothing is returned.
        objeto = oDocumento.DocumentElement.ChildNodes(0)
        ' No row gives Nothing. The caller's command is left set to SP_GETPersona with its five
        ' parameters.
        If objeto Is Nothing Then
            Return Nothing
        End If

        ' The blank instance only supplies the serializer's type; the deserialized object replaces
        ' it.
        oPersonaN = New PNatural
        xmlser = New System.Xml.Serialization.XmlSerializer(oPersonaN.GetType)
        Dim reader As New System.IO.StringReader(objeto.OuterXml)
        Dim xmlRdr As New System.Xml.XmlTextReader(reader)
        oPersonaN = CType(xmlser.Deserialize(xmlRdr), PNatural)

        Return oPersonaN
    End Function

    ''' <summary>
    '''   Devuelve los datos de una persona: <see cref="Persona"/> es padre de <see cref="PJuridica"/>
    '''   y <see cref="PNatural"/>.
    ''' </summary>
    ''' <param name="sTDoc">Cadena de caracteres con el tipo de documento.</param>
    ''' <param name="sNDoc">Cadena de caracteres con el número de documento.</param>
    ''' <returns>
    '''   Devuelve un objeto <see cref="Persona"/> de tipo <see cref="PNatural"/>. No retorna
    '''   el asociado.
    ''' </returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   10/05/2012  Creación
    '''   08/02/2013  main.vb: ReemplazarRazonesSocialesAccion() - Se cambia el Where 
    '''               Integer por String 
    '''   21/03/2013  Asociados: Se elimina la clase Asociados y se exponen los datos del
    '''               asociado directamente en la clase Persona.
    '''   13/08/2013  Creación de un campo propio para la fecha de Constitución.
    ''' </history>
    Public Function get_PersonaxIDN(ByVal sTDoc As String, ByVal sNDoc As String) As PNatural

        ' Unlike get_PersonaxIDGeneralN, this method sends @Detalle True and returns Nothing when
        ' the first child is missing or empty.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaN As PNatural


        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If


        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        ' The value is only traced when blank and then passed on as @TIPOPERSONA; it does not
        ' change which class is built.
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios
        param = cmdSQL.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        param.Value = True


        oDocumento = New XmlDocument
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        Dim objeto As XmlNode
        Dim xmlser As System.Xml.Serialization.XmlSerializer

        objeto = oDocumento.DocumentElement.ChildNodes(0)

        ' The blank PNatural only supplies the serializer's type; it is discarded on both branches
        ' below.
        oPersonaN = New PNatural
        xmlser = New System.Xml.Serialization.XmlSerializer(oPersonaN.GetType)
        If objeto Is Nothing OrElse objeto.OuterXml = "" Then
            oPersonaN = Nothing
        Else


            Dim reader As New System.IO.StringReader(objeto.OuterXml)
            Dim xmlRdr As New System.Xml.XmlTextReader(reader)
            oPersonaN = CType(xmlser.Deserialize(xmlRdr), PNatural)
        End If


        ' Reached on both branches, so the connection is closed before either Nothing or the
        ' person is returned.
        oSQL.closeConnection()
        Return oPersonaN
    End Function

    ''' <summary>
    ''' Metodo que permite obtener una persona Juridica a partir de su tipo y numero de documento
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   10/09/2013   Creación
    '''   28/04/2014   Modifica el manejo de las personas jurídicas y lo adapta para S7
    ''' </history>
    Public Function get_PersonaxIDJ(ByVal sTDoc As String, ByVal sNDoc As String) As PJuridica


        ' The only lookup here that stops when TIPOPERSONA is blank. It traces, closes the
        ' connection and returns Nothing before calling the procedure.
        Dim sSQL As String
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        Dim oPersonaJ As PJuridica

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        ' Trim makes a value of only spaces count as missing, so ' ' also leads to the early
        ' return.
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
            oSQL.closeConnection()
            Return Nothing
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        param = cmdSQL.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        param.Value = True


        oDocumento = New XmlDocument
        ' Runs only when a type was found, and that type is sent as @TIPOPERSONA with @Detalle
        ' True.
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        Dim objeto As XmlNode

        objeto = oDocumento.DocumentElement.ChildNodes(0)

        ' The serializer is built for PJuridica whatever type was read, so the first child must
        ' have PJuridica's XML shape.
        oPersonaJ = New PJuridica
        Dim xmlser As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(oPersonaJ.GetType)
        Dim reader As New System.IO.StringReader(objeto.OuterXml)
        Dim xmlRdr As New System.Xml.XmlTextReader(reader)
        oPersonaJ = CType(xmlser.Deserialize(xmlRdr), PJuridica)

        oSQL.closeConnection()
        Return oPersonaJ
    End Function

    ''' <summary>
    ''' Retorna una persona de la tabla persona
    ''' </summary>
    ''' <history>
    '''   26/06/2013  Creacion
    ''' </history>
    Public Function get_PersonaxID(ByVal sTDoc As String, ByVal sNDoc As String) As Personas

        ' sSQL is declared as Object here, so Trim and the value given to @TIPOPERSONA are
        ' resolved at run time against whatever sql_SeleccionValor returned.
        Dim sSQL As Object
        Dim ierrnum As Long

        Dim oSQL As New GSQL(gsConexion)

        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String
        ' Filled from the same SP_GETPersona result as the other lookups, with @Detalle True, but
        ' deserialized as Personas.
        Dim oPers As Personas

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)

        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        sSQL = "SELECT TIPOPERSONA FROM PERSONAS WITH(NOLOCK) WHERE IdKatios ='" & gsIdKatios & "' AND TDOC='" & Replace(sTDoc, "'", "''") & "' AND NDOC='" & Replace(sNDoc, "'", "''") & "'"
        sSQL = oSQL.sql_SeleccionValor(sSQL, cmdSQL, ierrnum, sIDError)
        If sSQL.Trim = String.Empty Then
            We7Trace.GetInstance.escribir(TrazasBAS.enumTipoTrace.Error, "Falta tipo de persona en persona" & sNDoc, "Salio")
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersona"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios
        param = cmdSQL.Parameters.Add("@TIPOPERSONA", SqlDbType.VarChar)
        param.Value = sSQL

        param = cmdSQL.Parameters.Add("@Detalle", SqlDbType.Bit)
        param.Value = True


        oDocumento = New XmlDocument
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        Dim objeto As XmlNode

        objeto = oDocumento.DocumentElement.ChildNodes(0)

        ' Built from GetType(Personas) instead of from an instance, and created before the empty
        ' check, so it exists even on the Nothing path.
        Dim xmlser As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(Personas))
        ' When the procedure returns no child, Nothing is returned.
        If objeto Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        End If
        Dim reader As New System.IO.StringReader(objeto.OuterXml)
        Dim xmlRdr As New System.Xml.XmlTextReader(reader)
        ' The first child under the root must have the XML shape that Personas expects.
        oPers = CType(xmlser.Deserialize(xmlRdr), Personas)

        ' Closed on this path as well as on the early return above.
        oSQL.closeConnection()
        Return oPers

    End Function

    ''' <summary>
    ''' Metodo que permite obtener una persona a partir de un Control digital
    ''' </summary>
    ''' <returns>Tabla de retorno con la información de la respuesta</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 04/06/2014	Creación
    ''' </history>
    Public Function get_PersonaxCDID(ByVal sTDoc As String, ByVal sNDoc As String) As XmlDocument

        ' Calls SP_GETPersonasCDxID directly with @ISTDOC, @ISNDOC and @IDKatios and runs no
        ' TIPOPERSONA query. The XmlDocument is returned unparsed, or Nothing if the command
        ' cannot be created.
        Dim ierrnum As Long
        Dim oSQL As New GSQL(gsConexion)
        Dim oDocumento As XmlDocument
        Dim cmdSQL As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sIDError As String

        cmdSQL = oSQL.crearComando(ierrnum, sIDError)
        If (cmdSQL Is Nothing) Then
            oSQL.closeConnection()
            Return Nothing
        End If

        cmdSQL.CommandType = CommandType.StoredProcedure
        cmdSQL.CommandText = "SP_GETPersonasCDxID"
        param = cmdSQL.Parameters.Add("@ISTDOC", SqlDbType.VarChar)
        param.Value = sTDoc
        param = cmdSQL.Parameters.Add("@ISNDOC", SqlDbType.VarChar)
        param.Value = sNDoc
        param = cmdSQL.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        param.Value = gsIdKatios

        oDocumento = New XmlDocument
        ' The result is passed back exactly as GSQL builds it, so callers read the response table
        ' from the XML themselves.
        oDocumento = oSQL.sql_SeleccionRegistrosXMLExplicit(cmdSQL, ierrnum, sIDError, False)

        oSQL.closeConnection()
        Return oDocumento

    End Function

#End Region

End Class
