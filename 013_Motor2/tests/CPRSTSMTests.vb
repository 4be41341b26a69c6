' The loan document (CPRSTSM.TraerPlanXML) that the printed notes of a product are filled from: the
' loan's header with its debtor, its co-signers and the company (db/013_Motor2.sql), and the note's
' own sheets (Notas\<company>\<Descripcion>.Xml, an XML workbook) in the company's storage.
Public Class CPRSTSMTests

    <Fact>
    Public Sub TraerPlanXML_LlenaElPrestamoConLasHojasDeSuNota()
        Dim sNota As String = Path.Combine("Notas", "DEMO", "Pagare.Xml")
        Directory.CreateDirectory(Path.GetDirectoryName(sNota))
        File.WriteAllText(sNota, "<Workbook xmlns='urn:schemas-microsoft-com:office:spreadsheet' xmlns:ss='urn:schemas-microsoft-com:office:spreadsheet'>" &
            "<Worksheet ss:Name='Adicionales'><Table><Row><Cell><Data>CAMPO</Data></Cell></Row>" &
            "<Row><Cell><Data>Ciudad</Data></Cell><Cell><Data>Bogota</Data></Cell></Row></Table></Worksheet>" &
            "<Worksheet ss:Name='Titulos'><Table><Row><Cell><Data>A</Data></Cell><Cell><Data>B</Data></Cell><Cell><Data>C</Data></Cell></Row>" &
            "<Row><Cell ss:Index='3'><Data>X</Data></Cell></Row></Table></Worksheet>" &
            "<Worksheet ss:Name='Presentacion'><Table><Row><Cell><Data>Titulo</Data></Cell><Cell><Data>PAGARE</Data></Cell></Row></Table></Worksheet>" &
            "</Workbook>")
        Try
            Dim oPrestamo As New CPRSTSM("DEMO", "1-1000")
            oPrestamo.Descripcion = "Pagare"
            oPrestamo.IdTipoPrestamo = "PFIJA"
            oPrestamo.Interes = 2.123456
            oPrestamo.CapitalInicial = 1000000
            oPrestamo.TDoc = "1"
            oPrestamo.NDoc = "80123456"
            Dim xPlan As XmlDocument = oPrestamo.TraerPlanXML()
            Assert.Equal("2.1235", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses").InnerText)
            Assert.Equal("3005550102", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/DEUDOR/CELULAR").InnerText)
            Assert.Equal("Empresa Demo S.A.S.", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/ORIGEN/Empresa/Nombre").InnerText)
            Assert.Equal("Bogota", xPlan.SelectSingleNode("/PRESTAMO/ADICIONALES/ADICIONAL[@Indice='1']/row[@Descripcion='Ciudad']/@Valor").Value)
            Assert.Equal("X", xPlan.SelectSingleNode("/PRESTAMO/TITULOS/Row[2]/@C3").Value)
            Assert.Equal("", xPlan.SelectSingleNode("/PRESTAMO/TITULOS/Row[2]/@C1").Value)
            Assert.Equal("PAGARE", xPlan.SelectSingleNode("/PRESTAMO/PRESENTACION/row[@Descripcion='Titulo']/@Valor").Value)
        Finally
            File.Delete(sNota)
        End Try
    End Sub

    ' The co-signers as the applications store them (db/013_Motor2.sql): a row with no
    ' CiuDocumento and no Edad.
    <Fact>
    Public Sub TraerPlanXML_LlenaLosSolidariosSinCiudadNiEdad()
        Dim oPrestamo As New CPRSTSM("DEMO", "1-1000")
        oPrestamo.IdTipoPrestamo = "PFIJA"
        oPrestamo.CapitalInicial = 1000000
        oPrestamo.TDoc = "1"
        oPrestamo.NDoc = "80123456"
        oPrestamo.Solidarios = "<SOLIDARIOS><Row><TipoDoc>1</TipoDoc><Documento>80123456</Documento><Tipo>Titular</Tipo></Row></SOLIDARIOS>"
        Dim xPlan As XmlDocument = oPrestamo.TraerPlanXML()
        Assert.Equal("Titular", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/SOLIDARIOS/Row/Tipo").InnerText)
        Assert.Equal("3005550102", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/SOLIDARIOS/Row/CELULAR").InnerText)
    End Sub

End Class
