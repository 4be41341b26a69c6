Imports System.IO
Imports Trace

''' <summary>
''' we7Trace writes each line to the day's file in the PathArchivoTrace folder (App.config).
''' </summary>
Public Class we7TraceTests

    Private Shared Function archivo(sNombre As String) As String
        Return Path.Combine("trace-tests", sNombre & "-" & Date.Now.ToString("yyyyMMdd") & ".txt")
    End Function

    <Fact>
    Public Sub Escribir_AddsLineWithLevelSourceAndMessage()
        we7Trace.GetInstance.escribir(we7Trace.nivelTrace.INFO, "Cotizar", "XML RESPUESTA: ok")
        we7Trace.GetInstance.escribir(0, "Cotizar", "Salio")

        Dim lineas = File.ReadAllLines(archivo("Trace"))
        Assert.EndsWith(vbTab & "INFO" & vbTab & "Cotizar" & vbTab & "XML RESPUESTA: ok", lineas(lineas.Length - 2))
        Assert.EndsWith(vbTab & "0" & vbTab & "Cotizar" & vbTab & "Salio", lineas(lineas.Length - 1))
    End Sub

    <Fact>
    Public Sub SetsNTrace_WritesToNamedFileUntilEndTrace()
        we7Trace.GetInstance.setsNTrace("Trace-Causar")
        we7Trace.GetInstance.escribir(1, "causar", "dentro")
        we7Trace.GetInstance.endTrace()
        we7Trace.GetInstance.escribir(1, "causar", "fuera")

        Assert.Contains(File.ReadAllLines(archivo("Trace-Causar")), Function(l) l.EndsWith("causar" & vbTab & "dentro"))
        Assert.DoesNotContain(File.ReadAllLines(archivo("Trace-Causar")), Function(l) l.EndsWith("causar" & vbTab & "fuera"))
        Assert.Contains(File.ReadAllLines(archivo("Trace")), Function(l) l.EndsWith("causar" & vbTab & "fuera"))
    End Sub

    ''' <summary>Another app (AppDomain) of the same host traces at the same time: neither call throws, and every line of both is in the file, whole.</summary>
    <Fact>
    Public Sub Escribir_TwoAppDomainsAtOnce_BothAppendEveryLineWhole()
        Dim sCorrida = Guid.NewGuid().ToString("N")
        Dim otraApp = AppDomain.CreateDomain("otraApp", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim remoto = CType(otraApp.CreateInstanceAndUnwrap(GetType(Escritor).Assembly.FullName, GetType(Escritor).FullName), Escritor)
            remoto.Escribir("otraApp" & sCorrida, 1)
            Threading.Tasks.Task.WaitAll(Threading.Tasks.Task.Run(Sub() remoto.Escribir("otraApp" & sCorrida, 300)),
                                         Threading.Tasks.Task.Run(Sub() Call New Escritor().Escribir("estaApp" & sCorrida, 300)))
        Finally
            AppDomain.Unload(otraApp)
        End Try

        Dim lineas = File.ReadAllLines(archivo("Trace")).Where(Function(l) l.Contains(sCorrida)).ToArray()
        Assert.All(lineas, Sub(l) Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}\t1\t(otra|esta)App" & sCorrida & "\tlinea \d+$", l))
        Assert.Equal(601, lineas.Length)
    End Sub

    Public Class Escritor
        Inherits MarshalByRefObject
        Public Sub Escribir(origen As String, veces As Integer)
            For i = 1 To veces
                we7Trace.GetInstance.escribir(1, origen, "linea " & i)
            Next
        End Sub
    End Class

End Class
