Imports RenveRex

' Jobs of FRNKatios (also reached as FRNLorrinix): report fields built from an expression of several
' values, the payment flags that leave a concept out of the cuota, the GAC charge of overdue
' instalments, and, on the demo company, a sale's payment date and a person added from the mobile app.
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

    ' A "sum*" field adds up the attribute of every node the path matches.
    <Fact>
    Public Sub TraerValor_SumaElAtributoDeTodosLosNodos()
        Dim xValores As New XmlDocument
        xValores.LoadXml("<D><P V=""10""/><P V=""5""/></D>")
        Dim xCampo As XmlAttribute = xValores.CreateAttribute("VALOR")
        xCampo.InnerText = "sum*/D/P/@V"
        Assert.Equal(15.0, CDbl(New FRNKatios().traerValor(xCampo, xValores)))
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

    ' On the demo company: a sale's payment date written under a day-first culture is the same day.
    <Fact>
    Public Sub UpdateEstadoVenta_GuardaLaFechaDePagoAunConCulturaDiaMesAnio()
        Dim oKatios As New FRNKatios("DEMO")
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sId As String = (DateTime.Now.Ticks Mod 900000000L + 100000000L).ToString()
        oGSQL.SQL_EjecutaSentencia("INSERT INTO VentaXFondo (IdKatios, Proyecto, IdPrestamo) VALUES ('DEMO', 1, " & sId & ")")
        EnCulturaDiaMesAnio(Sub() oKatios.updateEstadoVenta("PAGADA", sId, New Date(2024, 1, 15), "1"))
        Dim sFUPago As String = oGSQL.sql_SeleccionValor("SELECT FUPago FROM VentaXFondo WHERE IdKatios='DEMO' AND Proyecto=1 AND IdPrestamo=" & sId)
        oGSQL.SQL_EjecutaSentencia("DELETE FROM VentaXFondo WHERE IdKatios='DEMO' AND Proyecto=1 AND IdPrestamo=" & sId)
        Assert.Equal(New Date(2024, 1, 15), CDate(sFUPago).Date)
    End Sub

    ' On the demo company: a RETAN settlement that falls due later is found under a day-first culture too.
    <Fact>
    Public Sub TieneFechasPosteriores_EncuentraLaLiquidacionAunConCulturaDiaMesAnio()
        Dim oKatios As New FRNKatios("DEMO")
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 900000000L + 100000000L).ToString()
        oGSQL.SQL_EjecutaSentencia("INSERT INTO PRSTMSLiquidaciones (IdKatios, Ctivo, FechaVencimiento, Tipo) VALUES ('DEMO', '" & sCtivo & "', '2027-02-15', 'RETAN')")
        Dim bPosterior As Boolean
        EnCulturaDiaMesAnio(Sub() bPosterior = oKatios.tieneFechasPosteriores(sCtivo, New Date(2027, 1, 31)))
        oGSQL.SQL_EjecutaSentencia("DELETE FROM PRSTMSLiquidaciones WHERE IdKatios='DEMO' AND Ctivo='" & sCtivo & "'")
        Assert.True(bPosterior)
    End Sub

    ' On the demo company: an account's online balance with cents, synced under a day-first,
    ' decimal-comma culture, is saved with its day and its cents.
    <Fact>
    Public Sub ActualizarSaldosLinea_GuardaElSaldoConCentavosAunConCulturaDiaMesAnio()
        Dim oKatios As New FRNKatios("DEMO")
        Dim sNumero As String = "SL" & (DateTime.Now.Ticks Mod 100000000L).ToString("00000000")
        Dim xSaldos As New XmlDocument
        xSaldos.LoadXml("<RESPUESTA><RESUMEN TIPO='CTA' IdConexion='1' IdNomConexion='BANCO' DescGeneral='Banco demo'><CUENTA NUMERO='" & sNumero &
            "' FECHADIA='2027/01/15' FECHAPAGO='2027/01/20' DISPONIBLE='1500,5' CANJE='0' TOTAL='1500,5' TIPO='AHO' MONEDA='COP' NOMBRE='Cuenta demo'/></RESUMEN></RESPUESTA>")
        EnCulturaDiaMesAnio(Sub() oKatios.empresa_ActualizarSaldosLinea(xSaldos))
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sTotal As String = oGSQL.sql_SeleccionValor("SELECT Total FROM CuentasLinea WHERE IdKatios='DEMO' AND Numero='" & sNumero & "'")
        Dim sFecha As String = oGSQL.sql_SeleccionValor("SELECT FechaActual FROM CuentasLinea WHERE IdKatios='DEMO' AND Numero='" & sNumero & "'")
        oGSQL.SQL_EjecutaSentencia("DELETE FROM CuentasLinea WHERE IdKatios='DEMO' AND Numero='" & sNumero & "'")
        Assert.Equal(1500.5D, Decimal.Parse(If(sTotal, "0"), Globalization.CultureInfo.InvariantCulture))
        Assert.Equal(New Date(2027, 1, 15), CDate(sFecha).Date)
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

    ' On the demo company: the payment state worked out for a loan on its own is saved, and the
    ' loan's row is free again for the next job.
    <Fact>
    Public Sub UpdEstadoTRXSinC_GuardaElEstadoDePagoDelPrestamo()
        Dim oKatios As New FRNKatios("DEMO")
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sId As String = (DateTime.Now.Ticks Mod 900000000L + 100000000L).ToString()
        oGSQL.SQL_EjecutaSentencia("INSERT INTO Prestamos (IdKatios, IdPrestamo, Cvencidas, SaldoCapital, SaldoDesembolsado) VALUES ('DEMO', " & sId & ", 2, 500000, 500000)")
        Dim xRta As XmlDocument = oKatios.updEstadoTRXSinC("DEMO", sId)
        Dim sEstado As String = oGSQL.sql_SeleccionValor("SELECT EstadoPago FROM Prestamos WHERE IdKatios='DEMO' AND IdPrestamo=" & sId)
        oGSQL.SQL_EjecutaSentencia("DELETE FROM Prestamos WHERE IdKatios='DEMO' AND IdPrestamo=" & sId)
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("MORA", sEstado)
    End Sub

    ' A ledger number that only another company uses is free for this one.
    <Fact>
    Public Sub ExisteCuentaContable_SoloMiraLasCuentasDeLaEmpresa()
        Assert.True(New FRNKatios("DEMO").existeCuentaContable("415005"))
        Assert.False(New FRNKatios("ORG").existeCuentaContable("415005"))
    End Sub

    ' On the demo company: a person whose document number is shorter than four characters is
    ' stored under that number.
    <Fact>
    Public Sub AddPersona_GuardaElDocumentoCortoComoVino()
        Dim oKatios As New FRNKatios("DEMO")
        Dim sNDoc As String = (DateTime.Now.Ticks Mod 900L + 100L).ToString()
        Dim xRta As XmlDocument = oKatios.empresa_AddPersona("DEMO", "1", sNDoc, "Ana Ruiz", "3001234567", "ana@cliente.example", "Ana", "Ruiz", "Ana", "", "Ruiz", "")
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sQuedo As String = oGSQL.sql_SeleccionValor("SELECT NDoc FROM PERSONAS WHERE IdKatios='DEMO' AND TDoc='1' AND NDoc='" & sNDoc & "'")
        For Each sTabla As String In New String() {"PFinancieros", "POcupacion", "PNGeneral", "PERSONAS"}
            oGSQL.SQL_EjecutaSentencia("DELETE FROM " & sTabla & " WHERE IdKatios='DEMO' AND TDoc='1' AND NDoc='" & sNDoc & "'")
        Next
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal(sNDoc, If(sQuedo, "").Trim())
    End Sub

    ' On the demo company: a person whose surname has an apostrophe is added with that surname.
    <Fact>
    Public Sub AddPersonaFondo_GuardaElApellidoConApostrofo()
        Dim oKatios As New FRNKatios("DEMO")
        Dim sNDoc As String = "78" & (DateTime.Now.Ticks Mod 100000000L).ToString("00000000")
        Dim xRta As XmlDocument = oKatios.empresa_AddPersonaFondo("1", sNDoc, "Ana", "O'Neill", "3001234567", "C", "1990-02-15", "", "ana@cliente.example", "", "", "", "F", False, "Ana", "", "O'Neill", "")
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sApellido As String = oGSQL.sql_SeleccionValor("SELECT PERApellidos FROM PNGeneral WHERE IdKatios='DEMO' AND TDoc='1' AND NDoc='" & sNDoc & "'")
        For Each sTabla As String In New String() {"PFinancieros", "POcupacion", "PNGeneral", "PERSONAS"}
            oGSQL.SQL_EjecutaSentencia("DELETE FROM " & sTabla & " WHERE IdKatios='DEMO' AND TDoc='1' AND NDoc='" & sNDoc & "'")
        Next
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal("O'Neill", sApellido)
    End Sub

    ' On the demo company: a product with fractional rates saved under a decimal-comma culture keeps them.
    <Fact>
    Public Sub AddProducto_GuardaLaMoraDecimalAunConCulturaDiaMesAnio()
        Dim oKatios As New FRNKatios("DEMO")
        Dim sNombre As String = "PT" & (DateTime.Now.Ticks Mod 100000000L).ToString("00000000")
        Dim xRta As XmlDocument = Nothing
        EnCulturaDiaMesAnio(Sub() xRta = oKatios.empresa_AddProducto(sNombre, "CREDITO", "0", 1.5D, "", "", "", "", "", "", "", "", "", "", "", "", "", 0.25D, "", 2.5D, 0, 1.5D, 1000.5D, 0, "", ""))
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sMora As String = oGSQL.sql_SeleccionValor("SELECT Mora FROM ProductosxFondo WHERE IdKatios='DEMO' AND Nombre='" & sNombre & "'")
        oGSQL.SQL_EjecutaSentencia("DELETE FROM ProductosxFondo WHERE IdKatios='DEMO' AND Nombre='" & sNombre & "'")
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Equal(1.5D, Decimal.Parse(sMora, Globalization.CultureInfo.InvariantCulture))
    End Sub

    ' On the demo company: a payment dated before the loan's last payment is refused with its own
    ' message, also when the detail's memo holds an ampersand.
    <Fact>
    Public Sub ValidarFechasAnterioresAlPago_RechazaElDetalleConAmpersandEnElMemo()
        Dim oKatios As New FRNKatios("DEMO")
        Dim oGSQL As New GSQL(oKatios.getEmpresaBDat())
        Dim sId As String = (DateTime.Now.Ticks Mod 900000000L + 100000000L).ToString()
        oGSQL.SQL_EjecutaSentencia("INSERT INTO Prestamos (IdKatios, IdPrestamo, FechaUltimoPago) VALUES ('DEMO', " & sId & ", '2024-02-01')")
        Dim xRta As XmlDocument = oKatios.validarFechasAnterioresAlPago("<ProyPagos><ProyPagosDetalle IdPrestamo=""" & sId & """ FPago=""2024-01-15T00:00:00"" Memo=""Nomina &amp; prima"" StatusDetalle=""0""/></ProyPagos>")
        oGSQL.SQL_EjecutaSentencia("DELETE FROM Prestamos WHERE IdKatios='DEMO' AND IdPrestamo=" & sId)
        Assert.Equal("1", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Assert.Contains("Nomina & prima", xRta.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText)
        Assert.Equal(sId & ",", xRta.SelectSingleNode("/RESPUESTA/CR").InnerText)
    End Sub

    ' On the demo company: the advanced search with only a creation start date finds the loans
    ' created since then.
    <Fact>
    Public Sub GetPrestamosAvanzado_BuscaPorFechaDeCreacionSinFechaFinal()
        Dim S As String = "SELECCIONE"
        Dim xRta As XmlDocument = New FRNKatios("DEMO").getPrestamosAvanzado(S, S, S, S, S, S, S, S, S, S, S, S, S, S, "2000-01-01", Nothing, S, S, S, S, S, S & "-" & S, S, S, S, S)
        Assert.Null(xRta.SelectSingleNode("/RESPUESTA/ERROR"))
        Assert.NotEmpty(xRta.SelectNodes("/RESPUESTA/Prestamos"))
    End Sub

    ' Rule CTOTAL: an overdue instalment without a due date has no days in arrears, so it gets no
    ' GAC charge, even after one that has a due date and gets one.
    <Fact>
    Public Sub GAC_NoCobraLaCuotaSinFechaDeVencimiento()
        Dim xProducto As New XmlDocument
        xProducto.LoadXml("<RESPUESTA><row/></RESPUESTA>")
        CType(xProducto.DocumentElement.FirstChild, XmlElement).SetAttribute("PagoCuota", "<PGCUOTA><PCUOTA NOMBRE=""GAC""><INTERVALO MINIMO=""1"" MAXIMO=""999"" VALOR=""0.1""/></PCUOTA></PGCUOTA>")
        Dim p As New PRSTSM() : p.IdKatios = "DEMO" : p.IdLorrinix = "DEMO" : p.XProductoO = xProducto
        Dim xAmortizacion As New XmlDocument
        xAmortizacion.LoadXml("<PRESTAMO><AmortizacionAlDia><Cuota NoCuota=""1"" Estado=""3"" CuotaTotal=""1000"" FechaVencimiento=""2027/01/15""/>" &
                              "<Cuota NoCuota=""2"" Estado=""3"" CuotaTotal=""1000""/></AmortizacionAlDia></PRESTAMO>")
        Dim xParametros As New XmlDocument
        xParametros.LoadXml("<PARAMETROS><ATRIBUTO ID=""FPG"">2027/02/15</ATRIBUTO><ATRIBUTO ID=""FLAGS""><FLAG NOMBRE=""GAC"" APLICA=""true""/></ATRIBUTO></PARAMETROS>")
        Dim xRegla As New XmlDocument
        xRegla.LoadXml("<Cuota REGLA=""CTOTAL"" CALCULO=""FINANCIERO""/>")

        Call New FRNKatios("DEMO").calcularGAC(xAmortizacion, xParametros, p, xRegla.DocumentElement)

        Dim xCuota1 = CType(xAmortizacion.SelectSingleNode("//Cuota[@NoCuota='1']"), XmlElement)
        Dim xCuota2 = CType(xAmortizacion.SelectSingleNode("//Cuota[@NoCuota='2']"), XmlElement)
        Assert.Equal({"100", "1100"}, {xCuota1.GetAttribute("Gac"), xCuota1.GetAttribute("CuotaTotal")})
        Assert.False(xCuota2.HasAttribute("Gac"))
        Assert.Equal("1000", xCuota2.GetAttribute("CuotaTotal"))
    End Sub

End Class
