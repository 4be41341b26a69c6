Imports WE8Generales

Public Class NotificacionTests

    <Fact>
    Public Sub SetData_TurnsTheJsonDataIntoTheXmlTheTemplateReads()
        Dim oNotificacion As New Notificacion With {.TipoData = "JSON", .data = "{""Cliente"":{""Nombre"":""Ana"",""Saldo"":""150""}}"}

        Call New RNGeneral().SetData(oNotificacion)

        Assert.Equal("Ana", oNotificacion.xObject.SelectSingleNode("/Respuesta/Cliente/Nombre").InnerText)
        Assert.Equal("150", oNotificacion.xObject.SelectSingleNode("/Respuesta/Cliente/Saldo").InnerText)
    End Sub

    <Fact>
    Public Sub TransformXMLToHtml_AppliesTheTemplateToTheData()
        Dim sXsl As String = Path.Combine(Path.GetTempPath(), "we8gen-" & Guid.NewGuid().ToString("N") & ".xsl")
        File.WriteAllText(sXsl, "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" &
                                "<xsl:template match=""/""><p><xsl:value-of select=""/Respuesta/Nombre""/></p></xsl:template></xsl:stylesheet>")
        Dim xDatos As New XmlDocument
        xDatos.LoadXml("<Respuesta><Nombre>Ana &amp; Luis</Nombre></Respuesta>")
        Try
            Dim sHtml As String = New RNGeneral().transformXMLToHtml(xDatos, sXsl)
            Assert.Contains("<p>Ana &amp; Luis</p>", sHtml)
        Finally
            File.Delete(sXsl)
        End Try
    End Sub

    <Fact>
    Public Sub GeneracionDocs_WritesThePdfInANewFolder_OrAnswersError()
        Dim sCarpeta As String = Path.Combine(Path.GetTempPath(), "we8gen-" & Guid.NewGuid().ToString("N"), "M3")
        Dim oDocs As New GeneracionDocs(Nothing)
        Try
            Dim sPdf As String = oDocs.generarPDFdesdeArchivo("<html><body><p>Hola</p></body></html>", Path.Combine(sCarpeta, "doc.pdf"))
            Assert.Equal(Path.Combine(sCarpeta, "doc.pdf"), sPdf)
            Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(sPdf), 0, 4))

            Assert.Equal("Error", oDocs.generarPDFdesdeArchivo("<p>x</p>", ""))
        Finally
            If Directory.Exists(Path.GetDirectoryName(sCarpeta)) Then Directory.Delete(Path.GetDirectoryName(sCarpeta), True)
        End Try
    End Sub

End Class
