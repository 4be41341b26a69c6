Imports RenveRex

' Jobs of FRNKatios (also reached as FRNLorrinix) that need no database: report fields built from
' an expression of several values, and the payment flags that leave a concept out of the cuota.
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

End Class
