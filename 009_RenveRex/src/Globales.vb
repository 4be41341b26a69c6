' Process-wide shared instance, created once through GetInstance. Construction reads the SQLSTR
' setting and caches four XML sets from the database: transactions, two category trees built from
' PUC1, and error texts. It also builds a fixed Operaciones table in memory. After that the
' instance serves these cached documents, two counters that change under the same mutex as
' creation, an error-response builder that reads the cached error texts, and a number format
' string.
Imports System.Configuration
Imports System.IO
Imports System.Xml

Public Class Globales

    ''' <summary>
    ''' This one mutex guards both the creation of the instance and every counter change. It can be
    ''' entered again by the thread that already holds it.
    ''' </summary>
    Private Shared _mu As New Threading.Mutex
    Private Shared _globales As Globales

    Private gsConexion As String
    ''' <summary>
    ''' Both counters start at 0 in the constructor. Only the increment and decrement methods below
    ''' change them.
    ''' </summary>
    Private con1 As Integer
    Private con2 As Integer
    Private gxTransacciones As XmlDocument
    Private gxCategorias As XmlDocument
    Private gxOperaciones As XmlDocument
    Private gxCategorias2 As XmlDocument
    Private gxErrores As XmlDocument
    Private sDecimales As String

    Public ReadOnly Property Categorias() As XmlDocument
        Get
            Return gxCategorias
        End Get
    End Property

    Public ReadOnly Property Operaciones() As XmlDocument
        Get
            Return gxOperaciones
        End Get
    End Property

    Public ReadOnly Property Categorias2() As XmlDocument
        Get
            Return gxCategorias2
        End Get
    End Property

    ''' <summary>
    ''' The constructor is private, so instances come only from GetInstance. The connection string
    ''' must be read before the three loaders, because they all use it. If SQLSTR is missing,
    ''' AppSettings returns Nothing and ToString throws.
    ''' </summary>
    Private Sub New()

        gxOperaciones = New XmlDocument

        gsConexion = ConfigurationManager.AppSettings("SQLSTR").ToString

        CargaTrx()
        CargaCategorias()
        CargaErrores()

        Dim sBuffer As String

        ' Thirteen fixed rows, each keyed by an O and D pair, with Op1 and Op2 letters. A pair not
        ' listed, for example O=1 with D=3, has no row.
        sBuffer = ""
        sBuffer = sBuffer & "<Operaciones>"
        sBuffer = sBuffer & "<Operacion O=""1"" D=""1"" Op1=""R"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""1"" D=""2"" Op1=""R"" Op2=""R"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""1"" D=""5"" Op1=""R"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""1"" D=""4"" Op1=""S"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""2"" D=""1"" Op1=""S"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""2"" D=""2"" Op1=""S"" Op2=""R"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""2"" D=""5"" Op1=""S"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""4"" D=""1"" Op1=""S"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""4"" D=""2"" Op1=""S"" Op2=""R"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""4"" D=""5"" Op1=""S"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""5"" D=""1"" Op1=""S"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""5"" D=""2"" Op1=""S"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "<Operacion O=""5"" D=""5"" Op1=""R"" Op2=""S"" ></Operacion>"
        sBuffer = sBuffer & "</Operaciones>"

        gxOperaciones.LoadXml(sBuffer)
        con1 = 0
        con2 = 0
        ' The custom format "##0" prints a whole number with at least one digit. For example,
        ' 1234.6 becomes "1235" and 0 becomes "0".
        sDecimales = "##0"
    End Sub

    Public Function test() As String
        Dim s As String
        ' GetEnvironmentVariable returns Nothing when RoleRoot is not defined.
        s = System.Environment.GetEnvironmentVariable("RoleRoot")
        Return s
    End Function

    Private Function CargaCategorias() As Boolean

        Dim oGsql As GSQL = New GSQL(gsConexion)
        ' FOR XML EXPLICIT nests rows using the tag and parent columns. A column named
        ' [Cuenta!2!Codigo] becomes the Codigo attribute of element Cuenta at tag 2. Rows must be
        ' ordered by clase and then cuenta so that each Cuenta follows its Clase. CodCompleto
        ' joins the trimmed codes, so clase "1 " with cuenta "05" gives "105".
        Dim sqlstr As String = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre], "
        sqlstr = sqlstr & " Cuenta as [Cuenta!2!Codigo], rtrim(clase) + rtrim(cuenta) as [Cuenta!2!CodCompleto], Descripcion as [Cuenta!2!Nombre] "
        sqlstr = sqlstr & "  from PUC1 where Nombre = 'PERSONAL' order by clase,  cuenta for xml EXPLICIT"
        gxCategorias = oGsql.sql_SeleccionRegistros(sqlstr, 0, "")

        ' The SFD tree has four levels: Clase, Grupo, Cuenta and SubCuenta. Each CodCompleto
        ' appends the trimmed code of its level to its parent's code. For example, 1, 1, 05 and 05
        ' give "1", "11", "1105" and "110505".
        sqlstr = "Select Nivel as tag, pre as parent, Clase as [Clase!1!Codigo], Descripcion as [Clase!1!Nombre], rtrim(clase)  as [Clase!1!CodCompleto], "
        sqlstr = sqlstr & "Grupo as [Grupo!2!Codigo], Descripcion as [Grupo!2!Nombre], rtrim(clase) +rtrim(grupo) as [Grupo!2!CodCompleto], "
        sqlstr = sqlstr & " Cuenta as [Cuenta!3!Codigo], rtrim(clase) +rtrim(grupo) + rtrim(cuenta) as [Cuenta!3!CodCompleto], Descripcion as [Cuenta!3!Nombre], "
        sqlstr = sqlstr & "SubCuenta as [SubCuenta!4!Codigo], rtrim(clase) +rtrim(grupo) + rtrim(cuenta) + + rtrim(subcuenta) as [SubCuenta!4!CodCompleto], Descripcion as [SubCuenta!4!Nombre]"
        sqlstr = sqlstr & " from PUC1 where Nombre = 'SFD' order by clase, grupo, cuenta, subcuenta for xml EXPLICIT"
        gxCategorias2 = oGsql.sql_SeleccionRegistros(sqlstr, 0, "")
    End Function

    Private Function CargaErrores() As Boolean
        Dim oGsql As GSQL = New GSQL(gsConexion)
        Dim sqlstr As String = "Select * from Errores for xml auto"
        gxErrores = oGsql.sql_SeleccionRegistros(sqlstr, 0, "")
    End Function


    Private Function CargaTrx() As Boolean
        Dim oGsql As GSQL = New GSQL(gsConexion)
        Dim sqlstr As String = "Select * from trx for xml auto"
        gxTransacciones = oGsql.sql_SeleccionRegistros(sqlstr, 0, "")

    End Function

    ''' <summary>
    ''' The null check and the creation both happen inside the mutex, so concurrent first callers
    ''' build only one instance. The first caller waits for all the database loads. If the
    ''' constructor throws, _globales stays Nothing and the next call tries again.
    ''' </summary>
    Public Shared Function GetInstance() As Globales
        _mu.WaitOne()
        Try
            If _globales Is Nothing Then
                _globales = New Globales()
            End If
        Finally
            _mu.ReleaseMutex()
        End Try
        Return _globales
    End Function

    ''' <summary>
    ''' The read-modify-write runs under the mutex so that concurrent calls do not lose updates. The
    ''' Finally block releases the mutex even if an exception is thrown.
    ''' </summary>
    Public Sub incrementeCont1()
        _mu.WaitOne()
        Try
            con1 = con1 + 1
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub

    Public Sub decrementeCont1()
        _mu.WaitOne()
        Try
            con1 = con1 - 1
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub

    Public Sub incrementeCont2()
        _mu.WaitOne()
        Try
            con2 = con2 + 1
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub

    Public Sub decrementeCont2()
        _mu.WaitOne()
        Try
            con2 = con2 - 1
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub

    Public Function valorCont1() As Integer
        Return con1
    End Function

    Public Function valorCont2() As Integer
        Return con2
    End Function

    ''' <summary>
    ''' Looks up the description for isCodigo among the cached Errores rows under a RESPUESTA root.
    ''' isCodigo is concatenated into XML unescaped; the description and isDescTecnica are escaped
    ''' before they are placed in the XML.
    ''' </summary>
    Public Function ArmarRtaError(ByVal isCodigo As String, Optional ByVal isDescTecnica As String = "") As XmlDocument
        Dim adminxml As AdminXml = New AdminXml(gxErrores)
        Dim isTexto As String
        Dim xmlError As XmlDocument
        xmlError = New XmlDocument

        isTexto = adminxml.XmlTraerValorAtributo("/RESPUESTA/Errores[@CodError='" & isCodigo & "']", "Descripcion", False)

        ' The response has the form RESPUESTA with ERROR, DESCRIPCION and TECNICA children.
        ' SecurityElement.Escape turns characters such as < and & into entities, so "a<b" is
        ' stored as "a&lt;b".
        xmlError.LoadXml("<RESPUESTA><ERROR>" & isCodigo & "</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(isTexto) & _
                         "</DESCRIPCION><TECNICA>" & System.Security.SecurityElement.Escape(isDescTecnica) & "</TECNICA></RESPUESTA>")

        Return xmlError
    End Function


    Public Function LogAplicacion(ByVal Nivel As Integer, ByVal Funcion As String, ByVal Detalle As String) As Object
        Dim Log As String
        Try
            ' The line has the day abbreviation in brackets, then year/month/day, then time to
            ' milliseconds. It is followed by the function name and the detail, separated by " |
            ' ". The day name follows the current culture.
            Dim sFecha As String = "[" & Format(Now, "ddd") & "]-" & Format(Now, "yyyy/MM/dd")
            Dim sHora As String = Format(Now, "HH:mm:ss.fff")
            Dim sFuncion As String = Funcion
            ' The name is padded or cut to exactly 20 characters. "Lista" gets 15 trailing spaces,
            ' and a 25-character name keeps only its first 20.
            sFuncion = Left(sFuncion & Space(20), 20)
            Log = sFecha & " | " & sHora & " | " & sFuncion & " | " & Detalle & " |"
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Appends the text and a newline to a trace file. If the storage reports "trace\Trace.txt",
    ''' the location it returns replaces the default path. FileMode.Append creates the file when it
    ''' is missing. Any error closes the stream and is swallowed.
    ''' </summary>
    Private Function escribetrace(ByVal pi_sdato As String) As Boolean
        Dim ABSStorage As ElraZo.ABSStorage
        Dim sLocation As String = String.Empty
        ABSStorage = New Storage().getStorage()

        Dim fs As FileStream
        Try
            Dim spath As String = "c:\Desarrollo\Trace.txt"
            Dim bits() As Byte

            If ABSStorage.existe("trace\Trace.txt", sLocation) = True Then spath = sLocation

            fs = File.Open(spath, FileMode.Append)
            pi_sdato = pi_sdato & vbNewLine
            bits = System.Text.Encoding.Default.GetBytes(pi_sdato)

            fs.Write(bits, 0, pi_sdato.Length)

            fs.Close()

            bits = Nothing
        Catch
            Try
                fs.Close()
            Catch
            End Try
        End Try

    End Function


    Public Function valorTransacciones() As XmlDocument

    End Function

    ''' <summary>
    ''' Returns the "##0" format set in the constructor.
    ''' </summary>
    Public Function ValorDecimales() As String

        Return sDecimales

    End Function

    Public Function valorTablasColumnas() As XmlDocument

    End Function

    Protected Sub Dispose(ByVal disposing As Boolean)
    End Sub

End Class
