Imports WE8Generales

Public Class RespuestasTests

    <Fact>
    Public Sub GetXmlError_KeepsMarkupInTheDescriptionAsText()
        Dim xRespuesta As XmlDocument = New ClassError().GetXmlError("999", "fallo <b> & 'x'")

        Assert.Equal("999", xRespuesta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("fallo <b> & 'x'", xRespuesta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText)
    End Sub

    <Fact>
    Public Sub ConvertJson_XmlAttributesComeBackAsPlainJsonNames()
        Dim oConvert As New ConvertJson
        Dim xDoc As New XmlDocument
        xDoc.LoadXml("<RESPUESTA><PRE IdPrestamo=""7"" Saldo=""150.5""/></RESPUESTA>")

        Dim jDatos = Newtonsoft.Json.Linq.JObject.Parse(oConvert.convertXMLToJson(xDoc))

        Assert.Equal("7", CStr(jDatos("RESPUESTA")("PRE")("IdPrestamo")))
        Assert.Equal("7", oConvert.convertJsonToXML(jDatos.ToString(), "R").SelectSingleNode("/R/RESPUESTA/PRE/IdPrestamo").InnerText)
    End Sub

    <Fact>
    Public Sub ProcesosEA_ARowReadsBackAsAProcessOfThisPart()
        Dim oSerializer As New System.Xml.Serialization.XmlSerializer(GetType(ProcesosEA))

        Dim oProceso As ProcesosEA = oSerializer.Deserialize(New StringReader("<row IdProceso=""5"" Estado=""PROCESO""/>"))

        Assert.Equal("5", oProceso.IdProceso)
        Assert.Equal("PROCESO", oProceso.Estado)
    End Sub

End Class
