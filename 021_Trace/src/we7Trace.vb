Imports System.Configuration
Imports System.IO

''' <summary>
''' Traza de la aplicación: cada llamada a escribir añade una línea al archivo del día en la carpeta
''' que indica el setting PathArchivoTrace (sin ese setting no se escribe nada).
''' setsNTrace da nombre al archivo de la traza del hilo actual hasta endTrace.
''' </summary>
Public Class we7Trace

    Private Shared ReadOnly _instancia As New we7Trace
    ' Las apps del host (otros AppDomain del proceso) escriben el mismo archivo del día y Mono no añade al final de forma
    ' atómica: un Mutex con nombre, que es del proceso y no del AppDomain, hace que escriban una tras otra.
    Private Shared ReadOnly _bloqueo As New Threading.Mutex(False, "we7Trace")
    <ThreadStatic> Private Shared _nombreTrace As String

    Public Shared ReadOnly Property GetInstance() As we7Trace
        Get
            Return _instancia
        End Get
    End Property

    Public Sub setsNTrace(ByVal sNombreTrace As String)
        _nombreTrace = sNombreTrace
    End Sub

    Public Sub endTrace()
        _nombreTrace = Nothing
    End Sub

    Public Sub escribir(ByVal nivel As Object, ByVal origen As String, ByVal mensaje As String)
        Dim sCarpeta As String = ConfigurationManager.AppSettings("PathArchivoTrace")
        If String.IsNullOrEmpty(sCarpeta) Then Return
        Dim sNombre As String = If(String.IsNullOrEmpty(_nombreTrace), "Trace", _nombreTrace)
        Dim sArchivo As String = Path.Combine(sCarpeta, sNombre & "-" & Date.Now.ToString("yyyyMMdd") & ".txt")
        Dim sLinea As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & Convert.ToString(nivel) & vbTab & origen & vbTab & mensaje & Environment.NewLine
        _bloqueo.WaitOne()
        Try
            Directory.CreateDirectory(sCarpeta)
            Using oArchivo As New StreamWriter(New FileStream(sArchivo, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                oArchivo.Write(sLinea)
            End Using
        Finally
            _bloqueo.ReleaseMutex()
        End Try
    End Sub

    Public Enum EnuTrace As UShort
        Fatal = 0
        I = 1
    End Enum

    Public Enum TraceLevel
        INFO = 1
    End Enum

    Public Enum NIVEL
        Informacion = 1
        CICLO = 2
        BAJO = 3
    End Enum

    Public Enum enumNivel
        [ERROR] = 0
        TRACE = 1
        DEBUG = 2
    End Enum

    Public Enum nivelTrace
        INFO = 1
    End Enum

    Public Enum Niveles
        Fundamental = 1
    End Enum

End Class
