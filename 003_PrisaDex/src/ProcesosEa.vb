' Models a process record with its validation entries, inserts such records through a stored
' procedure, and reads process, export and control-board data as XML. The database is the one
' whose connection string conectBD.getEmpresaBDat returns. Atributos carries one validation: a
' kind in CAMPO, an element name in ID and a value in VALOR. When validations are present,
' addProcesosEa first builds Data1: generarData1 loads the template's attribute XML through
' get_ExportarProcesobyIdPlantilla and turns each validation into an element, and then
' InsertProceso stores the record and returns its new id. The query methods open a GSQL on the
' connection string resolved by the id-taking constructor, so an instance built with the
' parameterless constructor carries no connection string.
Imports System.Data.SqlClient
Imports WE8Persistencia
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Each instance serializes as a row element with four attributes. generarData1 reads CAMPO to
''' decide formatting, uses ID as the name of the element it adds to Data1, and uses VALOR as that
''' element's text.
''' </summary>
<Serializable()>
<DataContract>
<XmlRoot("row")> _
Public Class Atributos
    Private gsCampo As String
    Private gsId As String
    Private gsNombre As String
    Private gsValor As String

    <DataMember>
    <XmlAttribute("CAMPO")> _
    Public Property CAMPO() As String
        Get
            Return gsCampo
        End Get
        Set(value As String)
            gsCampo = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("ID")> _
    Public Property ID() As String
        Get
            Return gsId
        End Get
        Set(value As String)
            gsId = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("NOMBRE")> _
    Public Property NOMBRE() As String
        Get
            Return gsNombre
        End Get
        Set(value As String)
            gsNombre = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("VALOR")> _
    Public Property VALOR() As String
        Get
            Return gsValor
        End Get
        Set(value As String)
            gsValor = value
        End Set
    End Property
End Class

''' <summary>
''' The connection fields are private and have no DataMember attribute, so neither XmlSerializer nor
''' the DataContract serializer writes them. A deserialized instance therefore has no connection
''' string.
''' </summary>
<Serializable()>
<DataContract>
<XmlRoot("row")> _
Public Class ProcesosEA
    Private gsIDLorrinix As String
    Private goConectBD As conectBD
    Private gsConexion As String
    Private gsIdProceso As String
    Private gsData1 As String
    Private gsIdPlantilla As String
    Private gsTDoc As String
    Private gsNDoc As String
    Private gsEstado As String
    Private gsArchivo As String
    Private gsTipoArchivo As Integer
    Private gsTipoProceso As String
    Private gdFechaF As DateTime
    Private gdFechaI As DateTime
    Private gdAvance As Integer
    Private gsNombreArchivoEntrada As String
    Private gsTipoServicio As String
    Private gsErrorDescripcion As String
    Private goValidaciones As List(Of Atributos)
    Public Sub New(sIdkatios As String)
        gsIDLorrinix = sIdkatios
        goConectBD = New conectBD(gsIDLorrinix)
        gsConexion = goConectBD.getEmpresaBDat()
        ' Starts with an empty id and an empty list, so VALIDACIONES.Count can be read on a new
        ' instance without a Nothing check.
        IdProceso = ""
        VALIDACIONES = New List(Of Atributos)
    End Sub

    ''' <summary>
    ''' Leaves the id, conectBD and connection string unset. The parameterless form is what
    ''' XmlSerializer requires to create instances.
    ''' </summary>
    Public Sub New()
        IdProceso = ""
        VALIDACIONES = New List(Of Atributos)
    End Sub

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. it's
    ''' becomes it''s. Nothing is returned as Nothing, which string concatenation treats as empty,
    ''' so a missing value filters on ''.
    ''' </summary>
    Private Shared Function EscaparSQL(sValor As String) As String
        If sValor Is Nothing Then Return sValor
        Return sValor.Replace("'", "''")
    End Function

    <DataMember>
    <XmlAttribute("TipoServicio")> _
    Public Property TipoServicio() As String
        Get
            Return gsTipoServicio
        End Get
        Set(value As String)
            gsTipoServicio = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("ErrDesc")> _
    Public Property ErrDesc() As String
        Get
            Return gsErrorDescripcion
        End Get
        Set(value As String)
            gsErrorDescripcion = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("NombreArchivoE")>
    Public Property NombreArchivoE() As String
        Get
            Return gsNombreArchivoEntrada
        End Get
        Set(value As String)
            gsNombreArchivoEntrada = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("Avance")>
    Public Property Avance() As Integer
        Get
            Return gdAvance
        End Get
        Set(value As Integer)
            gdAvance = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("FechaFinal")>
    Public Property FechaFinal() As DateTime
        Get
            Return gdFechaF
        End Get
        Set(value As DateTime)
            gdFechaF = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("FechaInicio")>
    Public Property FechaInicio() As DateTime
        Get
            Return gdFechaI
        End Get
        Set(value As DateTime)
            gdFechaI = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("TipoProceso")>
    Public Property TipoProceso() As String
        Get
            Return gsTipoProceso
        End Get
        Set(value As String)
            gsTipoProceso = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("TipoArchivo")>
    Public Property TipoArchivo() As Integer
        Get
            Return gsTipoArchivo
        End Get
        Set(value As Integer)
            gsTipoArchivo = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("Archivo")>
    Public Property Archivo() As String
        Get
            Return gsArchivo
        End Get
        Set(value As String)
            gsArchivo = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("IdLorrinix")> _
    Public Property IdLorrinix() As String
        Get
            Return gsIDLorrinix
        End Get
        Set(value As String)
            gsIDLorrinix = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("IdProceso")> _
    Public Property IdProceso() As String
        Get
            Return gsIdProceso
        End Get
        Set(value As String)
            gsIdProceso = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("Data1")> _
    Public Property Data1() As String
        Get
            Return gsData1
        End Get
        Set(value As String)
            gsData1 = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("IdPlantilla")>
    Public Property IdPlantilla() As String
        Get
            Return gsIdPlantilla
        End Get
        Set(value As String)
            gsIdPlantilla = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("TDoc")>
    Public Property TDoc() As String
        Get
            Return gsTDoc
        End Get
        Set(value As String)
            gsTDoc = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("NDoc")>
    Public Property NDoc() As String
        Get
            Return gsNDoc
        End Get
        Set(value As String)
            gsNDoc = value
        End Set
    End Property
    <DataMember>
    <XmlAttribute("Estado")>
    Public Property Estado() As String
        Get
            Return gsEstado
        End Get
        Set(value As String)
            gsEstado = value
        End Set
    End Property
    ''' <summary>
    ''' XmlElement on a list writes each Atributos as a sibling VALIDACIONES element, with no
    ''' wrapping element around them.
    ''' </summary>
    <DataMember>
    <XmlElement("VALIDACIONES")> _
    Public Property VALIDACIONES() As List(Of Atributos)
        Get
            Return goValidaciones
        End Get
        Set(value As List(Of Atributos))
            goValidaciones = value
        End Set
    End Property

    ''' <summary>
    ''' Data1 is rebuilt only when validations exist; otherwise the caller's Data1 is stored as
    ''' given. IdProceso is replaced by whatever InsertProceso returns, which is Nothing when no
    ''' command could be created or the insert failed.
    ''' </summary>
    Public Function addProcesosEa(oProceso As ProcesosEA) As ProcesosEA
        'Generamos el Data1
        If oProceso.VALIDACIONES IsNot Nothing AndAlso oProceso.VALIDACIONES.Count > 0 Then
            ' OuterXml stores the whole document text, root included. Any exception from
            ' generarData1, such as a missing template, an unparsable date or an invalid element
            ' name, propagates to the caller before any insert happens.
            oProceso.Data1 = generarData1(oProceso).OuterXml
        End If
        'Guardamos el proceso y obtenemos su nuevo ID
        oProceso.IdProceso = InsertProceso(oProceso)
        ' The object passed in is the one returned, so callers see Data1, IdProceso and possibly
        ' ErrDesc changed on it.
        Return oProceso
    End Function

    Private Function generarData1(oProceso As ProcesosEA) As XmlDocument
        Dim xmlData1 As XmlDocument = New XmlDocument
        Dim xmlAtirbutos As XmlDocument = New XmlDocument
        Dim xmlTempAtr As XmlDocument = New XmlDocument
        ' The lookup uses only the template code and this instance's id. When several export rows
        ' share that code, only the first expT node is read below.
        xmlAtirbutos = Me.get_ExportarProcesobyIdPlantilla(oProceso.IdPlantilla)
        ' XMLATRIBUTO holds an XML document stored as text, so it is parsed a second time here. If
        ' the lookup returned an error document or no rows, SelectSingleNode yields Nothing and
        ' reading InnerText throws a NullReferenceException. A NULL column arrives as the SQL
        ' default <RESPUESTA/>, which parses but has no VALIDACIONES attributes.
        xmlTempAtr.LoadXml(xmlAtirbutos.SelectSingleNode("RESPUESTA/expT/@XMLATRIBUTO").InnerText)
        ' ENCABEZADO names the root of Data1 and is pasted into markup, so it must be a valid XML
        ' name. For example, ENCABEZADO set to PAGO gives <PAGO/>, while an absent or empty one
        ' gives <DATOS/>.
        If xmlTempAtr.SelectSingleNode("VALIDACIONES/@ENCABEZADO") IsNot Nothing AndAlso xmlTempAtr.SelectSingleNode("VALIDACIONES/@ENCABEZADO").InnerText <> String.Empty Then
            xmlData1.LoadXml("<" & xmlTempAtr.SelectSingleNode("VALIDACIONES/@ENCABEZADO").InnerText & "/>")
        Else
            xmlData1.LoadXml("<DATOS/>")
        End If

        ' A non-empty template ID is written first as a TIPO element, so it precedes every
        ' validation element in document order.
        If xmlTempAtr.SelectSingleNode("VALIDACIONES/@ID") IsNot Nothing AndAlso xmlTempAtr.SelectSingleNode("VALIDACIONES/@ID").InnerText <> String.Empty Then
            createNodo(xmlData1, "TIPO", xmlTempAtr.SelectSingleNode("VALIDACIONES/@ID").InnerText)
        End If

        ' Validations are appended in list order. Duplicate IDs produce repeated sibling elements;
        ' none overwrites another.
        For Each validacion As Atributos In oProceso.VALIDACIONES
            Select Case validacion.CAMPO
                Case "DATE"
                    ' CDate parses VALOR with the current culture, and the result is written back
                    ' into the caller's Atributos, which afterwards holds the year-month-day text.
                    ' A value CDate cannot parse throws InvalidCastException. Only the DATE kind
                    ' is reformatted; every other CAMPO is copied as is.
                    validacion.VALOR = Format(CDate(validacion.VALOR), "yyyy-MM-dd")
            End Select
            ' CreateElement throws XmlException when ID is not a valid XML name.
            createNodo(xmlData1, validacion.ID, validacion.VALOR)
        Next
        Return xmlData1

    End Function

    ''' <summary>
    ''' Appends to the document element, so the document must already have a root. generarData1
    ''' loads either the ENCABEZADO root or &lt;DATOS/&gt; before any call.
    ''' </summary>
    Private Sub createNodo(ByRef xmlDocumento As XmlDocument, nombre As String, valor As String)
        Dim root As XmlNode = xmlDocumento.DocumentElement
        Dim Nodo As XmlElement = xmlDocumento.CreateElement(nombre)
        Nodo.InnerText = valor
        root.AppendChild(Nodo)
    End Sub

    ''' <summary>
    ''' The company id and connection come from this instance, not from oProceso.IdLorrinix.
    ''' TipoProceso, NombreArchivo, TipoServicio and Archivo are sent as "" when Nothing; Data1,
    ''' TDoc, NDoc, Estado and IdPlantilla are sent unchanged. FechaFinal is not sent.
    ''' </summary>
    Public Function InsertProceso(oProceso As ProcesosEA) As String
        ' A new GSQL is built per call from the instance connection string, and each shown return
        ' path closes it first.
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim nError As Long
        Dim sError As String = String.Empty
        Dim oPrmtrIns As SqlParameter = New SqlParameter
        Dim oCmdProceso As SqlCommand = oGSQL.crearComando(nError, sError)
        ' Returns Nothing without setting ErrDesc; the sError filled by crearComando is discarded.
        If oCmdProceso Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If
        oCmdProceso.CommandType = CommandType.StoredProcedure
        ' For a stored procedure, SqlClient binds parameters by name, so their order here does not
        ' matter, but each name must match a parameter of SP_ADDProceso.
        oCmdProceso.CommandText = "SP_ADDProceso"
        oPrmtrIns = oCmdProceso.Parameters.Add("@Data1", SqlDbType.VarChar)
        oPrmtrIns.Value = oProceso.Data1
        oPrmtrIns = oCmdProceso.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        oPrmtrIns.Value = gsIDLorrinix
        oPrmtrIns = oCmdProceso.Parameters.Add("@IdPlantilla", SqlDbType.VarChar)
        oPrmtrIns.Value = oProceso.IdPlantilla
        oPrmtrIns = oCmdProceso.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oPrmtrIns.Value = oProceso.TDoc
        oPrmtrIns = oCmdProceso.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oPrmtrIns.Value = oProceso.NDoc
        oPrmtrIns = oCmdProceso.Parameters.Add("@Estado", SqlDbType.VarChar)
        oPrmtrIns.Value = oProceso.Estado
        oPrmtrIns = oCmdProceso.Parameters.Add("@TipoArchivo", SqlDbType.Int)
        ' TipoArchivo and Avance are Integer, so when never set they are sent as 0.
        oPrmtrIns.Value = oProceso.TipoArchivo
        oPrmtrIns = oCmdProceso.Parameters.Add("@TipoProceso", SqlDbType.VarChar)
        If oProceso.TipoProceso Is Nothing Then
            oPrmtrIns.Value = ""
        Else
            oPrmtrIns.Value = oProceso.TipoProceso
        End If
        oPrmtrIns = oCmdProceso.Parameters.Add("@FechaI", SqlDbType.DateTime)
        ' The start time is taken from the clock at insert time; the FechaInicio property is not
        ' sent.
        oPrmtrIns.Value = DateTime.Now
        oPrmtrIns = oCmdProceso.Parameters.Add("@NombreArchivo", SqlDbType.VarChar)
        If oProceso.NombreArchivoE Is Nothing Then
            oPrmtrIns.Value = ""
        Else
            oPrmtrIns.Value = oProceso.NombreArchivoE
        End If
        oPrmtrIns = oCmdProceso.Parameters.Add("@TipoServicio", SqlDbType.VarChar)
        If oProceso.TipoServicio IsNot Nothing Then
            oPrmtrIns.Value = oProceso.TipoServicio
        Else
            oPrmtrIns.Value = ""
        End If
        oPrmtrIns = oCmdProceso.Parameters.Add("@Archivo", SqlDbType.VarChar)
        If oProceso.Archivo Is Nothing Then
            oPrmtrIns.Value = ""
        Else
            oPrmtrIns.Value = oProceso.Archivo
        End If
        oPrmtrIns = oCmdProceso.Parameters.Add("@Avance", SqlDbType.Int)
        oPrmtrIns.Value = oProceso.Avance
        ' The scalar the procedure returns becomes the new process id.
        Dim IdNewProceso As String = oGSQL.sql_valorSPQuery(oCmdProceso, nError, sError)
        oGSQL.closeConnection()
        ' The connection is already closed at this point, so only the error text is recorded on
        ' the passed object before Nothing is returned.
        If nError <> 0 Then
            oProceso.ErrDesc = sError
            Return Nothing
        End If
        Return IdNewProceso
    End Function

    ''' <summary>
    ''' The caller may pass its own command and GSQL to run inside an outer transaction. The method
    ''' commits or closes only what it created, as tracked by bTransaccion and bCerrarConexion.
    ''' </summary>
    Public Function tableroControl_ProcesosEA(sFechaIni As String, sFechaFin As String, sNdoc As String, Optional ByVal oCmdEjecutar As SqlCommand = Nothing, Optional ByVal oSQL As GSQL = Nothing) As XmlDocument
        Dim nError As Long
        Dim sTablaError As String = String.Empty
        Dim bTransaccion As Boolean = False
        Dim bCerrarConexion As Boolean = False
        Trace.we7Trace.GetInstance.escribir(0, "tableroControl_ProcesosEA", "Entró")
        Dim xmlTablaControl As New Xml.XmlDocument
        Dim oparam As SqlParameter = New SqlParameter
        Try
            If oSQL Is Nothing Then
                'Sin conexion a la BD se crea una.
                oSQL = New GSQL(gsConexion)
                bCerrarConexion = True
            End If
            If oCmdEjecutar Is Nothing Then
                'Se procede a realizar una transaccion
                oCmdEjecutar = oSQL.crearTransaccion(0, "")
                bTransaccion = True
            End If
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            ' Clearing the parameters lets a reused caller command be repointed without keeping
            ' parameters from an earlier call.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = "SP_GETProcesosEATblControl"
            oparam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
            oparam.Value = gsIDLorrinix
            oparam = oCmdEjecutar.Parameters.Add("@fechaIni", SqlDbType.VarChar)
            oparam.Value = sFechaIni
            oparam = oCmdEjecutar.Parameters.Add("@fechaFin", SqlDbType.VarChar)
            oparam.Value = sFechaFin
            ' @ndoc is omitted entirely when sNdoc is Nothing, so the procedure's own handling of
            ' a missing @ndoc applies.
            If Not sNdoc Is Nothing Then
                oparam = oCmdEjecutar.Parameters.Add("@ndoc", SqlDbType.VarChar)
                oparam.Value = sNdoc
            End If
            xmlTablaControl = oSQL.sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar, nError, sTablaError, False, False)
            Trace.we7Trace.GetInstance.escribir(3, "tableroControl_ProcesosEA", "Se ejecuta stored " & oCmdEjecutar.CommandText)
            ' A nonzero nError is treated as failure, with sTablaError as the message.
            If nError <> 0 Then
                Throw New Exception(sTablaError)
            End If
        Catch err As Exception
            ' On failure the result becomes a RESPUESTA document whose ERROR element holds the
            ' exception message. Any transaction this method opened is rolled back here.
            xmlTablaControl.LoadXml("<RESPUESTA><ERROR>" & err.Message & "</ERROR></RESPUESTA>")
            Trace.we7Trace.GetInstance.escribir(0, "tableroControl_ProcesosEA", "Error: " & err.Message)
            If bTransaccion Then
                If Not oCmdEjecutar Is Nothing Then
                    oCmdEjecutar.Transaction.Rollback()
                End If
            End If
            If bCerrarConexion Then
                oSQL.closeConnection()
            End If
        End Try
        ' Reached after both success and failure. A commit is attempted only when this method
        ' created the transaction and the command still reports one.
        If bTransaccion Then
            If Not oCmdEjecutar Is Nothing AndAlso Not oCmdEjecutar.Transaction Is Nothing Then
                oCmdEjecutar.Transaction.Commit()
            End If
        End If
        If bCerrarConexion Then
            oSQL.closeConnection()
        End If
        Return xmlTablaControl
    End Function

    ''' <summary>
    ''' This overload builds the procedure call as text with eight positional arguments, so their
    ''' order must match the parameter order of SP_GETProcesosEATblControl.
    ''' </summary>
    Public Function tableroControl_ProcesosEA(sFechaIni As String, sFechaFin As String, estado As String, tipoProceso As String,
                                             tipoServicio As String, usuario As String, busqueda As String) As XmlDocument
        Dim oGSQL As GSQL = New GSQL(gsConexion)
        Dim nError As Long
        Dim sError As String = String.Empty
        Dim oXMLDoc As New Xml.XmlDocument
        ' Each argument is quoted after EscaparSQL, and a Nothing argument is sent as '' rather
        ' than NULL. For example, estado A'B is sent as 'A''B'.
        Dim SQLStr As String = "SP_GETProcesosEATblControl '" & EscaparSQL(gsIDLorrinix) & "','" & EscaparSQL(sFechaIni) & "','" & EscaparSQL(sFechaFin) & "','" & EscaparSQL(estado) & "','" & EscaparSQL(tipoProceso) & "','" & EscaparSQL(tipoServicio) & "','" & EscaparSQL(usuario) & "','" & EscaparSQL(busqueda) & "'"
        oXMLDoc = oGSQL.sql_SeleccionRegistrosXMLExplicit(SQLStr, nError, sError)
        If nError = 0 Then
            Return oXMLDoc
        Else
            ' nError and sError are joined with no separator, so error 50000 with the text x
            ' yields 50000x in DESCRIPCION.
            oXMLDoc.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & nError & sError & "</DESCRIPCION></RESPUESTA>")
            Return oXMLDoc
        End If
    End Function

    ''' <summary>
    ''' Returns the procesosea rows for this instance's id and the given process id. FOR XML AUTO
    ''' emits each row as a procesosea element with its columns as attributes. WITH(NOLOCK) reads
    ''' without shared locks, so uncommitted rows can appear.
    ''' </summary>
    Public Function getProcesosEAbyId(ByVal sIdProceso As String) As XmlDocument
        Dim oXMLDoc As Xml.XmlDocument = New Xml.XmlDocument
        Try
            Dim oGSQL As GSQL = New GSQL(gsConexion)
            Dim nError As Long
            Dim sError As String = ""
            Dim SQLStr As String = " select * from procesosea WITH(NOLOCK) where idkatios='" & EscaparSQL(gsIDLorrinix) & "' and idproceso='" & EscaparSQL(sIdProceso) & "' for xml auto,type"
            oXMLDoc = oGSQL.sql_SeleccionRegistrosXML(SQLStr, nError, sError)
            If nError = 0 Then
                Return oXMLDoc
            Else
                ' A database error and a thrown exception both give ERROR -1. They differ only in
                ' whether DESCRIPCION holds sError or the exception message.
                oXMLDoc.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
                Return oXMLDoc
            End If

        Catch ex As Exception
            oXMLDoc.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return oXMLDoc
        End Try
    End Function

    ''' <summary>
    ''' The join with SECProcesosExpXPerfil keeps only exports linked to the profile sNomPerfil, and
    ''' the join with Plantilla drops exports whose template code has no Plantilla row. The result
    ''' adds STOREDNAME and IDREP from Plantilla to the export columns.
    ''' </summary>
    Public Function get_ExportarProceso(ByVal sIdProceso As String, sNomPerfil As String) As XmlDocument
        Dim oXMLDoc As Xml.XmlDocument = New Xml.XmlDocument
        Try
            Dim oGSQL As GSQL = New GSQL(gsConexion)
            Dim nError As Long
            Dim sError As String = ""
            Dim SQLStr As String = " SELECT ISNULL(expT.IDKATIOS, '') AS IDKATIOS, ISNULL(expT.IDProceso, '') AS IDProceso,ISNULL(expT.NOMBREREPORTE, '') AS NOMBREREPORTE  "
            ' ISNULL turns NULL columns into empty strings, and it turns a NULL xmlAtributos into
            ' the text <RESPUESTA/>, so parsing XMLATRIBUTO still yields a document.
            SQLStr &= " ,ISNULL(expT.CODPLANTILLA, '') AS CODPLANTILLA, ISNULL(expT.xmlAtributos, '<RESPUESTA/>') AS XMLATRIBUTO, ISNULL(P.StoredName, '') AS STOREDNAME " &
                ", ISNULL(P.Destino, '') AS IDREP FROM ExportarProceso expT WITH(NOLOCK) INNER JOIN SECProcesosExpXPerfil spep WITH(NOLOCK) ON expT.IdLorrinix = spep.IdLorrinix " &
                "AND expT.IdProceso = spep.IdProceso AND spep.NomPerfil = '" & EscaparSQL(sNomPerfil) & "' AND expT.ID = spep.IdExportar INNER JOIN Plantilla P " &
                "WITH(NOLOCK) ON p.CodPlantilla= expT.CodPlantilla " &
                "WHERE expT.IDKATIOS ='" & EscaparSQL(gsIDLorrinix) & "' AND expT.IDProceso ='" & EscaparSQL(sIdProceso) & "' FOR xml auto, type"

            oXMLDoc = oGSQL.sql_SeleccionRegistrosXML(SQLStr, nError, sError)
            If nError = 0 Then
                Return oXMLDoc
            Else
                oXMLDoc.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
                Return oXMLDoc
            End If

        Catch ex As Exception
            oXMLDoc.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return oXMLDoc
        End Try
    End Function
    ''' <summary>
    ''' Returns the same export columns as get_ExportarProceso, filtered by template code with no
    ''' profile or Plantilla join. generarData1 reads the first row's XMLATRIBUTO from this result.
    ''' </summary>
    Public Function get_ExportarProcesobyIdPlantilla(ByVal sCodPlantilla As String) As XmlDocument
        Dim oXMLDoc As Xml.XmlDocument = New Xml.XmlDocument
        Try
            Dim oGSQL As GSQL = New GSQL(gsConexion)
            Dim nError As Long
            Dim sError As String = ""
            Dim SQLStr As String = " SELECT ISNULL(expT.IDKATIOS, '') AS IDKATIOS, ISNULL(expT.IDProceso, '') AS IDProceso,ISNULL(expT.NOMBREREPORTE, '') AS NOMBREREPORTE  "
            SQLStr &= " ,ISNULL(expT.CODPLANTILLA, '') AS CODPLANTILLA, ISNULL(expT.xmlAtributos, '<RESPUESTA/>') AS XMLATRIBUTO FROM ExportarProceso expT WITH(NOLOCK) " &
                "WHERE expT.IDKATIOS ='" & EscaparSQL(gsIDLorrinix) & "' AND expT.CODPLANTILLA ='" & EscaparSQL(sCodPlantilla) & "' FOR xml auto, type"
            oXMLDoc = oGSQL.sql_SeleccionRegistrosXML(SQLStr, nError, sError)
            If nError = 0 Then
                Return oXMLDoc
            Else
                oXMLDoc.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
                Return oXMLDoc
            End If
        Catch ex As Exception
            oXMLDoc.LoadXml("<RESPUESTA><ERROR>-1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return oXMLDoc
        End Try
    End Function

    ' IdKatios is the same id under the company's other name.
    <System.Xml.Serialization.XmlIgnore()> Public Property IdKatios As String
        Get
            Return IdLorrinix
        End Get
        Set(value As String)
            IdLorrinix = value
        End Set
    End Property
End Class
