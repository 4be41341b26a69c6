' Data access for Katios company records and their ProcesosEA process rows, built on GSQL. Methods
' use one of three connections: the SQLSTR app setting for the shared Katios catalog, the
' connection string passed to the constructor, or a per-company string that getEmpresaBDat builds
' from the SQLSTRK template. Ad hoc SQL is built by concatenation with single quotes doubled,
' while stored-procedure calls bind SqlParameters to a command from crearComando. Results come
' back either as XmlDocuments or as ProcesosEA objects deserialized from each child of the
' returned root. The IdKatios given to the constructor scopes the process queries and inserts.
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Xml
Imports PrisaDex


Public Class NExportarA
    ''' <summary>
    ''' Company key sent to the stored procedures and WHERE clauses as IdKatios, and used by
    ''' getEmpresaBDat to find the company database.
    ''' </summary>
    Dim gsIdKatios As String
    ''' <summary>
    ''' Connection string from the constructor, used by the stored-procedure methods. The catalog
    ''' queries read SQLSTR instead, and InsertProceso, validarProceso and getProcesoEA connect
    ''' through getEmpresaBDat.
    ''' </summary>
    Dim gsConexion As String
    Dim goGlobales As Globales

    Public Sub New(ByVal isConexion As String, ByVal isIdKatios As String)
        gsConexion = isConexion
        gsIdKatios = isIdKatios
    End Sub


    ''' <summary>
    ''' Returns all Katios rows as XML, reading the catalog through the SQLSTR app setting rather
    ''' than gsConexion. FOR XML AUTO yields one Katios element per row, with the four trimmed
    ''' columns as attributes.
    ''' </summary>
    Public Function getEmpresasKatios() As XmlDocument
        Dim piError As Long
        Dim loGSQL As GSQL
        Dim lsSQLStr As String
        Dim roXML As XmlDocument
        Dim lsFiltro As String
        Dim lsConexion As String = ConfigurationManager.AppSettings("SQLSTR").ToString
        loGSQL = New GSQL(lsConexion)

        lsFiltro = ""

        roXML = New XmlDocument

        lsSQLStr = "SELECT LTRIM(RTRIM(IdKatios)) AS IdKatios, LTRIM(RTRIM(BaseDatos)) AS BaseDatos, LTRIM(RTRIM(Empresa)) AS Empresa, LTRIM(RTRIM(IUEmpresa)) AS IUEmpresa from Katios with(nolock) FOR XML AUTO "
        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lsSQLStr, piError, lsFiltro)
        ' Any failure while closing is swallowed, so the XML already fetched is still returned.
        Try
            loGSQL.closeConnection()
            loGSQL = Nothing
        Catch ex As Exception

        End Try
        Return roXML
    End Function


    ''' <summary>
    ''' Clones the Katios row of isIdKatiosOrigen under the new key isKatiosDestino, copying every
    ''' configuration column but replacing Empresa, BaseDatos and IUEmpresa with values from
    ''' isParametros. It answers with a RESPUESTA document whose ERROR is 0 on success and 10 on
    ''' failure.
    ''' </summary>
    Public Function migrarCrearKatiosBDOrigen(ByVal isIdKatiosOrigen As String, ByVal isKatiosDestino As String, isParametros As String) As XmlDocument
        Dim piError As Long
        Dim lbEjecutoExitosamente As Boolean

        Dim loGSQL As GSQL
        Dim lsSQLStr As String
        Dim roXML, roParams As XmlDocument
        Dim lsFiltro As String
        Dim lsConexion As String = ConfigurationManager.AppSettings("SQLSTR").ToString
        loGSQL = New GSQL(lsConexion)

        Dim lsNombreEmp As String
        Dim lsNitEmp As String
        Dim lsBDestino As String

        lsFiltro = ""
        roXML = New XmlDocument
        roParams = New XmlDocument

        'cargar los parametros
        roParams.LoadXml(isParametros)
        ' Name and NIT default to the destination key when isParametros has no matching PARAMETRO.
        ' isParametros must be well-formed XML or LoadXml throws, and PARAMETRO elements are
        ' matched by their ID attribute at any depth.
        lsNombreEmp = isKatiosDestino

        If Not roParams.SelectSingleNode("//PARAMETRO [@ID='NOMEMP']") Is Nothing Then
            lsNombreEmp = roParams.SelectSingleNode("//PARAMETRO [@ID='NOMEMP']").InnerText
        End If

        lsNitEmp = isKatiosDestino
        If Not roParams.SelectSingleNode("//PARAMETRO [@ID='NITEMP']") Is Nothing Then
            lsNitEmp = roParams.SelectSingleNode("//PARAMETRO [@ID='NITEMP']").InnerText
        End If

        ' The database name falls back only to an empty string. Example: parameters holding just
        ' <PARAMETRO ID="NOMEMP">Norte</PARAMETRO> store Empresa 'Norte', IUEmpresa equal to
        ' isKatiosDestino and an empty BaseDatos.
        lsBDestino = String.Empty
        If Not roParams.SelectSingleNode("//PARAMETRO [@ID='BDTEMP']") Is Nothing Then
            lsBDestino = roParams.SelectSingleNode("//PARAMETRO [@ID='BDTEMP']").InnerText
        End If

        ' INSERT ... SELECT copies the source row in one statement, and each interpolated value
        ' has its single quotes doubled so it stays inside its SQL literal. If no row has
        ' isIdKatiosOrigen, the SELECT yields nothing and no row is inserted.
        lsSQLStr = "INSERT INTO Katios (IdKatios,Empresa,BaseDatos,IUEmpresa,CtaPCurso,CtaCRCurso,CtaERecibidos,IncluirCtasCerradas,Aproximacion,CtaEPagados,Recibir,Tipo,Ctivo,IURepresentante,IUAdministrativo,IdTrxPCuota,FLiqParcial,SuperUsuario,DiasAtras,XMLCarpetas,XMLPreguntas,XMLControlTiempo,ModeloVenta,TDocIUEmpresa,ContratoXTercero,Aportes,Menu) "
        lsSQLStr = lsSQLStr + "SELECT '" + Replace(isKatiosDestino, "'", "''") + "','" + Replace(lsNombreEmp, "'", "''") + "','" + Replace(lsBDestino, "'", "''") + "','" + Replace(lsNitEmp, "'", "''") + "',CtaPCurso,CtaCRCurso,CtaERecibidos,IncluirCtasCerradas,Aproximacion,CtaEPagados,Recibir,Tipo,Ctivo,IURepresentante,IUAdministrativo,IdTrxPCuota,FLiqParcial,SuperUsuario,DiasAtras,XMLCarpetas,XMLPreguntas,XMLControlTiempo,ModeloVenta,TDocIUEmpresa,ContratoXTercero,Aportes,Menu "
        lsSQLStr = lsSQLStr + "FROM Katios WHERE IdKatios = '" & Replace(isIdKatiosOrigen, "'", "''") & "' "

        lbEjecutoExitosamente = loGSQL.SQL_EjecutaSentencia(lsSQLStr, piError, lsFiltro)

        ' Only the Boolean from SQL_EjecutaSentencia picks the response code; the piError value is
        ' not passed back.
        If lbEjecutoExitosamente Then
            roXML.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Ejecucion exitosa</DESCRIPCION></RESPUESTA>")
        Else
            roXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return roXML

    End Function

    ''' <summary>
    ''' Returns the Cant attribute as text: "1" when sysdatabases lists a database of that name and
    ''' "0" otherwise, since database names are unique per server. The alias BD makes FOR XML AUTO
    ''' name the element BD, which is what the XPath looks for.
    ''' </summary>
    Public Function existeBD(ByVal isBDName As String) As String

        Dim piError As Long
        Dim loGSQL As GSQL
        Dim lsSQLStr As String
        Dim roXML As XmlDocument
        Dim lsFiltro As String
        Dim lsConexion As String = ConfigurationManager.AppSettings("SQLSTR").ToString
        loGSQL = New GSQL(lsConexion)

        lsFiltro = ""
        roXML = New XmlDocument
        lsSQLStr = "SELECT COUNT(1) AS Cant FROM master.dbo.sysdatabases BD WHERE name = '" & Replace(isBDName, "'", "''") & "' FOR XML AUTO "

        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lsSQLStr, piError, lsFiltro)

        Return roXML.SelectSingleNode("//BD").Attributes.GetNamedItem("Cant").Value

    End Function

    ''' <summary>
    ''' Writes the thread count and error text onto the StatusServicios row for idServicio. FechaAct
    ''' takes the server's GETDATE() value.
    ''' </summary>
    Public Function UpdateStatusServicio(ByVal idServicio As String, ByVal numHilos As Integer, ByVal errDescripcion As String, dFechaAct As Date) As XmlDocument
        Dim piError As Long
        Dim loGSQL As GSQL
        Dim lsSQLStr As String
        Dim roXML As XmlDocument
        Dim lsFiltro As String
        Dim lsConexion As String = ConfigurationManager.AppSettings("SQLSTR").ToString
        loGSQL = New GSQL(lsConexion)

        lsFiltro = ""
        roXML = New XmlDocument
        ' numHilos is an Integer, so only digits land inside its quotes; the two string arguments
        ' get their quotes doubled.
        lsSQLStr = "UPDATE StatusServicios SET HilosActivos='" & numHilos & "', FechaAct = GETDATE(), Error='" & Replace(errDescripcion, "'", "''") & "' WHERE IDServicio = '" & Replace(idServicio, "'", "''") & "'"


        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lsSQLStr, piError, lsFiltro)
        Return roXML
    End Function

    ''' <summary>
    ''' Builds the company-specific connection string by looking up BaseDatos for gsIdKatios in the
    ''' catalog (via SQLSTR) and placing it into the SQLSTRK template. Example: template
    ''' "Database=%BDAT%;..." and BaseDatos "EMP01  " give "Database=EMP01;...". Every %BDAT%
    ''' occurrence is replaced.
    ''' </summary>
    Public Function getEmpresaBDat() As String
        Dim piError As Long
        Dim loGSQL As GSQL
        Dim lsSQLStr As String
        Dim lsFiltro As String
        Dim lsConexion As String = ConfigurationManager.AppSettings("SQLSTR").ToString

        loGSQL = New GSQL(lsConexion)
        lsFiltro = ""

        lsSQLStr = "SELECT BaseDatos from Katios where IdKatios='" + Replace(gsIdKatios, "'", "''") + "'"
        lsSQLStr = loGSQL.sql_SeleccionValor(lsSQLStr, piError, lsFiltro)

        Dim lsConexionK As String = System.Configuration.ConfigurationManager.AppSettings("SQLSTRK").ToString

        ' Trim is needed because this query reads BaseDatos without the LTRIM/RTRIM used in
        ' getEmpresasKatios.
        Return lsConexionK.Replace("%BDAT%", lsSQLStr.Trim())

    End Function

    ''' <summary>
    ''' Runs SP_GETProcesoVencidas for gsIdKatios and returns its XML unchanged, or Nothing when no
    ''' command could be created.
    ''' </summary>
    Public Function get_ProcesosServicioVencidas() As XmlDocument
        Dim piError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lComand As SqlCommand
        Dim oparam As New SqlParameter
        Dim lsFiltro As String
        lComand = loGSQL.crearComando(piError, lsFiltro)
        Dim roXML As XmlDocument

        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_GETProcesoVencidas"
        oparam = lComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oparam.Value = gsIdKatios

        roXML = New XmlDocument
        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComand, piError, lsFiltro, True)

        ' A nonzero piError discards the returned XML and substitutes the same ERROR 10 document
        ' used by migrarCrearKatiosBDOrigen.
        If piError <> 0 Then
            roXML.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If

        Return roXML

    End Function

    ''' <summary>
    ''' Lists the processes from SP_GETProcesoEAR for gsIdKatios and one service type, turning each
    ''' child of the returned root into a ProcesosEA. A root without children gives an empty list.
    ''' </summary>
    Public Function get_ProcesosServicioProcecos(ByVal TipoServicio As String) As List(Of PrisaDex.ProcesosEA)

        Dim piError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lComand As SqlCommand
        Dim oparam As New SqlParameter
        Dim lsFiltro As String
        lComand = loGSQL.crearComando(piError, lsFiltro)
        Dim roXML As XmlDocument
        Dim oProceso As PrisaDex.ProcesosEA
        Dim oReader As XmlTextReader
        Dim oStrReader As System.IO.StringReader
        Dim oIList As List(Of PrisaDex.ProcesosEA)
        Dim oElement As XmlNode
        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_GETProcesoEAR"
        oparam = lComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oparam.Value = gsIdKatios
        oparam = lComand.Parameters.Add("@TipoServicio", SqlDbType.VarChar)
        oparam.Value = TipoServicio

        roXML = New XmlDocument
        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComand, piError, lsFiltro, False)

        oIList = New List(Of PrisaDex.ProcesosEA)
        ' Each child's OuterXml is deserialized on its own, so the child element name must match
        ' the root that ProcesosEA's XmlSerializer expects, or Deserialize throws.
        For Each oElement In roXML.DocumentElement.ChildNodes
            oProceso = New PrisaDex.ProcesosEA()
            Dim oSerializer As New System.Xml.Serialization.XmlSerializer(oProceso.GetType())
            oStrReader = New System.IO.StringReader(oElement.OuterXml)
            oReader = New XmlTextReader(oStrReader)
            oProceso = oSerializer.Deserialize(oReader)
            oIList.Add(oProceso)
        Next
        Return (oIList)

    End Function

    ''' <summary>
    ''' Maps rows the same way as get_ProcesosServicioProcecos but filters by state through
    ''' SP_GETProcesoEA, then handles the transaction and closes the connection.
    ''' </summary>
    Public Function get_ProcesosxEstado(ByVal isEstado As String, TipoServicio As String) As List(Of PrisaDex.ProcesosEA)

        Dim piError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lComand As SqlCommand
        Dim oparam As New SqlParameter
        Dim lsFiltro As String
        lComand = loGSQL.crearComando(piError, lsFiltro)
        Dim roXML As XmlDocument
        Dim oProceso As PrisaDex.ProcesosEA
        Dim oReader As XmlTextReader
        Dim oStrReader As System.IO.StringReader
        Dim oIList As List(Of PrisaDex.ProcesosEA)
        Dim oElement As XmlNode
        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_GETProcesoEA"
        oparam = lComand.Parameters.Add("@Estado", SqlDbType.VarChar)
        oparam.Value = isEstado
        oparam = lComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oparam.Value = gsIdKatios
        oparam = lComand.Parameters.Add("@TipoServicio", SqlDbType.VarChar)
        oparam.Value = TipoServicio
        roXML = New XmlDocument
        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComand, piError, lsFiltro, False)

        oIList = New List(Of PrisaDex.ProcesosEA)
        For Each oElement In roXML.DocumentElement.ChildNodes
            oProceso = New PrisaDex.ProcesosEA()
            Dim oSerializer As New System.Xml.Serialization.XmlSerializer(oProceso.GetType())
            oStrReader = New System.IO.StringReader(oElement.OuterXml)
            oReader = New XmlTextReader(oStrReader)
            oProceso = oSerializer.Deserialize(oReader)
            oIList.Add(oProceso)
        Next

        ' The list is already built at this point. If the command carries a transaction, it is
        ' committed when piError is 0 and rolled back otherwise, and the list is returned either
        ' way.
        If piError = 0 Then
            If Not lComand.Transaction Is Nothing Then
                lComand.Transaction.Commit()
            End If
        Else
            If Not lComand.Transaction Is Nothing Then
                lComand.Transaction.Rollback()
            End If
        End If

        ' Close failures are ignored so the list is still returned.
        Try
            loGSQL.closeConnection()
            loGSQL = Nothing
        Catch ex As Exception

        End Try

        Return (oIList)


    End Function

    ''' <summary>
    ''' Adds a process through SP_ADDProceso on the company database from getEmpresaBDat, not
    ''' gsConexion. It returns the value sql_valorSPQuery reads back as the new id, or Nothing when
    ''' no command could be created.
    ''' </summary>
    Public Function InsertProceso(ByVal oProceso As PrisaDex.ProcesosEA) As String

        Dim piError As Long
        Dim loGSQL As GSQL
        Dim lComand As SqlCommand
        Dim oparam As SqlParameter
        Dim lsFiltro As String
        loGSQL = New GSQL(getEmpresaBDat())
        lsFiltro = String.Empty

        oparam = New SqlParameter
        lComand = loGSQL.crearComando(piError, lsFiltro)
        Dim lsId As String

        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_ADDProceso"
        oparam = lComand.Parameters.Add("@Data1", SqlDbType.VarChar)
        oparam.Value = oProceso.Data1
        oparam = lComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oparam.Value = gsIdKatios
        oparam = lComand.Parameters.Add("@IdPlantilla", SqlDbType.VarChar)
        oparam.Value = oProceso.IdPlantilla
        oparam = lComand.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oparam.Value = oProceso.TDoc
        oparam = lComand.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oparam.Value = oProceso.NDoc
        oparam = lComand.Parameters.Add("@Estado", SqlDbType.VarChar)
        oparam.Value = oProceso.Estado
        oparam = lComand.Parameters.Add("@TipoArchivo", SqlDbType.Int)
        oparam.Value = oProceso.TipoArchivo
        oparam = lComand.Parameters.Add("@TipoProceso", SqlDbType.VarChar)
        ' The optional strings TipoProceso, NombreArchivoE and TipoServicio are sent as empty
        ' strings when Nothing. The start date FechaI comes from this machine's clock at call
        ' time.
        If oProceso.TipoProceso Is Nothing Then
            oparam.Value = ""
        Else
            oparam.Value = oProceso.TipoProceso
        End If
        oparam = lComand.Parameters.Add("@FechaI", SqlDbType.DateTime)
        oparam.Value = Date.Now
        oparam = lComand.Parameters.Add("@NombreArchivo", SqlDbType.VarChar)
        If oProceso.NombreArchivoE Is Nothing Then
            oparam.Value = ""
        Else
            oparam.Value = oProceso.NombreArchivoE
        End If
        oparam = lComand.Parameters.Add("@TipoServicio", SqlDbType.VarChar)
        If Not oProceso.TipoServicio Is Nothing Then
            oparam.Value = oProceso.TipoServicio
        Else
            oparam.Value = ""
        End If


        lsId = loGSQL.sql_valorSPQuery(lComand, piError, lsFiltro)

        Return lsId

    End Function

    ''' <summary>
    ''' Updates one process by IdProceso through SP_UPDProcesoEA on gsConexion, stamping FEchaF with
    ''' the local time. It then commits or rolls back any transaction on the command according to
    ''' piError and closes the connection.
    ''' </summary>
    Public Sub updateProceso(ByVal oProceso As PrisaDex.ProcesosEA)

        Dim piError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lComand As SqlCommand
        Dim oparam As New SqlParameter
        Dim lsFiltro As String
        lComand = loGSQL.crearComando(piError, lsFiltro)

        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Exit Sub
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_UPDProcesoEA"
        oparam = lComand.Parameters.Add("@Archivo", SqlDbType.VarChar)
        ' A missing Archivo is sent as a single space, not an empty string.
        If oProceso.Archivo Is Nothing Then
            oparam.Value = " "
        Else
            oparam.Value = oProceso.Archivo
        End If
        oparam = lComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oparam.Value = gsIdKatios
        oparam = lComand.Parameters.Add("@Estado", SqlDbType.VarChar)
        oparam.Value = oProceso.Estado
        oparam = lComand.Parameters.Add("@IdProceso", SqlDbType.Int)
        oparam.Value = oProceso.IdProceso
        oparam = lComand.Parameters.Add("@TipoProceso", SqlDbType.VarChar)
        oparam.Value = oProceso.TipoProceso
        oparam = lComand.Parameters.Add("@FEchaF", SqlDbType.DateTime)
        oparam.Value = Date.Now
        oparam = lComand.Parameters.Add("@Avance", SqlDbType.Int)
        oparam.Value = oProceso.Avance
        oparam = lComand.Parameters.Add("@nombreArchivo", SqlDbType.VarChar)
        oparam.Value = oProceso.NombreArchivoE
        oparam = lComand.Parameters.Add("@Error", SqlDbType.VarChar)
        ' ErrDesc and IdPlantilla are set to empty strings on the caller's own object, so the
        ' caller sees these changes after the call returns.
        If oProceso.ErrDesc Is Nothing Then
            oProceso.ErrDesc = String.Empty
        End If
        oparam.Value = oProceso.ErrDesc
        oparam = lComand.Parameters.Add("@IdPlantilla", SqlDbType.VarChar)
        If oProceso.IdPlantilla Is Nothing Then
            oProceso.IdPlantilla = String.Empty
        End If
        oparam.Value = oProceso.IdPlantilla
        loGSQL.sql_EjecutaSPQuery(lComand, piError, lsFiltro)

        If piError = 0 Then
            If Not lComand.Transaction Is Nothing Then
                lComand.Transaction.Commit()
            End If
        Else
            If Not lComand.Transaction Is Nothing Then
                lComand.Transaction.Rollback()
            End If
        End If

        Try
            loGSQL.closeConnection()
            loGSQL = Nothing
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Queries the company database from getEmpresaBDat and returns a process's Archivo only when
    ''' the process belongs to gsIdKatios and has Estado 'TERMINADO'. ISNULL turns a null Archivo
    ''' into an empty string.
    ''' </summary>
    Public Function validarProceso(ByVal isIdProceso As String) As String

        Dim piError As Long
        Dim loGSQL As GSQL
        Dim lsFiltro As String
        Dim lsConexion As String = getEmpresaBDat()
        loGSQL = New GSQL(lsConexion)
        Dim lsComando = " SELECT ISNULL(ARCHIVO,'') AS ARCHIVO FROM  ProcesosEA WITH(NOLOCK) " & _
            " WHERE IdProceso='" & Replace(isIdProceso, "'", "''") & "' AND IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND ESTADO='TERMINADO'  "
        Dim lsValor As String

        lsValor = loGSQL.sql_SeleccionValor(lsComando, piError, lsFiltro)

        Return lsValor

    End Function

    ''' <summary>
    ''' Runs SP_MigrarDatosEmpresa on gsConexion with the source key and both database names,
    ''' returning whatever XML the procedure produces, or Nothing when no command could be created.
    ''' </summary>
    Public Function migrarDatos(ByVal isIdKatiosOrigen As String, ByVal isBDOrigen As String, ByVal isBDDestino As String) As XmlDocument
        Dim piError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lComand As SqlCommand
        Dim oparam As New SqlParameter
        Dim lsFiltro As String
        lComand = loGSQL.crearComando(piError, lsFiltro)
        Dim roXML As XmlDocument

        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_MigrarDatosEmpresa"
        oparam = lComand.Parameters.Add("@KatiosOrigen", SqlDbType.VarChar)
        oparam.Value = isIdKatiosOrigen
        oparam = lComand.Parameters.Add("@BDOrigen", SqlDbType.VarChar)
        oparam.Value = isBDOrigen
        oparam = lComand.Parameters.Add("@BDDestino", SqlDbType.VarChar)
        oparam.Value = isBDDestino

        roXML = New XmlDocument
        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComand, piError, lsFiltro, False)

        Return (roXML)

    End Function

    ''' <summary>
    ''' Reads every column of one process row from the company database as XML. FOR XML AUTO names
    ''' the element ProcesosEA and puts the columns in attributes.
    ''' </summary>
    Public Function getProcesoEA(ByVal isIdProceso As String) As XmlDocument
        Dim piError As Long
        Dim loGSQL As GSQL
        Dim lsFiltro As String
        Dim lsConexion = getEmpresaBDat()
        loGSQL = New GSQL(lsConexion)
        Dim roXML As XmlDocument
        roXML = New XmlDocument
        Dim lsComando = " SELECT * FROM  ProcesosEA WHERE IdProceso='" & Replace(isIdProceso, "'", "''") & "' AND IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' FOR XML AUTO "
        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lsComando, piError, lsFiltro)
        Return roXML
    End Function

    ''' <summary>
    ''' Fetches one process through SP_GETProcesoOEA for gsIdKatios and deserializes it into a
    ''' ProcesosEA.
    ''' </summary>
    Public Function getOProcesoEA(ByVal isIdProceso As String) As PrisaDex.ProcesosEA
        Dim piError As Long
        Dim loGSQL As GSQL = New GSQL(gsConexion)
        Dim lComand As SqlCommand
        Dim oparam As New SqlParameter
        Dim lsFiltro As String
        lComand = loGSQL.crearComando(piError, lsFiltro)
        Dim roXML As XmlDocument

        Dim oProceso As PrisaDex.ProcesosEA
        Dim oReader As XmlTextReader
        Dim oElement As XmlNode
        Dim oStrReader As System.IO.StringReader

        If (lComand Is Nothing) Then
            loGSQL.closeConnection()
            Return Nothing
        End If

        lComand.CommandType = CommandType.StoredProcedure
        lComand.CommandText = "SP_GETProcesoOEA"
        oparam = lComand.Parameters.Add("@Proceso", SqlDbType.VarChar)
        oparam.Value = isIdProceso
        oparam = lComand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oparam.Value = gsIdKatios

        roXML = New XmlDocument
        roXML = loGSQL.sql_SeleccionRegistrosXMLExplicit(lComand, piError, lsFiltro, False)

        ' The loop overwrites oProceso for each child, so the last row wins: if two rows come
        ' back, the second is returned. With no rows, a new empty ProcesosEA is returned rather
        ' than Nothing.
        oProceso = New PrisaDex.ProcesosEA()
        For Each oElement In roXML.DocumentElement.ChildNodes
            Dim oSerializer As New System.Xml.Serialization.XmlSerializer(oProceso.GetType())
            oStrReader = New System.IO.StringReader(oElement.OuterXml)
            oReader = New XmlTextReader(oStrReader)
            oProceso = oSerializer.Deserialize(oReader)
        Next

        Return oProceso

    End Function

End Class
