Imports System.Configuration
Imports System.Reflection

' Under Mono, the first SOAP client built in a process hands the configuration over to System.Web,
' which, outside a web app, no longer reads this test assembly's App.config (appSettings come back
' empty). The tests that reach a SOAP client call this first: it lets System.Web take over once
' and then puts the assembly's configuration back. While it does, no other test may read a setting,
' so this assembly's tests run one at a time.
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
