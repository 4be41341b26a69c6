Imports WE8Generales

' Answers: a reply document turned into JSON and back (ConvertJson), and the questions of a phone
' report with their answers (VerificacionT).
Public Class RespuestasTests

    <Fact>
    Public Sub ConvertJson_XmlAttributesComeBackAsPlainJsonNames()
        Dim oConvert As New ConvertJson
        Dim xDoc As New XmlDocument
        xDoc.LoadXml("<RESPUESTA><PRE IdPrestamo=""7"" Saldo=""150.5""/></RESPUESTA>")

        Dim jDatos = Newtonsoft.Json.Linq.JObject.Parse(oConvert.convertXMLToJson(xDoc))

        Assert.Equal("7", CStr(jDatos("RESPUESTA")("PRE")("IdPrestamo")))
        Assert.Equal("7", oConvert.convertJsonToXML(jDatos.ToString(), "R").SelectSingleNode("/R/RESPUESTA/PRE/IdPrestamo").InnerText)
    End Sub

    ' A new phone report takes a question, and a second call for it updates its print type.
    <Fact>
    Public Sub AdicionarPregunta_EnUnInformeNuevo_LaGuardaYLaActualiza()
        Dim oInforme As New WE8Generales.VerificacionT

        oInforme.adicionarPregunta("1", "", "Trabaja?", "SI", "A", Nothing, Nothing, "")
        oInforme.adicionarPregunta("1", "", "Trabaja?", "NO", "B", Nothing, Nothing, "")

        Assert.Equal("NO", oInforme.getPregunta("1").Valor)
        Assert.Equal("B", oInforme.getPregunta("1").TipoImp)
    End Sub

End Class
