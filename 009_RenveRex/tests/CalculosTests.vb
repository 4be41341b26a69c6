Imports System.IO
Imports RenveRex

' Jobs of the loan engine that need no database: schedule arithmetic, amounts in words, the
' journal detail document, the CSV of balances, an instalment's taxes, the instalments still
' to pay, the normalized schedule, the 30/360 day count and the reply for a loan not yet disbursed.
Public Class CalculosTests

    <Fact>
    Public Sub CuotaFija_EsLaAnualidadRedondeadaALosDecimales()
        Dim oPrestamo As New PRSTSM()
        oPrestamo.CapitalInicial = 1000000
        oPrestamo.Interes = 2
        oPrestamo.Plazo = 12
        ' C*i*(1+i)^n/((1+i)^n-1) = 94559.60, rounded to the 0 decimals of a new loan.
        Assert.Equal(94560.0, oPrestamo.CalculoCuotaFija())
        oPrestamo.Interes = 0
        Assert.Equal(0.0, oPrestamo.CalculoCuotaFija())
    End Sub

    <Fact>
    Public Sub CuotaVariable_ReparteElCapitalDesdeLaCuotaDelCambio()
        Dim oPrestamo As New PRSTSM()
        oPrestamo.CapitalInicial = 1000000
        oPrestamo.Interes = 2
        oPrestamo.Plazo = 12
        Dim xVariable As New XmlDocument
        xVariable.LoadXml("<RESPUESTA><PVAR Concepto=""CAPITAL"" Cuota=""4"" Valor=""1""/><PVAR Concepto=""TASA"" Cuota=""1"" Valor=""2""/><PVAR Concepto=""TASA"" Cuota=""6"" Valor=""3""/></RESPUESTA>")
        Dim dCuota As Double = -1
        Assert.Equal("CUOTAEXACTA", oPrestamo.getCuotaVariable(4, xVariable, dCuota))
        Assert.Equal(-1.0, dCuota)
        ' From cuota 5 the capital is spread over the 9 payments left from cuota 4.
        Assert.Equal("CUOTAFIJA", oPrestamo.getCuotaVariable(5, xVariable, dCuota))
        Assert.Equal(Math.Round(-Pmt(0.02, 9, 1000000), 0), dCuota)
        ' The rate of the last TASA row at or before the cuota applies.
        Assert.Equal(20000.0, oPrestamo.getInteresVariable(xVariable, 5, 1000000))
        Assert.Equal(30000.0, oPrestamo.getInteresVariable(xVariable, 6, 1000000))
    End Sub

    <Fact>
    Public Sub DividirConcepto_DescuentaElValorYLoDejaEnCero()
        Dim oPrestamo As New PRSTSM()
        Dim dValor As Double = 1000
        Assert.Equal("INT=""0""", oPrestamo.dividirConcepto("INT=""150.5""", dValor))
        Assert.Equal(849.5, dValor)
        Assert.Equal("", oPrestamo.dividirConcepto("SIN_VALOR", dValor))
    End Sub

    <Fact>
    Public Sub Dias360_CuentaMesesDeTreintaDias()
        Dim oDias As New PrisaDex.Days360
        Assert.Equal(60, oDias.Days360(#1/31/2024#, #3/31/2024#))
        Assert.Equal(-60, oDias.Days360(#3/31/2024#, #1/31/2024#))
        Assert.Equal(0, oDias.Days360(#2/28/2023#, #2/28/2023#))
    End Sub

    <Fact>
    Public Sub NumerosALetras_EscribeElValorDelCertificado()
        Dim o As New clsNumerosALetras
        Dim m = clsNumerosALetras.eSexo.Masculino
        Assert.Equal("UN MILLON SESENTA Y DOS MIL QUINIENTOS PESOS", o.Numero2Letra(1062500, 0, 2, "peso", "centavo", m, m))
        Assert.Equal("UN MILLON DE PESOS", o.Numero2Letra(1000000, 0, 2, "peso", "centavo", m, m))
        Assert.Equal("VEINTIUN MIL CIENTO UN PESOS", o.Numero2Letra(21101, 0, 2, "peso", "centavo", m, m))
        Assert.Equal("cien pesos con cincuenta centavos", o.Numero2Letra(100.5, 1, 2, "peso", "centavo", m, m))
        Assert.Equal("UN PESO", o.Numero2Letra(1, 0, 2, "peso", "centavo", m, m))
    End Sub

    <Fact>
    Public Sub Detalle_ArmaElDocumentoDeActualizacion()
        Dim oDetalle As New ADetalle
        Assert.True(oDetalle.isEmpty("ACTUALIZACION"))
        oDetalle.addValor("Ccausadas", "DB", "1", , "1", "", "N1", "T1")
        Dim xNodo As XmlNode = oDetalle.getXMLActualizacion().SelectSingleNode("/DETALLES/DETALLE")
        Assert.Equal("Ccausadas", xNodo.Attributes("NOMBRE").Value)
        Assert.Equal("", xNodo.Attributes("VALORA").Value)
        Assert.Equal("0", xNodo.Attributes("IDCUENTA").Value)
        Assert.Equal("N1", xNodo.Attributes("NDOCT").Value)
    End Sub

    ' ABCuotas: the withheld taxes of a partly paid instalment add up; with ARET 0 (fund FSM) a tax
    ' without a stored ValorAPagar adds nothing and keeps the ones before it.
    <Fact>
    Public Sub ImpuestoCuotaIncompleta_SumaLosImpuestosQueAplican()
        Dim oPrestamo As New PRSTSM()
        oPrestamo.IdLorrinix = "FSM"
        Dim xCuota As New XmlDocument
        xCuota.LoadXml("<Cuota><Impuesto Cargo=""INTERES"" Descontado=""1"" Valor=""10"" ValorAPagar=""50""/><Impuesto Cargo=""INTERES"" Descontado=""1"" Valor=""5"" ValorAPagar=""0""/></Cuota>")
        Dim xParametros As New XmlDocument
        xParametros.LoadXml("<ATRIBUTOS><ATRIBUTO ID=""ARET"">0</ATRIBUTO></ATRIBUTOS>")
        Assert.Equal(100.0, New ABCuotas(oPrestamo).getValorImpuestoxConceptoCuotaIncompleta("INTERES", xCuota.DocumentElement, 1000, xParametros))
    End Sub

    ' FRNKatios: a payment of two instalments, each with a tax of 5 taken off, totals both net
    ' instalments.
    <Fact>
    Public Sub ArmarXMLPago_ElTotalDeVariasCuotasDescuentaLosImpuestosDeCadaUna()
        Dim sCuota As String = " Estado=""3"" TVenta=""F"" Capital=""100"" Interes=""20"" DiasMoraC=""0"" ValorMoraC=""0"" Saldo=""900"" TotalOtrosCargos=""0"" TTitulo=""1""><Impuesto Cargo=""IVA"" Descontado=""1"" ValorAPagar=""5""/></Cuota>"
        Dim xAmortizacion As New XmlDocument
        xAmortizacion.LoadXml("<PRESTAMO><AmortizacionAlDia><Cuota NoCuota=""1""" & sCuota & "<Cuota NoCuota=""2""" & sCuota & "</AmortizacionAlDia></PRESTAMO>")
        Dim oPrestamo As New PRSTSM()
        oPrestamo.Nombre = "Ana Ruiz"
        oPrestamo.FechaInicial = New Date(2024, 1, 15)
        Dim xParametros As New XmlDocument
        xParametros.LoadXml("<PARAMETROS/>")
        Dim dTotalCuota, dTotalCapital, dTotalInteres, dTotalValorMora, dTotalDiasMora As Double
        Dim iCuotasMora As Integer
        Dim lConceptos As New Dictionary(Of String, Double), lMoraConceptos As New Dictionary(Of String, Double)
        Dim oKatios As New FRNKatios()
        For iCuota As Integer = 1 To 2
            Assert.NotNull(oKatios.armarXMLPago(xAmortizacion, iCuota, oPrestamo, dTotalCuota, iCuotasMora, dTotalCapital, dTotalInteres, dTotalValorMora, dTotalDiasMora, lConceptos, lMoraConceptos, xParametros))
        Next
        Assert.Equal(2 * (100.0 + 20.0 - 5.0), dTotalCuota)
    End Sub

    ' FRNKatios: the instalment entry of a loan whose name holds an ampersand is well-formed.
    <Fact>
    Public Sub ArmarXMLPago_LaCuotaDeUnNombreConAmpersandEsXMLValido()
        Dim xAmortizacion As New XmlDocument
        xAmortizacion.LoadXml("<PRESTAMO><AmortizacionAlDia><Cuota NoCuota=""1"" Estado=""3"" TVenta=""F"" Capital=""100"" Interes=""20"" Aporte=""0"" Seguro=""0"" Aval=""0"" DiasMoraC=""0"" ValorMoraC=""0"" DiasMoraS=""0"" ValorMoraS=""0"" Saldo=""900"" TotalOtrosCargos=""0"" TotalSanciones=""0"" TTitulo=""1""/></AmortizacionAlDia></PRESTAMO>")
        Dim oPrestamo As New PRSTSM()
        oPrestamo.Nombre = "Ruiz & Cia "
        oPrestamo.FechaInicial = New Date(2024, 1, 15)
        Dim xParametros As New XmlDocument
        xParametros.LoadXml("<PARAMETROS/>")
        Dim dTotal, dCapital, dInteres, dAportes, dMora, dDiasMora, dMoraS, dSeguro, dSanciones, dAval As Double
        Dim iCuotasMora As Integer
        Dim xCuota As New XmlDocument
        xCuota.LoadXml(New FRNKatios().armarXMLPago(xAmortizacion, 1, oPrestamo, dTotal, iCuotasMora, dCapital, dInteres, dAportes, dMora, dDiasMora, dMoraS, dSeguro, dSanciones, dAval, xParametros))
        Assert.Equal("Ruiz & Cia Cuota 1", xCuota.DocumentElement.Attributes("Descripcion").Value)
    End Sub

    <Fact>
    Public Sub CsvFileWriter_CitaLosValoresEspeciales()
        Dim sArchivo As String = Path.GetTempFileName()
        Using oEscritor As New CsvFile.CsvFileWriter(sArchivo)
            oEscritor.WriteRow(New List(Of String) From {"123", "a,b", "di ""si""", " x", Nothing})
        End Using
        Assert.Equal("123,""a,b"",""di """"si"""""","" x"",", File.ReadAllLines(sArchivo)(0))
        File.Delete(sArchivo)
    End Sub

    ' PRSTSM.Impuestos: a configured charge that the instalment does not carry adds no tax and leaves
    ' the others, here 10% withheld on an interest of 1000.
    <Fact>
    Public Sub Impuestos_UnCargoQueLaCuotaNoTraeNoAnulaLosDemas()
        Dim oPrestamo As New PRSTSM()
        oPrestamo.Impuestos = "<IMPUESTOS><CARGO NOMBRE='INTERES'><IMPUESTO ID='1' DESCRIPCION='Retencion' VALOR='10' DESCONTADO='1'/></CARGO>" &
            "<CARGO NOMBRE='SEGURO'><IMPUESTO ID='2' DESCRIPCION='IVA' VALOR='19' DESCONTADO='1'/></CARGO></IMPUESTOS>"
        Assert.Equal(100.0, oPrestamo.getImpuestosValor(1000, "", True))
        Dim xNodo As New XmlDocument
        xNodo.LoadXml("<Cuota>" & oPrestamo.getImpuestosNodo(1000, "", True) & "</Cuota>")
        Assert.Equal({"100", "0"}, {xNodo.SelectSingleNode("//Impuesto[@Cargo='INTERES']/@ValorAPagar").Value, xNodo.SelectSingleNode("//Impuesto[@Cargo='SEGURO']/@ValorAPagar").Value})
    End Sub

    ' PRSTSM.getCuotasPendientes: an instalment of 2000 that only covers the 2% interest of a
    ' balance of 100000 never ends the loan, so the loan's data is reported wrong.
    <Fact>
    Public Sub CuotasPendientes_UnaCuotaQueSoloCubreElInteresEsUnError()
        Dim oPrestamo As New PRSTSM()
        oPrestamo.Interes = 2
        oPrestamo.ValorCuotaCorriente = 2000
        oPrestamo.PRSTMSSALDOS = New PrestamosSdos()
        oPrestamo.PRSTMSSALDOS.SaldoCapital = 100000
        Dim oTarea = Task.Run(Function() Record.Exception(Function() oPrestamo.getCuotasPendientes()))
        Assert.True(oTarea.Wait(5000))
        Assert.Equal("Hay datos del crédito errados.", oTarea.Result.Message)
    End Sub

    ' normalizacion: the instalment of 1,500,000 at 2% in 12 rounds down to 141,839, so 6 of capital
    ' is left for the last row; it takes them, so the Capital column adds up to the loan and that row
    ' still adds up to the instalment.
    <Fact>
    Public Sub Normalizacion_LaUltimaCuotaLlevaElCapitalQueQueda()
        Dim xProducto As New XmlDocument
        xProducto.LoadXml("<RESPUESTA><row PagoCuota=""&lt;PGCUOTA/&gt;""/></RESPUESTA>")
        Dim p As New PRSTSM() : p.IdLorrinix = "DEMO" : p.XProductoO = xProducto : p.PRSTMSSALDOS = New PrestamosSdos()
        p.CapitalInicial = 1500000 : p.Interes = 2 : p.Plazo = 12 : p.FechaInicial = #1/15/2027#
        Dim xCuotas = p.normalizacion("<PRESTAMO/>").SelectNodes("//Cuota")
        Assert.Equal(12, xCuotas.Count)
        Assert.Equal(1500000.0, xCuotas.Cast(Of XmlNode).Sum(Function(c) CDbl(c.Attributes("Capital").Value)))
        Dim xUltima = xCuotas(11)
        Assert.Equal(141839.0, CDbl(xUltima.Attributes("Capital").Value) + CDbl(xUltima.Attributes("Interes").Value))
    End Sub

    ' Days360 (US method): from the 31st to the 31st two months later is 60 days.
    <Fact>
    Public Sub Days360_DelTreintaYUnoAlTreintaYUnoSonMesesDeTreintaDias()
        Assert.Equal(60L, New PRSTSM().Days360(#1/31/2024#, #3/31/2024#))
    End Sub

    ' crearError: the reply for a loan not yet disbursed is built for a loan named with an ampersand.
    <Fact>
    Public Sub CrearError_UnNombreConAmpersandDaLaRespuesta()
        Dim p As New PRSTSM() : p.Descripcion = "Ruiz & Cia"
        Dim xError = p.crearError()
        Assert.Equal("-512", xError.SelectSingleNode("//ERROR").InnerText)
        Assert.Contains("Ruiz & Cia", xError.SelectSingleNode("//DESCRIPCION").InnerText)
    End Sub

End Class
