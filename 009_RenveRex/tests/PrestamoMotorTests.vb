Imports RenveRex

' The loan engine over the demo company's database (the SQL Server stand-in that test.sh starts).
Public Class PrestamoMotorTests

    ' README's example: the plan of a capture normalised with the company's product LIBRANZA.
    <Fact>
    Public Sub Plan_CalculaLaCuotaConLaReglaDelProductoDeLaEmpresa()
        Dim p As New PRSTSM() : p.CapitalInicial = 1000000 : p.Interes = 2 : p.Plazo = 12
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1000000 : p.FechaInicial = #1/15/2027#
        Dim x = p.TraerPlanXML(False).OuterXml
        Dim o As New PRSTSM("DEMO", "1", "900", "", x, False)
        Dim xPlan As XmlDocument = If(o.CambiaValorCuota, o.TraerPlanXML(False), o.normalizacion(x))
        ' Pmt(2%, 12, 1000000) = 94559.60, floored without a company rounding rule.
        Assert.Equal("94559", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText)
        Assert.Equal("134708", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/InteresesT").InnerText)
    End Sub

End Class
