Imports System.Configuration
Imports System.Reflection

' Under Mono, the first SOAP client built in a process (Caja's SMS client, which the batch runner
' reaches) hands the configuration over to System.Web, which no longer reads this test assembly's
' App.config. As RenveRex's tests do, the runner's test lets it take over once and puts the
' assembly's configuration back; meanwhile no other test may read a setting.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module ConfiguracionMono

    Private gbHecho As Boolean

    Friend Sub ConservarAppSettings()
        If gbHecho Then Return
        Dim oCampo As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim oOriginal As Object = oCampo.GetValue(Nothing)
        Dim oCliente As New RenveRex.CsSmppWebService("http://127.0.0.1:8131/contactosolutions/")
        oCampo.SetValue(Nothing, oOriginal)
        gbHecho = True
    End Sub

End Module
