' Wraps one shared SqlConnection with helpers that run SQL text or a caller-built SqlCommand.
' Results come back as XML documents, DataSets, DataTables, strings or success flags, and
' SqlException failures are reported through the ByRef lError and dError pair. The constructor
' stores the connection string and may swap its password segment for one read from an encrypted
' key file. Methods taking a query string open oConexion from sStringConexion themselves and close
' it on the normal and SqlException paths. Methods taking a SqlCommand run on whatever connection
' and transaction that command holds, such as one from crearComando or crearTransaccion. Those two
' leave oConexion open until closeConnection is called, so no string-based method can open it in
' the meantime.
Imports System.Xml
Imports System.Data.SqlClient


Public Class GSQL
    ''' <summary>
    ''' Connection string used by every method that opens oConexion and by crearComando and
    ''' crearTransaccion; reemplazarClave may rewrite it once, during construction.
    ''' </summary>
    Private sStringConexion As String
    ''' <summary>
    ''' Single connection shared by all methods. Its ConnectionString is reassigned before each
    ''' Open, which SqlConnection allows only while closed, so a connection left open by
    ''' crearComando or crearTransaccion must be closed through closeConnection before any
    ''' query-string method runs.
    ''' </summary>
    Private oConexion As New SqlConnection
 
    'CONSTRUCTOR DE LA CLASE
    Public Sub New(ByVal isConexion As String)

        sStringConexion = isConexion

        ' Runs during construction so that every later Open uses the possibly rewritten string.
        reemplazarClave()

    End Sub

    ''' <summary>
    ''' Finds the User ID and Password segments of the connection string and looks the upper-cased
    ''' user up in the decrypted key file. On a match, the whole Password segment is replaced with
    ''' password= followed by that entry's PASSWORD attribute. If the file is absent or no entry
    ''' matches, nothing changes, and any exception raised along the way is caught, also leaving the
    ''' string as it was passed in.
    ''' </summary>
    Private Sub reemplazarClave()
        Dim sPassword As String
        Dim sUsuario As String
        Dim sSegmentoPassword As String
        Dim xml_Doc As New Xml.XmlDocument
        Dim texto As String

        Try
            ' For example, Data Source=srv;User ID=app;Password=old splits into three segments;
            ' sUsuario becomes APP and the Password segment is kept whole as Password=old.
            Dim parametros As String() = sStringConexion.Split(";")
            For Each parametro As String In parametros
                ' Keys are trimmed and upper-cased, so user id = x and USER ID=x both match; the
                ' value is only the text between the first and second equals sign of the segment.
                If parametro.Split("=")(0).Trim.ToUpper = "USER ID" Then
                    sUsuario = parametro.Split("=")(1).Trim.ToUpper
                End If
                If parametro.Split("=")(0).Trim.ToUpper = "PASSWORD" Then
                    ' The whole segment is kept untrimmed because it is matched literally by the
                    ' Replace below.
                    sPassword = parametro.Split("=")(1)
                    sSegmentoPassword = parametro
                End If
            Next

            ' With no User ID segment, sUsuario is still Nothing here, Trim raises, and the catch
            ' leaves the connection string untouched.
            If sUsuario.Trim <> String.Empty Then
                ' Simple3Des is built with a fixed key, and its DecryptData turns the file text
                ' into the XML document searched below.
                Dim SimpleCrypt As New Simple3Des("CLAVE_CIFRADO")
                ' Without the key file, the string keeps the password it was given.
                If IO.File.Exists("c://Desarrollo/BD/Keys/keys.dat") Then
                    Dim textoEncriptado As String = IO.File.ReadAllText("c://Desarrollo/BD/Keys/keys.dat")
                    texto = SimpleCrypt.DecryptData(textoEncriptado)
                    xml_Doc.LoadXml(texto.Trim())

                    ' The lookup expects a CLAVES root with CLAVE children carrying USUARIO and
                    ' PASSWORD attributes; since the user is upper-cased first, stored USUARIO
                    ' values must be upper case to match.
                    If xml_Doc.SelectSingleNode("CLAVES/CLAVE[@USUARIO='" & sUsuario.Trim.ToUpper & "']") IsNot Nothing Then
                        ' Replace swaps the original segment text, e.g. Password=old becomes
                        ' password=new, and leaves the other segments as they were.
                        sStringConexion = sStringConexion.Replace(sSegmentoPassword, "password=" & xml_Doc.SelectSingleNode("CLAVES/CLAVE[@USUARIO='" & sUsuario.Trim.ToUpper & "']").Attributes("PASSWORD").Value)
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub
    'EJECUTA PROCEDIMIENTOS ALMACENADOS QUE REQUIEREN ESPECIFICAR QUE ESTAN DENTRO DE UNA TRANSACCION
    Public Function sql_EjecutarProcedimientoXTransaccion(ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Boolean
        Dim iResultado As String

        ' Runs the caller's command as a non-query on its existing connection and transaction; the
        ' row count is not checked, so True means only that no SqlException occurred. A failure
        ' here does not close the shared connection, so the caller can still roll back the
        ' transaction.
        Try
            oCmdEjecutar.Prepare()
            ' A timeout of 0 lets the command run without a time limit; every method in this class
            ' sets it the same way.
            oCmdEjecutar.CommandTimeout = 0
            iResultado = oCmdEjecutar.ExecuteNonQuery
        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Runs sQuery on the caller's command, keeping its type, parameters, connection and
    ''' transaction, and reads column 0 with GetSqlXml, so that column must be of the xml type. The
    ''' connection stays open on success and on an XmlException, which is not caught here.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLTrx(ByVal sQuery As String, ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim sResultado As String
        Dim iCantReg As Integer
        Dim oXml As New Xml.XmlDataDocument
        Dim oXmlResp As New Xml.XmlDocument
        Try

            ' Reset first so a caller reusing the same variables does not see an earlier error.
            lError = 0
            dError = ""

            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            sResultado = ""
            While dissConsulta.Read
                ' Each non-null value gets its own RESPUESTA wrapper, so the joined text has a
                ' single root only when exactly one row has a value; two such rows give two roots
                ' and LoadXml raises XmlException.
                If Not dissConsulta.GetSqlXml(0).IsNull Then
                    sResultado = sResultado & "<RESPUESTA>" & dissConsulta.GetSqlXml(0).Value & "</RESPUESTA>"
                End If

            End While

            If dissConsulta IsNot Nothing Then
                If Not dissConsulta.IsClosed Then
                    'Cierra el dataReader
                    dissConsulta.Close()
                End If
            End If

            ' No non-null value, including no rows at all, is reported as lError 1 with an empty
            ' RESPUESTA document.
            If sResultado <> "" Then
                oXml.LoadXml(sResultado)
                Return oXml
            Else
                lError = 1
                dError = "Consulta sin Registros"
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                Return oXmlResp
            End If

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
            ' Closing here also ends the connection behind the caller's command; a transaction
            ' still pending on it is rolled back, and the caller needs a new command from
            ' crearComando or crearTransaccion.
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return oXmlResp
        End Try

    End Function

    ''' <summary>
    ''' Same XML handling as the command overload, but it opens oConexion from sStringConexion, runs
    ''' sQuery on a new command and closes the connection itself.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLTrx(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim sResultado As String
        Dim iCantReg As Integer
        Dim oXml As New Xml.XmlDataDocument
        Dim oCmdEjecutar As SqlCommand
        Dim oXmlResp As New Xml.XmlDocument


        Try

            lError = 0
            dError = ""

            Try
                ' A failed Open is reported through lError and dError with an empty RESPUESTA
                ' document, before any command is created.
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                Return oXmlResp
            End Try

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            sResultado = ""
            While dissConsulta.Read
                If Not dissConsulta.GetSqlXml(0).IsNull Then
                    sResultado = sResultado & "<RESPUESTA>" & dissConsulta.GetSqlXml(0).Value & "</RESPUESTA>"
                End If

            End While

            If dissConsulta IsNot Nothing Then
                If Not dissConsulta.IsClosed Then
                    'Cierra el dataReader
                    dissConsulta.Close()
                End If
            End If

            If sResultado <> "" Then
                oXml.LoadXml(sResultado)
                sql_SeleccionRegistrosXMLTrx = oXml
            Else
                lError = 1
                dError = "Consulta sin Registros"
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SeleccionRegistrosXMLTrx = oXmlResp
            End If

            ' The result is already assigned to the function name, which is what the function
            ' returns once it ends normally after this Close.
            oConexion.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return oXmlResp
        Catch err As XmlException
            ' The connection is closed before the XmlException from LoadXml is rethrown, so a
            ' malformed result does not leave oConexion open.
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Executes the caller's command once through Fill, which reads the rows. On a SqlException the
    ''' shared connection is closed and Nothing is returned.
    ''' </summary>
    Public Function sql_SeleccionRegistrosDataSet(ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As DataSet

        Try

            Dim dsDatos As New DataSet

            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0

            Dim daAdaptador As New SqlDataAdapter(oCmdEjecutar)
            ' Fill runs on the command's connection as it stands; one opened by crearComando stays
            ' open afterwards, and each result set becomes its own table in dsDatos.
            daAdaptador.Fill(dsDatos)

            Return dsDatos
            
        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            'Cierra la conexion
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return Nothing
        End Try


    End Function


    ' Funcion que ejecuta una sentencia SQL de tipo Insert, update, Delete
    Public Function SQL_EjecutaSentencia(ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Boolean
        lError = 0
        dError = ""

        Dim bRespuesta As Boolean
        Dim iResp As Integer

        Try
            ' Forcing Text means a command built as a stored-procedure call runs as SQL text; its
            ' parameters are kept.
            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0

            iResp = oCmdEjecutar.ExecuteNonQuery

            ' A count below 1, e.g. an update matching no rows, or -1 when SET NOCOUNT ON is in
            ' effect, only sets lError to -707070707 and dError; the function still returns True,
            ' so callers needing an affected row must check lError.
            If iResp < 1 Then
                lError = -707070707
                dError = "Numero de filas afectadas 0"
                bRespuesta = False
            End If
        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return False
        End Try

        Return True

    End Function

    'Funcion que ejecuta una sentencia SQL de tipo Insert, update, Delete
    Public Function SQL_EjecutaSentencia(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Boolean

        lError = 0
        dError = ""

        Dim bRespuesta As Boolean
        Dim iResp As Integer
        Dim oCmdEjecutar As SqlCommand
        Dim bResultado As Boolean = True

        ' Opens oConexion from sStringConexion, runs sQuery as a non-query on a new command and
        ' closes the connection on both outcomes. As in the command overload, a row count below 1
        ' sets lError -707070707 while bResultado stays True.
        Try

            oConexion.ConnectionString = sStringConexion
            oConexion.Open()

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0

            iResp = oCmdEjecutar.ExecuteNonQuery

            If iResp < 1 Then

                lError = -707070707
                dError = "Numero de filas afectadas 0"
                bRespuesta = False
            End If
        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message

            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If

            bResultado = False
            Return bResultado
        End Try

        If oConexion.State = ConnectionState.Open Then
            oConexion.Close()
        End If
        
        Return bResultado

    End Function


    'Funcion que recupera registros en formato XML
    Public Function sql_SeleccionRegistros(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim sResultado As String
        Dim iCantReg As Integer
        Dim oXml As New Xml.XmlDataDocument
        Dim oCmdEjecutar As SqlCommand
        Dim oXmlResp As New Xml.XmlDocument

        ' Joins column 0 of every row as text and wraps the whole in one RESPUESTA element, so
        ' fragments split over several rows are joined before parsing.
        Try

            lError = 0
            dError = ""

            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                Return oXmlResp
            End Try

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            iCantReg = 0
            While dissConsulta.Read
                ' GetString needs column 0 to be a string; a NULL adds no text but still counts
                ' as a row.
                If Not dissConsulta.IsDBNull(0) Then
                    sResultado = sResultado & dissConsulta.GetString(0)
                End If
                iCantReg = iCantReg + 1
            End While

            ' sResultado starts as Nothing, which the & operator treats as empty. Rows <a/> and
            ' <b/> give <RESPUESTA><a/><b/></RESPUESTA>, and rows that are all NULL give an empty
            ' RESPUESTA element with lError still 0.
            If Not iCantReg = 0 Then
                sResultado = "<RESPUESTA>" & sResultado & "</RESPUESTA>"
                oXml.LoadXml(sResultado)
                sql_SeleccionRegistros = oXml
            Else
                lError = 1
                dError = "Consulta sin Registros"
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SeleccionRegistros = oXmlResp
            End If

            'Cierra el dataReader
            dissConsulta.Close()
            'Cierra la conexion
            oConexion.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return oXmlResp
        End Try

    End Function

    'Funcion que recupera un registro, un valor
    Public Function sql_SeleccionValor(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As String
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim oXml As New Xml.XmlDataDocument
        Dim iCantReg As Integer
        Dim sResultado As String
        Dim oCmdEjecutar As SqlCommand
        Dim oXmlResp As New Xml.XmlDocument

        ' Returns column 0 of the first row converted with ToString and ignores any further rows.
        ' A NULL value becomes an empty string, so the no-row case is told apart only by lError 1
        ' and dError.
        Try

            'Abre la conexion
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                ' A failed Open returns the same empty string as the no-row case, with the SQL
                ' Server error number in lError.
                Return ""
            End Try

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            iCantReg = 0
            If dissConsulta.Read Then
                sResultado = dissConsulta(0).ToString
                iCantReg = iCantReg + 1
            End If

            If Not iCantReg = 0 Then
                sql_SeleccionValor = sResultado
            Else
                lError = 1
                dError = "No existe registro"
                sql_SeleccionValor = ""
            End If

            'Cierra el datareader
            dissConsulta.Close()
            'Cierra la conexion
            oConexion.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            'Cierra la conexion
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Loads every row and column of the query into a DataTable and closes the connection. The
    ''' table is returned even when empty, with lError untouched, while any SqlException, including
    ''' one from Open, gives Nothing.
    ''' </summary>
    Public Function sql_SeleccionValorDr(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As DataTable
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim oXml As New Xml.XmlDataDocument
        Dim iCantReg As Integer
        Dim sResultado As String
        Dim oCmdEjecutar As SqlCommand
        Dim oXmlResp As New Xml.XmlDocument
        Dim tempTable As New DataTable

        Try

            'Abre la conexion
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                Return Nothing
            End Try

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            ' Load reads the reader to the end and builds the columns from its schema, so the
            ' reader is exhausted when closed.
            tempTable.Load(dissConsulta)
            dissConsulta.Close()
            oConexion.Close()
            Return tempTable

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            'Cierra la conexion
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs the caller's command through ExecuteScalar, keeping its type and parameters, and
    ''' returns the first column of the first row as String, e.g. an int 42 gives 42. A NULL value,
    ''' no row at all and a SqlException all return Nothing, and only the exception fills lError and
    ''' dError.
    ''' </summary>
    Public Function sql_valorSPQuery(ByVal iCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As String
        Dim iResultado As String

        Try
            iCmdEjecutar.Prepare()
            iCmdEjecutar.CommandTimeout = 0
            Dim oValor As Object = iCmdEjecutar.ExecuteScalar()
            If Not IsDBNull(oValor) Then
                iResultado = oValor
            End If
        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            'Cierra la conexion
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
        End Try

        Return iResultado

    End Function

    ''' <summary>
    ''' Runs the caller's command as a non-query without checking the row count. A SqlException
    ''' closes the shared connection, which also ends any transaction the command carried.
    ''' </summary>
    Public Sub sql_EjecutaSPQuery(ByVal iCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "")
        Try
            iCmdEjecutar.Prepare()
            iCmdEjecutar.CommandTimeout = 0
            iCmdEjecutar.ExecuteNonQuery()
        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            'Cierra la conexion
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Joins column 0 of every row as text in one RESPUESTA element on the caller's connection,
    ''' which stays open. NULL rows add nothing but are counted, so all-NULL rows give an empty
    ''' RESPUESTA element and zero rows give &lt;RESPUESTA/&gt;; neither case sets lError.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLExplicitCO(ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim sResultado As String = ""
        Dim iCantReg As Integer
        Dim dissConsulta As SqlDataReader
        Dim oXml As New Xml.XmlDocument
        Dim strXML As String

        Try

            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader
            iCantReg = 0

            While dissConsulta.Read
                If Not dissConsulta.IsDBNull(0) Then
                    sResultado = sResultado & dissConsulta.GetString(0)
                End If
                iCantReg = iCantReg + 1
            End While

            If Not iCantReg = 0 Then
                strXML = sResultado
                oXml.LoadXml("<RESPUESTA>" & strXML & "</RESPUESTA>")
                sql_SeleccionRegistrosXMLExplicitCO = oXml
            Else
                oXml.LoadXml("<RESPUESTA/>")

            End If
            dissConsulta.Close()
        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXml.LoadXml("<RESPUESTA></RESPUESTA>")
            ' A failure in the middle of reading can leave the reader open, and the connection
            ' cannot run another command while a reader on it is open.
            If dissConsulta IsNot Nothing AndAlso Not dissConsulta.IsClosed Then
                dissConsulta.Close()
            End If
            Return oXml

        End Try
        Return oXml

    End Function

    ''' <summary>
    ''' bGetXml picks GetSqlXml for an xml-typed column 0 or GetString for text. In both branches
    ''' NULL rows are skipped and not counted, so no rows and only-NULL rows both return
    ''' &lt;RESPUESTA/&gt; without setting lError. The Finally closes the reader on every exit,
    ''' including the early Returns, and the caller's connection stays open.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLExplicit(ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "", Optional ByVal bGetXml As Boolean = False) As Xml.XmlDocument

        Dim sResultado As String = ""
        Dim iCantReg As Integer
        Dim dissConsulta As SqlDataReader
        Dim oXml As New Xml.XmlDocument
        Dim strXML As String

        Try
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader
            iCantReg = 0
            If bGetXml = True Then
                While dissConsulta.Read
                    If Not dissConsulta.GetSqlXml(0).IsNull Then
                        ' Non-null values are concatenated in row order.
                        sResultado = sResultado & dissConsulta.GetSqlXml(0).Value
                        iCantReg = iCantReg + 1
                    End If
                End While
            Else
                While dissConsulta.Read
                    If Not dissConsulta.IsDBNull(0) Then
                        sResultado = sResultado & dissConsulta.GetString(0)
                        iCantReg = iCantReg + 1
                    End If
                End While
            End If

            ' Values <a/> and <b/> read from two rows give <RESPUESTA><a/><b/></RESPUESTA>.
            If Not iCantReg = 0 Then
                strXML = sResultado
                oXml.LoadXml("<RESPUESTA>" & strXML & "</RESPUESTA>")
                Return oXml
            Else
                oXml.LoadXml("<RESPUESTA/>")

            End If
        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXml.LoadXml("<RESPUESTA></RESPUESTA>")
            Return oXml

        Finally
            ' dissConsulta is still Nothing when ExecuteReader itself failed, hence the check.
            If dissConsulta IsNot Nothing Then
                dissConsulta.Close()
            End If

        End Try
        Return oXml

    End Function

    'Funcion que recupera registros en formato XML
    Public Function sql_SeleccionRegistrosXMLExplicit(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim sResultado As String = ""
        Dim iCantReg As Integer
        Dim dissConsulta As SqlDataReader
        Dim oXml As New Xml.XmlDocument
        Dim strXML As String
        Dim oCmdEjecutar As SqlCommand

        ' Text-only form of the command overload: opens oConexion from sStringConexion, joins
        ' non-null column 0 values into one RESPUESTA element and closes the connection. On a
        ' SqlException it returns an empty RESPUESTA document through the final Return.
        Try

            'Abre la conexion
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                oXml.LoadXml("<RESPUESTA></RESPUESTA>")
                Return oXml
            End Try

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            iCantReg = 0
            While dissConsulta.Read
                If Not dissConsulta.IsDBNull(0) Then
                    sResultado = sResultado & dissConsulta.GetString(0)
                    iCantReg = iCantReg + 1
                End If
            End While

            If Not iCantReg = 0 Then
                strXML = sResultado
                oXml.LoadXml("<RESPUESTA>" & strXML & "</RESPUESTA>")
                sql_SeleccionRegistrosXMLExplicit = oXml
            Else
                oXml.LoadXml("<RESPUESTA/>")
            End If

            'Cierra el dataReader
            dissConsulta.Close()
            'Cierra la conexion
            oConexion.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXml.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            sql_SeleccionRegistrosXMLExplicit = oXml
        End Try
        Return oXml
    End Function


    ''' <summary>
    ''' Works like the query-only sql_SeleccionRegistrosXMLTrx overload. Each non-null xml-typed
    ''' value in column 0 gets its own RESPUESTA wrapper, so only a single such row parses, and an
    ''' XmlException closes the connection before it is rethrown.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXML(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim sResultado As String
        Dim iCantReg As Integer
        Dim oXml As New Xml.XmlDataDocument
        Dim oCmdEjecutar As SqlCommand
        Dim oXmlResp As New Xml.XmlDocument

        Try

            lError = 0
            dError = ""

            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                Return oXmlResp
            End Try

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            sResultado = ""
            While dissConsulta.Read
                If Not dissConsulta.GetSqlXml(0).IsNull Then
                    sResultado = sResultado & "<RESPUESTA>" & dissConsulta.GetSqlXml(0).Value & "</RESPUESTA>"
                End If

            End While

            If dissConsulta IsNot Nothing Then
                If Not dissConsulta.IsClosed Then
                    'Cierra el dataReader
                    dissConsulta.Close()
                End If
            End If

            If sResultado <> "" Then
                oXml.LoadXml(sResultado)
                sql_SeleccionRegistrosXML = oXml
            Else
                lError = 1
                dError = "Consulta sin Registros"
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SeleccionRegistrosXML = oXmlResp
            End If

            oConexion.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return oXmlResp
        Catch err As XmlException
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Throw
        End Try

    End Function

    'Funcion que recupera registros en formato XML
    Public Function sql_SP(ByVal sQuery As String, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim sResultado As String
        Dim iCantReg As Integer
        Dim oXml As New Xml.XmlDataDocument
        Dim oCmdEjecutar As SqlCommand
        Dim iColCounter As Integer
        Dim oXmlResp As New Xml.XmlDocument

        ' Writes every column of every row as an attribute named Col plus its column index on a
        ' row element, so the query needs no column names or xml-typed output; NULL values are
        ' written as 0.
        Try

            lError = 0
            dError = ""

            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                Return oXmlResp
            End Try

            oCmdEjecutar = New SqlCommand()
            oCmdEjecutar.Connection = oConexion
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            iCantReg = 0
            While dissConsulta.Read

                sResultado = sResultado & "<row "
                ' A row holding 5 and NULL becomes <row  Col0="5"  Col1="0" />, and all rows are
                ' wrapped together in one RESPUESTA element below.
                For iColCounter = 0 To dissConsulta.FieldCount - 1

                    If IsDBNull(dissConsulta(iColCounter)) = True Then
                        sResultado = sResultado & " Col" & iColCounter & "=" & """0"" "
                    Else
                        ' Non-null values are turned into text by string concatenation, so dates
                        ' and decimals appear in the current culture's format.
                        sResultado = sResultado & " Col" & iColCounter & "=" & """" & dissConsulta(iColCounter) & """ "

                    End If
                Next

                sResultado = sResultado & "/>"
                iCantReg = iCantReg + 1
            End While

            ' Zero rows sets lError 1 and returns an empty RESPUESTA document, like the other XML
            ' readers.
            If Not iCantReg = 0 Then
                sResultado = "<RESPUESTA>" & sResultado & "</RESPUESTA>"
                oXml.LoadXml(sResultado)
                sql_SP = oXml
            Else
                lError = 1
                dError = "Consulta sin Registros"
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SP = oXmlResp
            End If

            'Cierra el dataReader
            dissConsulta.Close()
            'Cierra la conexion
            oConexion.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return oXmlResp
        End Try

    End Function
    ' Funcion que ejecuta una sentencia SQL de tipo Insert, update, Delete
    Public Function SQL_EjecutaSentencia(ByVal sQuery As String, ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Boolean
        lError = 0
        dError = ""

        Dim bRespuesta As Boolean
        Dim iResp As Integer
        Dim bResultado As Boolean = True

        ' Reuses the caller's command with its connection and transaction but clears its
        ' parameters and forces Text type, so sQuery must carry its values inline. The connection
        ' stays open in every case, and a row count below 1 again only sets lError -707070707
        ' while True is returned.
        Try

            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0

            iResp = oCmdEjecutar.ExecuteNonQuery

            If iResp < 1 Then
                lError = -707070707
                dError = "Numero de filas afectadas 0"
                bRespuesta = False
            End If
        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            bResultado = False

        End Try


        Return bResultado

    End Function

    'Funcion que recupera un registro, un valor
    Public Function sql_SeleccionValor(ByVal sQuery As String, ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As String
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim oXml As New Xml.XmlDataDocument
        Dim iCantReg As Integer
        Dim sResultado As String
        Dim oXmlResp As New Xml.XmlDocument

        ' Replaces the command text but keeps its type and parameters, then reads column 0 of the
        ' first row as the query-only overload does. Only the reader is closed, including after a
        ' SqlException, and the connection stays open.
        Try

            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            iCantReg = 0
            If dissConsulta.Read Then
                sResultado = dissConsulta(0).ToString
                iCantReg = iCantReg + 1
            End If

            If Not iCantReg = 0 Then
                sql_SeleccionValor = sResultado
            Else
                lError = 1
                dError = "No existe registro"
                sql_SeleccionValor = ""
            End If

            'Cierra el datareader
            dissConsulta.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            If dissConsulta IsNot Nothing AndAlso Not dissConsulta.IsClosed Then
                dissConsulta.Close()
            End If
            Return ""
        End Try

    End Function

    'CIERRA SI EXISTE UNA CONEXION ACTIVA
    Public Sub closeConnection()
        ' Releases the connection left open by crearComando or crearTransaccion once the caller is
        ' done with the command; it does nothing when the connection is already closed.
        If oConexion.State = ConnectionState.Open Then
            oConexion.Close()
        End If
    End Sub

    'FUNCION QUE RECUPERA REGISTROS EN FORMATO XML
    Public Function sql_SeleccionRegistros(ByVal sQuery As String, ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim sResultado As String
        Dim iCantReg As Integer
        Dim oXml As New Xml.XmlDataDocument
        Dim sRSpuesta As String
        Dim oXmlResp As New Xml.XmlDocument

        ' Command-based form of sql_SeleccionRegistros: keeps the command's type, parameters and
        ' transaction, joins the column 0 text of every row into one RESPUESTA element and counts
        ' NULL rows. It closes only the reader and leaves the connection open.
        Try

            lError = 0
            dError = ""

            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            dissConsulta = oCmdEjecutar.ExecuteReader

            iCantReg = 0
            While dissConsulta.Read
                If Not dissConsulta.IsDBNull(0) Then
                    sResultado = sResultado & dissConsulta.GetString(0)
                End If
                iCantReg = iCantReg + 1
            End While

            If Not iCantReg = 0 Then
                sRSpuesta = "<RESPUESTA>" & sResultado & "</RESPUESTA>"
                oXml.LoadXml(sRSpuesta)
                sql_SeleccionRegistros = oXml
            Else
                lError = 1
                dError = "Consulta sin Registros"
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SeleccionRegistros = oXmlResp
            End If

            'Cierra el dataReader
            dissConsulta.Close()

        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
            If dissConsulta IsNot Nothing AndAlso Not dissConsulta.IsClosed Then
                dissConsulta.Close()
            End If
            Return oXmlResp
        End Try

    End Function

    ''' <summary>
    ''' Opens oConexion from sStringConexion and returns a command bound to it, or Nothing with
    ''' lError and dError set when Open raises a SqlException. Calling it while the connection is
    ''' already open raises InvalidOperationException, which is not caught here.
    ''' </summary>
    Public Function crearComando(Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As SqlCommand
        Dim oCmdEjecutar As New SqlCommand
        Try
            oConexion.ConnectionString = sStringConexion
            oConexion.Open()
            oCmdEjecutar.Connection() = oConexion
            Return oCmdEjecutar
        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like crearComando, but it also starts a ReadCommitted transaction and attaches it to the
    ''' returned command. The transaction is reachable only through that command's Transaction
    ''' property, so commit or rollback must go through it before closeConnection, because closing
    ''' with the transaction still pending rolls it back.
    ''' </summary>
    Public Function crearTransaccion(Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As SqlCommand
        Dim oCmdEjecutar As New SqlCommand
        Try
            oConexion.ConnectionString = sStringConexion
            oConexion.Open()
            Dim oTX As SqlTransaction = oConexion.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)
            oCmdEjecutar.Connection() = oConexion
            oCmdEjecutar.Transaction = oTX
            Return oCmdEjecutar
        Catch err As SqlException
            lError = err.Number
            dError = err.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same row-to-attribute layout as the query-only sql_SP, run on the caller's command after
    ''' clearing its parameters and forcing Text type. The connection and transaction carry over,
    ''' and the connection stays open afterwards.
    ''' </summary>
    Public Function sql_SP(ByVal sQuery As String, ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim XmlDocument As New XmlDataDocument
        Dim dissConsulta As SqlDataReader
        Dim sResultado As String
        Dim iCantReg As Integer
        Dim oXml As New Xml.XmlDataDocument
        Dim iColCounter As Integer
        Dim oXmlResp As New Xml.XmlDocument
        Dim sRSpuesta As String

        Try

            ' The inner Try handles SqlException and returns an empty RESPUESTA document; the
            ' outer Finally closes the reader on every exit, including those early Returns.
            Try
                lError = 0
                dError = ""

                oCmdEjecutar.CommandType = CommandType.Text
                oCmdEjecutar.Parameters.Clear()
                oCmdEjecutar.CommandText = sQuery
                oCmdEjecutar.Prepare()
                oCmdEjecutar.CommandTimeout = 0
                dissConsulta = oCmdEjecutar.ExecuteReader

                iCantReg = 0
                While dissConsulta.Read
                    sResultado = sResultado & "<row "
                    For iColCounter = 0 To dissConsulta.FieldCount - 1
                        If IsDBNull(dissConsulta(iColCounter)) = True Then
                            sResultado = sResultado & " Col" & iColCounter & "=" & """0"" "
                        Else
                            sResultado = sResultado & " Col" & iColCounter & "=" & """" & dissConsulta(iColCounter) & """ "

                        End If
                    Next

                    sResultado = sResultado & "/>"
                    iCantReg = iCantReg + 1
                End While

                If Not iCantReg = 0 Then
                    sRSpuesta = "<RESPUESTA>" & sResultado & "</RESPUESTA>"
                    oXml.LoadXml(sRSpuesta)
                    Return oXml
                Else
                    lError = 1
                    dError = "Consulta sin Registros"
                    oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                    Return oXmlResp
                End If
            Catch err As SqlException
                lError = err.Number
                dError = err.Message
                oXmlResp.LoadXml("<RESPUESTA></RESPUESTA>")
                Return oXmlResp
            End Try

        Finally
            'Cierra el dataReader
            If dissConsulta IsNot Nothing Then
                dissConsulta.Close()
            End If

        End Try

    End Function

End Class
