Imports WE8Generales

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

End Class
