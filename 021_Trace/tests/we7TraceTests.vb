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

End Class
