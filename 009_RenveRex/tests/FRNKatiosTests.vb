Imports RenveRex

' Jobs of FRNKatios (also reached as FRNLorrinix): report fields built from an expression of several
' values, the payment flags that leave a concept out of the cuota, and, on the demo company, a sale's
' payment date and a person added from the mobile app.
Public Class FRNKatiosTests

    <Fact>
    Public Sub TraerValor_EvaluaLaExpresionDeCamposYCuentaCeroElQueFalta()
        Dim oKatios As New FRNKatios()
        Dim xValores As New XmlDocument
        xValores.LoadXml("<D><P A=""10"" B=""2.5"" C=""4""/></D>")
        Dim xCampo As XmlAttribute = xValores.CreateAttribute("VALOR")
        xCampo.InnerText = "/D/P/@A+/D/P/@B-/D/P/@C"
        Assert.Equal(8.5, CDbl(oKatios.traerValor(xCampo, xValores)))
        xCampo.InnerText = "/D/P/@A+/D/P/@NOESTA"
        Assert.Equal(10.0, CDbl(oKatios.traerValor(xCampo, xValores)))
    End Sub

    <Fact>
    Public Sub AplicaConceptosSegunFLAGS_QuitaDeLaCuotaSoloLosConceptosDeTipoCuota()
        Dim oLorrinix As FRNKatios = New FRNLorrinix()
        Dim xCuotas As New XmlDocument
        xCuotas.LoadXml("<PRESTAMO><CUOTAAPAGAR><Cuota Capital=""100"" Interes=""30"" CuotaCorriente=""150"" CuotaTotal=""170""/></CUOTAAPAGAR></PRESTAMO>")
        Dim xParametros As New XmlDocument
        xParametros.LoadXml("<PARAMETROS><ATRIBUTO ID=""FLAGS""><FLAG APLICA=""0"" TIPO=""CUOTA"" SIGLA=""K""/><FLAG APLICA=""0"" TIPO=""MORA"" SIGLA=""I""/></ATRIBUTO></PARAMETROS>")
        oLorrinix.aplicaConceptosSegunFLAGS(xCuotas, xParametros)
        Dim xCuota As XmlNode = xCuotas.SelectSingleNode("/PRESTAMO/CUOTAAPAGAR/Cuota")
        Assert.Equal("0", xCuota.Attributes("Capital").Value)
        Assert.Equal("30", xCuota.Attributes("Interes").Value)
        Assert.Equal("50", xCuota.Attributes("CuotaCorriente").Value)
        Assert.Equal("70", xCuota.Attributes("CuotaTotal").Value)
    End Sub

    ' A person from the mobile app whose birth date the database refuses: an error answer, and no
    ' person left behind without its general data.
    <Fact>
    Public Sub AddPersonaMovil_FechaDeNacimientoRechazadaDaErrorYNoDejaLaPersona()
        Dim oKatios As New FRNKatios("DEMO")
        Dim sNDoc As String = "77" & (DateTime.Now.Ticks Mod 100000000L).ToString("00000000")
        Dim xRta As XmlDocument = oKatios.empresa_AddPersonaMovil("DEMO", "1", sNDoc, "Ana Ruiz", "Ana", "Ruiz", "Ana", "", "Ruiz", "", "3001234567", "ana@cliente.example", "1990-02-31", "2010-05-04")
        Dim sQuedo As String = New GSQL(oKatios.getEmpresaBDat()).sql_SeleccionValor("SELECT NDoc FROM PERSONAS WHERE IdKatios='DEMO' AND TDoc='1' AND NDoc='" & sNDoc & "'")
        Assert.NotNull(xRta)
        Assert.Equal("10003", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("", If(sQuedo, ""))
    End Sub

End Class
