' Runs SQL Server queries and statements and turns their results into XmlDocument objects rooted
' at RESPUESTA, DataSet or DataTable objects, plain strings or a Newtonsoft JObject. The methods
' taking lError and dError report a SqlException by copying its number and message into them and
' returning a fallback result (an empty RESPUESTA document, an empty string, Nothing, False or an
' unfilled DataSet); other exception types leave the method unhandled. A caller that needs several
' statements on one connection, or a transaction, first gets a command from crearComando or
' crearTransaccion, passes it to the overloads that take a SqlCommand, and ends with
' closeConnection. Because every method uses the same connection object, the sQuery-only overloads
' can run only while that connection is closed.
Imports System.Data.SqlClient
Imports System.Xml
Imports Newtonsoft.Json.Linq


''' <summary>
''' Wraps one SqlConnection per instance, shared by every method. Methods that take only sQuery open
''' it themselves. Methods that take a SqlCommand run on the caller's connection and transaction and
''' never open it, and unprepared: Prepare wants an explicit type and size on every parameter,
''' which the callers' parameters (AddWithValue) do not have.
''' </summary>
Public Class GSQL


    ''' <summary>
    ''' Assigned to oConexion before every Open, so each open uses the string exactly as the
    ''' constructor received it.
    ''' </summary>
    Dim sStringConexion As String
    ''' <summary>
    ''' Setting ConnectionString or calling Open on this object while it is already open throws
    ''' InvalidOperationException, so calls on one instance must not overlap, and a connection left
    ''' open by crearComando or crearTransaccion must go through closeConnection before any sQuery
    ''' overload runs.
    ''' </summary>
    Dim oConexion As SqlClient.SqlConnection

    'Sobrecarg. del método "New". Permite recep. conex. SQL
    Sub New(ByVal isConexion As String)

        ' Only created here; it gets its connection string and is opened later, by each method
        ' that needs it.
        oConexion = New SqlConnection
        'Capturo el String de Conexion local a la clase WE8Persistencia
        sStringConexion = isConexion

        reemplazarClave()

    End Sub

    Private Sub reemplazarClave()
        Dim sUsuario As String
        Dim sClave As String

        Dim xmlDoc As New Xml.XmlDocument

        Try
            Dim arrStringConexion As String()
            arrStringConexion = sStringConexion.Split(CChar(";"))

            For Each item As String In arrStringConexion

                If (item.Split(CChar("="))(0)).Trim.ToUpper = "USER ID" Then
                    sUsuario = (item.Split(CChar("="))(1)).Trim.ToUpper
                End If

                If (item.Split(CChar("="))(0)).Trim.ToUpper = "PASSWORD" Then
                    sClave = (item.Split(CChar("="))(1))
                End If

            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True unless a SqlException occurs; the affected row count is not checked, so a
    ''' statement that touches no rows still returns True. lError and dError are written only on
    ''' failure and are not reset here.
    ''' </summary>
    Public Function sql_EjecutarProcedimientoXTransaccion(ByVal oCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "") As Boolean

        Try

            oCmdEjecutar.Prepare()
            ' A CommandTimeout of 0 means no time limit. Every method that executes a command here
            ' sets it, so a blocked or long query waits indefinitely instead of failing with a
            ' timeout SqlException.
            oCmdEjecutar.CommandTimeout = 0
            Dim iEje As String = oCmdEjecutar.ExecuteNonQuery()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Rewrites the caller's command: parameters are cleared and CommandText replaced by sQuery, so
    ''' sQuery must carry its values in its own text, while the command's connection and transaction
    ''' are reused. Each row's first column is read as SqlXml, and each non-null value is wrapped in
    ''' its own RESPUESTA element.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLTrx(sQuery As String, oCmdEjecutar As SqlCommand,
                                                     Optional ByRef lError As Long = 0,
                                                     Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument

        Try

            ' Both outputs are reset first, so after a successful call lError is 0 even if the
            ' caller passed an earlier error in.
            lError = 0
            dError = ""

            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0
            oCmdEjecutar.CommandType = CommandType.Text

            oDr = oCmdEjecutar.ExecuteReader

            sXml = ""
            ' Precondition: at most one row may carry a non-null XML value. With rows "<a/>" and
            ' "<b/>" the string becomes "<RESPUESTA><a/></RESPUESTA><RESPUESTA><b/></RESPUESTA>",
            ' which has two root elements, and LoadXml then throws an XmlException that the
            ' SqlException handler does not catch.
            While oDr.Read
                If Not oDr.GetSqlXml(0).IsNull Then
                    sXml += "<RESPUESTA>" + oDr.GetSqlXml(0).Value + "</RESPUESTA>"
                End If
            End While

            ' The reader is closed before returning because an open reader keeps the caller's
            ' connection busy and blocks its next command.
            If oDr IsNot Nothing Then
                If Not oDr.IsClosed Then
                    oDr.Close()
                End If
            End If

            ' An empty string means no row held XML, whether there were no rows or only NULLs;
            ' that case is signalled with lError 1 and an empty RESPUESTA document rather than
            ' with a SqlException number.
            If sXml <> "" Then
                xmlDocActual.LoadXml(sXml)
                Return xmlDocActual
            Else
                lError = 1
                dError = "Consulta sin Registros"
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlNombre
            End If

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
            Return xmlNombre
        End Try

    End Function

    ''' <summary>
    ''' Same reading and wrapping as the command overload, including the one-XML-row precondition,
    ''' but on the shared connection, opened here and closed before the result is parsed.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLTrx(sQuery As String,
                                                     Optional ByRef lError As Long = 0,
                                                     Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument

        Try

            lError = 0
            dError = ""

            Dim oComando As SqlCommand
            ' The inner handler catches connection failures such as an unreachable server or a
            ' rejected login; they fill lError and dError the same way as query failures and
            ' return the empty RESPUESTA document.
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch ex As SqlException
                lError = ex.Number
                dError = ex.Message
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlNombre
            End Try

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0

            oDr = oComando.ExecuteReader

            sXml = ""

            While oDr.Read
                If Not oDr.GetSqlXml(0).IsNull Then
                    sXml += "<RESPUESTA>" + oDr.GetSqlXml(0).Value + "</RESPUESTA>"
                End If
            End While

            If oDr IsNot Nothing Then
                If Not oDr.IsClosed Then
                    oDr.Close()
                End If
            End If

            ' Closed as soon as reading ends, before LoadXml, so the document is built with no
            ' connection held.
            oConexion.Close()

            If sXml <> "" Then
                xmlDocActual.LoadXml(sXml)
                Return xmlDocActual
            Else
                lError = 1
                dError = "Consulta sin Registros"
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlNombre
            End If

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
            ' A failure during execution can leave the connection open, so it is closed here to
            ' let the next call on this instance set ConnectionString and open again.
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return xmlNombre
        End Try

    End Function


    ''' <summary>
    ''' Fills a DataSet from the caller's command through SqlDataAdapter, keeping its CommandType
    ''' and parameters. Fill opens a closed connection and closes it afterwards, but leaves an
    ''' already open one open, so commands from crearComando or crearTransaccion stay usable.
    ''' Several result sets become tables named Table, Table1 and so on.
    ''' </summary>
    Public Function sql_SeleccionRegistrosDataSet(oCmdEjecutar As SqlCommand,
                                                  Optional ByRef lError As Long = 0,
                                                  Optional ByRef dError As String = "") As DataSet

        Dim oDataSet As New DataSet

        Try

            oCmdEjecutar.CommandTimeout = 0

            Dim oComando As New SqlDataAdapter(oCmdEjecutar)
            oComando.Fill(oDataSet)


        Catch ex As SqlException
            ' The DataSet is still returned after a SqlException, possibly with no tables, so
            ' failure shows only through lError and dError.
            lError = ex.Number
            dError = ex.Message
        End Try


        Return oDataSet

    End Function

    ''' <summary>
    ''' Forces CommandType.Text, so the caller's command must hold a SQL statement; its parameters
    ''' are kept. A row count below 1 counts as failure: an UPDATE whose WHERE matches nothing
    ''' returns 0, and a batch under SET NOCOUNT ON or a DDL statement returns -1, so both return
    ''' False with lError set to the fixed code below.
    ''' </summary>
    Public Function SQL_EjecutaSentencia(oCmdEjecutar As SqlCommand,
                                                  Optional ByRef lError As Long = 0,
                                                  Optional ByRef dError As String = "") As Boolean

        lError = 0
        dError = ""

        Try

            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.CommandTimeout = 0
            Dim iReg As Integer = oCmdEjecutar.ExecuteNonQuery
            If iReg < 1 Then
                lError = -707070707
                dError = "Numero de filas afectadas 0"
                Return False
            End If

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Opens the shared connection, runs sQuery and closes the connection on both the success and
    ''' the SqlException path. Zero or -1 affected rows set lError to the same fixed code and dError
    ''' to the no-rows message used by the command overload.
    ''' </summary>
    Public Function SQL_EjecutaSentencia(sQuery As String,
                                                  Optional ByRef lError As Long = 0,
                                                  Optional ByRef dError As String = "") As Boolean

        lError = 0
        dError = ""
        Dim bRetorno As Boolean = True

        Try

            oConexion.ConnectionString = sStringConexion
            oConexion.Open()
            Dim oComando As New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0
            Dim iReg As Integer = oComando.ExecuteNonQuery
            If iReg < 1 Then
                lError = -707070707
                dError = "Numero de filas afectadas 0"
                SQL_EjecutaSentencia = False
            End If

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return False
        End Try

        If oConexion.State = ConnectionState.Open Then
            oConexion.Close()
        End If

        Return bRetorno

    End Function

    ''' <summary>
    ''' Reads column 0 of every row as a string and concatenates them before wrapping the whole in
    ''' one RESPUESTA element. Rows "&lt;a&gt;1&lt;/a&gt;" and "&lt;a&gt;2&lt;/a&gt;" give
    ''' "&lt;RESPUESTA&gt;&lt;a&gt;1&lt;/a&gt;&lt;a&gt;2&lt;/a&gt;&lt;/RESPUESTA&gt;", so, unlike
    ''' the SqlXml readers, several rows form one valid document and text split across rows is
    ''' rejoined first.
    ''' </summary>
    Public Function sql_SeleccionRegistros(sQuery As String,
                                                  Optional ByRef lError As Long = 0,
                                                  Optional ByRef dError As String = "") As Xml.XmlDocument

        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument

        Try

            lError = 0
            dError = ""

            Dim oComando As SqlCommand
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch ex As SqlException
                lError = ex.Number
                dError = ex.Message
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlNombre
            End Try

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0

            oDr = oComando.ExecuteReader


            iI = 0
            sXml = ""
            While oDr.Read
                sXml += oDr.GetString(0)
                iI += 1
            End While

            ' iI counts rows read, so any result with rows goes through LoadXml; no rows gives
            ' lError 1 and the empty RESPUESTA document.
            If iI <> 0 Then
                sXml = "<RESPUESTA>" + sXml + "</RESPUESTA>"
                xmlDocActual.LoadXml(sXml)
                sql_SeleccionRegistros = xmlDocActual
            Else
                lError = 1
                dError = "Consulta sin Registros"
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SeleccionRegistros = xmlNombre
            End If

            oDr.Close()

            oConexion.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return xmlNombre
        End Try

    End Function

    ''' <summary>
    ''' Returns column 0 of the first row as text and ignores later rows and columns. A NULL value
    ''' converts to an empty string without touching lError, while no row at all returns "" with
    ''' lError 1, so only lError tells the two cases apart. lError is not cleared on success.
    ''' </summary>
    Public Function sql_SeleccionValor(sQuery As String,
                                           Optional ByRef lError As Long = 0,
                                           Optional ByRef dError As String = "") As String

        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument


        Try

            Dim oComando As SqlCommand
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch ex As SqlException
                lError = ex.Number
                dError = ex.Message
                Return ""
            End Try

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0

            oDr = oComando.ExecuteReader


            iI = 0
            Dim sValor As String
            If oDr.Read() Then
                ' oDr(0) is an Object, and ToString on DBNull gives an empty string, which is how
                ' a NULL value becomes "".
                sValor = oDr(0).ToString()
                iI += 1
            End If

            If iI <> 0 Then
                sql_SeleccionValor = sValor
            Else
                lError = 1
                dError = "No existe registro"
                sql_SeleccionValor = ""
            End If

            oDr.Close()

            oConexion.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' DataTable.Load reads the reader to its end, so the table holds every row and column; an
    ''' empty result gives a table with columns but no rows, and lError is not set for it.
    ''' Connection and query failures return Nothing instead of a table, so callers must test for
    ''' Nothing before use.
    ''' </summary>
    Public Function sql_SeleccionValorDr(sQuery As String,
                                           Optional ByRef lError As Long = 0,
                                           Optional ByRef dError As String = "") As DataTable

        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument
        Dim dt As New DataTable

        Try

            Dim oComando As SqlCommand
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch ex As SqlException
                lError = ex.Number
                dError = ex.Message
                Return Nothing
            End Try

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0

            oDr = oComando.ExecuteReader
            dt.Load(oDr)
            oDr.Close()
            oConexion.Close()
            Return dt

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Runs the caller's command through ExecuteScalar with its CommandType and parameters
    ''' unchanged. The Object result is converted to the String return type on return, so an int 42
    ''' comes back as "42".
    ''' </summary>
    Public Function sql_valorSPQuery(ByVal iCmdEjecutar As SqlCommand,
                                     Optional ByRef lError As Long = 0,
                                     Optional ByRef dError As String = "") As String

        Try

            iCmdEjecutar.CommandTimeout = 0
            ' Returns the first column of the first row, or Nothing when there are no rows or the
            ' value is NULL. On SqlException the function ends without a Return, so it also yields
            ' Nothing.
            Dim oValor As Object = iCmdEjecutar.ExecuteScalar
            If IsDBNull(oValor) Then
                Return Nothing
            End If
            Return oValor

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            ' When the caller's command came from crearComando or crearTransaccion this is that
            ' same connection, so after a failure the command cannot run again until a new
            ' crearComando or crearTransaccion call opens the connection.
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Runs the caller's command and discards the row count. Being a Sub, it shows success only by
    ''' leaving lError and dError as the caller set them. Unlike sql_valorSPQuery it leaves the
    ''' connection open after a SqlException.
    ''' </summary>
    Public Sub sql_EjecutaSPQuery(ByVal iCmdEjecutar As SqlCommand, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "")

        Try

            iCmdEjecutar.CommandTimeout = 0
            iCmdEjecutar.ExecuteNonQuery()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Concatenates column 0 of all rows, read as strings, inside one RESPUESTA root. No rows
    ''' return "&lt;RESPUESTA/&gt;" with lError untouched, so an empty result looks like success.
    ''' The caller's connection is not closed here.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLExplicitCO(oCmdEjecutar As SqlCommand,
                                                          Optional ByRef lError As Long = 0,
                                                          Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXmlExp As String = ""
        Dim xmlDoc As New Xml.XmlDocument

        Try

            oCmdEjecutar.CommandTimeout = 0
            oDr = oCmdEjecutar.ExecuteReader


            iI = 0
            While oDr.Read
                sXmlExp += oDr.GetString(0)
                iI += 1
            End While

            If iI <> 0 Then

                xmlDoc.LoadXml("<RESPUESTA>" + sXmlExp + "</RESPUESTA>")
                sql_SeleccionRegistrosXMLExplicitCO = xmlDoc

            Else

                xmlDoc.LoadXml("<RESPUESTA/>")

            End If

            oDr.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlDoc.LoadXml("<RESPUESTA></RESPUESTA>")
            Return xmlDoc
        End Try

        Return xmlDoc

    End Function

    ''' <summary>
    ''' ExecuteXmlReader expects the command to return XML, such as a FOR XML query. The document
    ''' loads that stream as it is, with no RESPUESTA wrapper, so the result must have exactly one
    ''' top-level element; otherwise Load throws an XmlException that is not caught. Only a
    ''' SqlException yields the empty RESPUESTA document.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLExplicitV2(oCmdEjecutar As SqlCommand,
                                                        Optional ByRef lError As Long = 0,
                                                        Optional ByRef dError As String = "",
                                                        Optional ByVal bGetXml As Boolean = False,
                                                        Optional ByVal bTrx As Boolean = False) As Xml.XmlDocument

        Dim iI As Integer
        Dim sXmlExp As String = ""
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDocument

        Dim reader As System.Xml.XmlReader = Nothing

        Dim sXMLResults As String = ""

        Try

            'Execute query.
            oCmdEjecutar.CommandTimeout = 0
            reader = oCmdEjecutar.ExecuteXmlReader()

            'Add the record to the XmlDocument.
            xmlDoc.Load(reader)

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlDoc.LoadXml("<RESPUESTA></RESPUESTA>")
        Finally
            'Close the reader.
            If reader IsNot Nothing Then
                ' Runs whether or not Load succeeded, so the XmlReader is closed before the caller
                ' reuses its connection.
                reader.Close()
            End If
        End Try

        Return xmlDoc

    End Function

    ''' <summary>
    ''' Runs oCmdEjecutarx and returns its rows as a JObject. Each row becomes an object keyed by
    ''' column name, and all rows go into an array under "results": two rows of columns Id and Name
    ''' give {"results":[{"Id":1,"Name":"a"},{"Id":2,"Name":"b"}]}. No rows return {} with no
    ''' "results" key, and a SqlException adds an "error" property holding the message.
    ''' </summary>
    Public Function sql_SeleccionRegistrosJSONExplicit(oCmdEjecutar As SqlCommand, oCmdEjecutarx As SqlCommand,
                                                       Optional ByRef lError As Long = 0,
                                                       Optional ByRef dError As String = "",
                                                       Optional ByVal bTrx As Boolean = False) As JObject

        Dim iI As Integer
        Dim sXmlExp As String = ""
        Dim sXml As String
        Dim json As String = ""
        Dim obj As New JObject


        Try

            'Ejecuta el Select dinámico
            oCmdEjecutarx.CommandTimeout = 0

            Using reader As SqlDataReader = oCmdEjecutarx.ExecuteReader

                If reader.HasRows Then

                    Dim arr As JArray = New JArray
                    Dim jTempObj As JObject
                    While reader.Read()

                        'Para cada campo valorado creamos un pares clave valor usando el nombre del campo y su valor
                        jTempObj = New JObject

                        For lCont As Integer = 0 To reader.FieldCount - 1
                            ' Two columns with the same name make JObject.Add throw
                            ' ArgumentException, which is not caught, so such columns need
                            ' distinct aliases in the query.
                            jTempObj.Add(reader.GetName(lCont), JToken.FromObject(reader.GetValue(lCont)))
                        Next

                        arr.Add(jTempObj)

                    End While

                    'Añadimos el Json Array con todos los registros en el objeto principal
                    obj.Add("results", arr)

                End If

            End Using

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            obj.Add("error", ex.Message)

            'Si hay transacción se hace Rollback
            If bTrx AndAlso oCmdEjecutar.Transaction IsNot Nothing Then
                ' The rollback uses the transaction of oCmdEjecutar, not of oCmdEjecutarx that ran
                ' the query. It happens only when bTrx is True and that command carries a
                ' transaction, such as one from crearTransaccion.
                oCmdEjecutar.Transaction.Rollback()
            End If

        End Try

        Return obj

    End Function

    ''' <summary>
    ''' Opens the shared connection, runs sQuery through ExecuteXmlReader and loads the stream as it
    ''' is, with the same single-root requirement as sql_SeleccionRegistrosXMLExplicitV2. A failure
    ''' to open reaches the same handler as a query failure, and lError and dError are not reset.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLV2(sQuery As String,
                                                Optional ByRef lError As Long = 0,
                                                Optional ByRef dError As String = "") As Xml.XmlDocument

        Dim oComando As SqlCommand
        Dim reader As System.Xml.XmlReader = Nothing
        Dim xmlDoc As New Xml.XmlDocument

        Try

            oConexion.ConnectionString = sStringConexion
            oConexion.Open()

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0
            reader = oComando.ExecuteXmlReader()
            xmlDoc.Load(reader)
            oConexion.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlDoc.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
        Finally

            'Close the reader.
            If reader IsNot Nothing Then
                reader.Close()
            End If

        End Try

        Return xmlDoc

    End Function

    ''' <summary>
    ''' bGetXml selects how rows are read. True reads column 0 as SqlXml and keeps only the last
    ''' non-null value, because it assigns rather than appends; False appends the strings of all
    ''' non-null rows. Rows "&lt;a/&gt;" and "&lt;b/&gt;" give
    ''' "&lt;RESPUESTA&gt;&lt;b/&gt;&lt;/RESPUESTA&gt;" with bGetXml and
    ''' "&lt;RESPUESTA&gt;&lt;a/&gt;&lt;b/&gt;&lt;/RESPUESTA&gt;" without it.
    ''' </summary>
    <Obsolete("Esta funcion es obsoleta, por favor usar sql_SeleccionRegistrosXMLExplicitV2, para usar esta debe enviarse el root RESPUESTA desde SP.")>
    Public Function sql_SeleccionRegistrosXMLExplicit(oCmdEjecutar As SqlCommand,
                                                      Optional ByRef lError As Long = 0,
                                                      Optional ByRef dError As String = "",
                                                      Optional ByVal bGetXml As Boolean = False,
                                                      Optional ByVal bTrx As Boolean = False) As Xml.XmlDocument
        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXmlExp As String = ""
        Dim xmlDoc As New Xml.XmlDocument

        Try

            oCmdEjecutar.CommandTimeout = 0
            oDr = oCmdEjecutar.ExecuteReader

            'Paso los Registros al Xml
            iI = 0
            If bGetXml Then
                'Para Lectura en campos de tipo XML sin modificarlo
                While oDr.Read
                    If Not oDr.GetSqlXml(0).IsNull Then
                        sXmlExp = oDr.GetSqlXml(0).Value
                        iI += 1
                    End If
                End While
            Else
                'Para Lectura de campos que se han formateado en el SP 
                While oDr.Read
                    If Not oDr.IsDBNull(0) Then
                        sXmlExp += oDr.GetString(0)
                        iI += 1
                    End If
                End While
            End If

            ' iI counts only non-null values, so a result made only of NULLs is treated like no
            ' rows and returns "<RESPUESTA/>" without touching lError.
            If iI <> 0 Then

                xmlDoc.LoadXml("<RESPUESTA>" + sXmlExp + "</RESPUESTA>")
                Return xmlDoc

            Else

                xmlDoc.LoadXml("<RESPUESTA/>")

            End If


        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlDoc.LoadXml("<RESPUESTA></RESPUESTA>")
            Return xmlDoc

        Finally
            ' The reader is closed on every path. The caller's connection itself stays open.
            If oDr IsNot Nothing Then
                oDr.Close()
            End If
        End Try


        Return xmlDoc

    End Function


    ''' <summary>
    ''' Reads on the shared connection the way the command overload reads with bGetXml False: it
    ''' concatenates the non-null strings of column 0 into one RESPUESTA root and returns
    ''' "&lt;RESPUESTA/&gt;" when no row had a value. Reader and connection are closed on success.
    ''' </summary>
    Public Function sql_SeleccionRegistrosXMLExplicit(sQuery As String,
                                                         Optional ByRef lError As Long = 0,
                                                         Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXmlExp As String = ""
        Dim xmlDoc As New Xml.XmlDocument

        Try

            Dim oComando As SqlCommand
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch ex As SqlException
                lError = ex.Number
                dError = ex.Message
                xmlDoc.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlDoc
            End Try

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0

            oDr = oComando.ExecuteReader


            iI = 0
            While oDr.Read
                If Not oDr.IsDBNull(0) Then
                    sXmlExp += oDr.GetString(0)
                    iI += 1
                End If
            End While

            If iI <> 0 Then

                xmlDoc.LoadXml("<RESPUESTA>" + sXmlExp + "</RESPUESTA>")
                sql_SeleccionRegistrosXMLExplicit = xmlDoc

            Else

                xmlDoc.LoadXml("<RESPUESTA/>")

            End If

            oDr.Close()

            oConexion.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlDoc.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return xmlDoc
        End Try

        Return xmlDoc

    End Function

    ''' <summary>
    ''' Wraps each non-null SqlXml row in its own RESPUESTA element, like
    ''' sql_SeleccionRegistrosXMLTrx, so the same one-XML-row precondition applies. The connection
    ''' is closed after the document is built.
    ''' </summary>
    <Obsolete("Esta funcion es obsoleta, por favor usar sql_SeleccionRegistrosXMLV2, para usar esta debe enviarse el root RESPUESTA desde SP.")>
    Public Function sql_SeleccionRegistrosXML(sQuery As String,
                                                     Optional ByRef lError As Long = 0,
                                                     Optional ByRef dError As String = "") As Xml.XmlDocument
        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument

        Try

            lError = 0
            dError = ""

            Dim oComando As SqlCommand
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch ex As SqlException
                lError = ex.Number
                dError = ex.Message
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlNombre
            End Try

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0

            oDr = oComando.ExecuteReader

            sXml = ""

            While oDr.Read
                If Not oDr.GetSqlXml(0).IsNull Then
                    sXml += "<RESPUESTA>" + oDr.GetSqlXml(0).Value + "</RESPUESTA>"
                End If
            End While

            If oDr IsNot Nothing Then
                If Not oDr.IsClosed Then
                    oDr.Close()
                End If
            End If

            If sXml <> "" Then
                xmlDocActual.LoadXml(sXml)
                sql_SeleccionRegistrosXML = xmlDocActual
            Else
                lError = 1
                dError = "Consulta sin Registros"
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SeleccionRegistrosXML = xmlNombre
            End If

            oConexion.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return xmlNombre
        End Try

    End Function


    ''' <summary>
    ''' Turns every row into a row element whose attributes are named by column position, with
    ''' column names ignored. A row (5, NULL, "a&amp;b") becomes &lt;row  Col0="5"  Col1="0"
    ''' Col2="a&amp;amp;b" /&gt;, so a NULL and a real 0 look the same to the reader of the
    ''' document.
    ''' </summary>
    Public Function sql_SP(sQuery As String,
                                                    Optional ByRef lError As Long = 0,
                                                    Optional ByRef dError As String = "") As Xml.XmlDocument

        Dim oDr As SqlClient.SqlDataReader
        Dim iJ As Integer
        Dim iI As Integer
        Dim sXml, sXmlExp As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument


        Try

            lError = 0
            dError = ""

            Dim oComando As SqlCommand
            Try
                oConexion.ConnectionString = sStringConexion
                oConexion.Open()
            Catch ex As SqlException
                lError = ex.Number
                dError = ex.Message
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlNombre
            End Try

            oComando = New SqlCommand
            oComando.Connection = oConexion
            oComando.CommandText = sQuery
            oComando.Prepare()
            oComando.CommandTimeout = 0

            oDr = oComando.ExecuteReader


            iI = 0
            While oDr.Read
                ' sXmlExp starts as Nothing, and VB string concatenation treats Nothing as an
                ' empty string, so the first append needs no initialisation.
                sXmlExp += "<row "
                For iJ = 0 To oDr.FieldCount() - 1
                    If IsDBNull(oDr(iJ)) Then
                        sXmlExp += " Col" & iJ & "=" & Chr(34) & "0" & Chr(34) & " "
                    Else
                        ' CStr formats numbers and dates with the current culture, and
                        ' SecurityElement.Escape turns <, >, &, " and ' into entities, which lets
                        ' any text stand inside the quoted attribute.
                        sXmlExp += " Col" & iJ & "=" & Chr(34) & System.Security.SecurityElement.Escape(CStr(oDr(iJ))) & Chr(34) & " "
                    End If
                Next
                sXmlExp += "/>"
                iI += 1
            End While

            If iI <> 0 Then

                sXml = "<RESPUESTA>" + sXmlExp + "</RESPUESTA>"

                xmlDocActual.LoadXml(sXml)
                sql_SP = xmlDocActual

            Else

                lError = 1
                dError = "Consulta sin Registros"
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SP = xmlNombre
            End If

            oDr.Close()

            oConexion.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
            End If
            Return xmlNombre
        End Try

    End Function


    ''' <summary>
    ''' Sets sQuery as text on the caller's command and runs it, with the same below-1 row-count
    ''' check and fixed error code as the other overloads. The connection and any transaction stay
    ''' with the caller.
    ''' </summary>
    Public Function SQL_EjecutaSentencia(sQuery As String,
                                                  oCmdEjecutar As SqlCommand,
                                                  Optional ByRef lError As Long = 0,
                                                  Optional ByRef dError As String = "") As Boolean

        lError = 0
        dError = ""
        Dim bRetorno As Boolean = True

        Try

            oCmdEjecutar.CommandType = CommandType.Text
            ' The parameters already on the command go with sQuery: its callers add them first
            ' (by value, so the command is not prepared).
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.CommandTimeout = 0
            Dim iReg As Integer = oCmdEjecutar.ExecuteNonQuery
            If iReg < 1 Then
                lError = -707070707
                dError = "Numero de filas afectadas 0"
                SQL_EjecutaSentencia = False
            End If

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return False
        End Try

        Return bRetorno

    End Function

    ''' <summary>
    ''' Same first-row, first-column reading as the sQuery overload, but on the caller's command.
    ''' Its parameters are kept, so sQuery may refer to them, and CommandType is left as it is. The
    ''' connection is not closed.
    ''' </summary>
    Public Function sql_SeleccionValor(sQuery As String,
                                           oCmdEjecutar As SqlCommand,
                                           Optional ByRef lError As Long = 0,
                                           Optional ByRef dError As String = "") As String

        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument


        Try

            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.CommandTimeout = 0
            oDr = oCmdEjecutar.ExecuteReader


            iI = 0
            Dim sValor As String
            If oDr.Read() Then
                sValor = oDr(0).ToString()
                iI += 1
            End If


            If iI <> 0 Then
                sql_SeleccionValor = sValor
            Else
                lError = 1
                dError = "No existe registro"
                sql_SeleccionValor = ""
            End If

            oDr.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Ends the work started with crearComando or crearTransaccion. Closing a SqlConnection rolls
    ''' back any transaction not yet committed, so a commit must come first. Afterwards the sQuery
    ''' overloads can open the connection again.
    ''' </summary>
    Public Sub closeConnection()

        If oConexion.State = ConnectionState.Open Then
            oConexion.Close()
        End If

    End Sub

    ''' <summary>
    ''' Keeps the caller's parameters and replaces the text with sQuery. Column 0 of all rows is
    ''' concatenated into one RESPUESTA root, and no rows give lError 1 with the empty document.
    ''' </summary>
    Public Function sql_SeleccionRegistros(sQuery As String,
                                           oCmdEjecutar As SqlCommand,
                                           Optional ByRef lError As Long = 0,
                                           Optional ByRef dError As String = "") As Xml.XmlDocument

        Dim oDr As SqlClient.SqlDataReader

        Dim iI As Integer
        Dim sXml As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument


        Try

            lError = 0
            dError = ""


            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.CommandTimeout = 0

            oDr = oCmdEjecutar.ExecuteReader

            iI = 0
            Dim sXmlExp As String
            While oDr.Read
                sXmlExp += oDr.GetString(0)
                iI += 1
            End While

            If iI <> 0 Then
                sXml = "<RESPUESTA>" + sXmlExp + "</RESPUESTA>"
                xmlDocActual.LoadXml(sXml)
                sql_SeleccionRegistros = xmlDocActual
            Else
                lError = 1
                dError = "Consulta sin Registros"
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                sql_SeleccionRegistros = xmlNombre
            End If

            oDr.Close()

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
            Return xmlNombre
        End Try

    End Function

    ''' <summary>
    ''' Crea el comando a ser usado luego en los método Select
    ''' </summary>
    Public Function crearComando(Optional ByRef lError As Long = 0,
                                 Optional ByRef dError As String = "") As SqlCommand
        ' Opens the shared connection and returns a new command bound to it, for use with the
        ' SqlCommand overloads. The connection stays open until closeConnection. Calling this
        ' while it is already open makes Open throw InvalidOperationException, which is not
        ' caught, while a SqlException returns Nothing with lError and dError set.
        Dim oComando As New SqlCommand

        Try
            oConexion.ConnectionString = sStringConexion
            oConexion.Open()

            oComando.Connection = oConexion

            Return oComando
        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like crearComando, but also starts a ReadCommitted transaction and attaches it to the
    ''' command. The caller commits or rolls back through the command's Transaction property. While
    ''' that transaction is pending, SqlClient throws InvalidOperationException for any command on
    ''' this connection that does not carry it.
    ''' </summary>
    Public Function crearTransaccion(Optional ByRef lError As Long = 0,
                                     Optional ByRef dError As String = "") As SqlCommand
        Dim oComando As New SqlCommand

        Try
            oConexion.ConnectionString = sStringConexion
            oConexion.Open()

            Dim oTrx As SqlTransaction = oConexion.BeginTransaction(IsolationLevel.ReadCommitted)
            oComando.Connection = oConexion
            oComando.Transaction = oTrx

            Return oComando
        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears the caller's parameters, forces CommandType.Text and prepares sQuery before running
    ''' it, then builds the same positional Col attributes as the sQuery overload. The connection
    ''' and any transaction stay open for the caller.
    ''' </summary>
    Public Function sql_SP(sQuery As String,
                                                    oCmdEjecutar As SqlCommand,
                                                    Optional ByRef lError As Long = 0,
                                                    Optional ByRef dError As String = "") As Xml.XmlDocument

        Dim oDr As SqlClient.SqlDataReader
        Dim iJ As Integer
        Dim iI As Integer
        Dim sXml, sXmlExp As String
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlDocActual As New Xml.XmlDataDocument
        Dim xmlNombre As New Xml.XmlDocument


        Try

            lError = 0
            dError = ""

            oCmdEjecutar.CommandType = CommandType.Text
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandText = sQuery
            oCmdEjecutar.Prepare()
            oCmdEjecutar.CommandTimeout = 0

            oDr = oCmdEjecutar.ExecuteReader


            iI = 0
            While oDr.Read
                sXmlExp += "<row "
                For iJ = 0 To oDr.FieldCount() - 1
                    If IsDBNull(oDr(iJ)) Then
                        sXmlExp += " Col" & iJ & "=" & Chr(34) & "0" & Chr(34) & " "
                    Else
                        sXmlExp += " Col" & iJ & "=" & Chr(34) & System.Security.SecurityElement.Escape(CStr(oDr(iJ))) & Chr(34) & " "
                    End If
                Next
                sXmlExp += "/>"
                iI += 1
            End While

            If iI <> 0 Then

                sXml = "<RESPUESTA>" + sXmlExp + "</RESPUESTA>"

                xmlDocActual.LoadXml(sXml)
                Return xmlDocActual

            Else

                lError = 1
                dError = "Consulta sin Registros"
                xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
                Return xmlNombre
            End If

        Catch ex As SqlException
            lError = ex.Number
            dError = ex.Message
            xmlNombre.LoadXml("<RESPUESTA></RESPUESTA>")
            Return xmlNombre
        Finally
            ' oDr is still Nothing when the failure comes before ExecuteReader returns, hence the
            ' check before closing.
            If oDr IsNot Nothing Then
                oDr.Close()
            End If
        End Try

    End Function

End Class
