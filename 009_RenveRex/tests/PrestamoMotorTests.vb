Imports System.IO
Imports RenveRex

' The loan engine over the demo company's database (the SQL Server stand-in that test.sh starts).
Public Class PrestamoMotorTests

    Shared Sub New()
        ConservarAppSettings()
    End Sub

    ' A LIBRANZA loan of 1,200,000 at 2% in 12 instalments made by the engine (prestamos_add) and
    ' disbursed whole from the bank account 1002 when asked; answers its id. (Also the cash desk's and
    ' the migration's loan, CajaTests and ProcesosTests.)
    Friend Shared Function PrestamoDesembolsado(Optional ByVal bDesembolsar As Boolean = True, Optional ByVal sCtivo As String = "0") As String
        Dim p As New PRSTSM() : p.CapitalInicial = 1200000 : p.Interes = 2 : p.Plazo = 12 : p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Prueba"
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1200000 : p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False)
        oPrestamo.CrearCuenta = 1 : oPrestamo.IdPrestamo = "0" : oPrestamo.Ctivo = CDec(sCtivo)
        Assert.Equal("00000", New FRNKatios("DEMO").prestamos_add(oPrestamo, 0).SelectSingleNode("//ERROR").InnerText)
        Dim sGiro As String = "<RESPUESTA IDCUENTA=""1002"" TIPO_COMPROBANTE=""PRESTAMO""><CUENTA CANAL=""TRANSFERENCIA"" MEMO=""Desembolso"" VALOR=""1200000"" " &
            "IDCUENTADDESEMBOLSODESTINO=""1002"" VALORPENDIENTE=""0"" TOTALRETANQUEOS=""0"" DII=""0""/></RESPUESTA>"
        If bDesembolsar Then Call New FRNKatios("DEMO").prestamos_Desembolso("1", "80000001", "", oPrestamo.IdPrestamo, 1200000, #12/15/2026#, "Desembolso", sXMLGiro:=sGiro, dFechaInicial:=#12/15/2026#)
        Return oPrestamo.IdPrestamo
    End Function

    ' The payment of an instalment of 113,471 (or of sValor) on 2027/01/15 into the bank account 1002.
    Private Shared Function Pagar(ByVal sId As String, ByVal oCmd As SqlClient.SqlCommand, ByRef lError As Long, Optional ByVal sValor As String = "113471") As XmlDocument
        Dim xPrestamo = New FRNKatios("DEMO").get_OPrestamoXML(sId, "", "1", False, "", True)
        Return New FRNKatios("DEMO").procesarPagoTrx("1", "80000001", "", xPrestamo.OuterXml, "<PARAMETROS><ATRIBUTO ID='VLR'>" & sValor & "</ATRIBUTO>" &
            "<ATRIBUTO ID='FPG'>2027/01/15</ATRIBUTO><ATRIBUTO ID='REF'>CAJA</ATRIBUTO><ATRIBUTO ID='APLContabilidad'>1</ATRIBUTO></PARAMETROS>",
            oCmd, lError, False, "", "", "", "1002", False)
    End Function

    ' TRNPrestamosSdos: the loan's balances (PRSTMSSALDOS) as the engine fills them, after the
    ' disbursement and after an instalment paid (its interest first, then its capital), and its
    ' settlement (PrstmsLiquidaciones) made from them, read back by the debtor's document.
    <Fact>
    Public Sub Saldos_LlevanElDesembolsoYLaCuotaPagada()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim sId As String = PrestamoDesembolsado(True, sCtivo)
        Dim oSaldos As PrestamosSdos = New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS
        Assert.Equal(1200000.0, oSaldos.SaldoCapital)
        Assert.Equal(0, oSaldos.Cpagadas)

        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Pagar(sId, oCmd, 0)
        oCmd.Transaction.Commit() : oGSQL.closeConnection()
        oSaldos = New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS
        Assert.Equal(1, oSaldos.Cpagadas)
        Assert.Equal(24000.0, oSaldos.IPAGADO)
        Assert.Equal(89471.0, oSaldos.KPAGADO)
        Assert.Equal(1200000.0 - 89471.0, oSaldos.SaldoCapital)

        Dim oKatios As New FRNKatios("DEMO")
        oKatios.agregarPrstmsLiquidacion(oKatios.get_OPrestamoXML(sId, "", "1", False, "", True), oSaldos.SaldoCapital, #2/15/2027#, "RETAN", "<SALDOSCORTE/>")
        Dim xLiquidacion = oKatios.SP_GetLiquidacionXDocumento("1", "1030405060", "RETAN").SelectSingleNode("//LIQUIDACION[@Ctivo='" & sCtivo & "']")
        Assert.Equal({sId, "1110529.00"}, {xLiquidacion.Attributes("IdPrestamo").Value, xLiquidacion.Attributes("VALOR").Value})
        Assert.True(oKatios.tieneFechasPosteriores(sCtivo, #1/31/2027#))
        Assert.False(oKatios.tieneFechasPosteriores(sCtivo, #2/15/2027#))
    End Sub

    ' ABCuotas.aplicarMetodologiaMoraC, late-interest methodology 1: a payment short of a concept's
    ' mora leaves that mora less the payment.
    <Fact>
    Public Sub MoraC_DejaLaMoraDelConceptoMenosElPago()
        Dim xProducto As New XmlDocument
        xProducto.LoadXml("<RESPUESTA><row/></RESPUESTA>")
        CType(xProducto.DocumentElement.FirstChild, XmlElement).SetAttribute("PagoCuota", "<PGCUOTA><PCUOTA NOMBRE=""Seguro"" SIGLA=""S"" REGLA=""MORA"" ACTIVO=""true""/></PGCUOTA>")
        Dim p As New PRSTSM() : p.IdKatios = "DEMO" : p.IdLorrinix = "DEMO" : p.XProductoO = xProducto
        Dim xCuota As New XmlDocument
        xCuota.LoadXml("<Cuota NoCuota=""1"" ValorMoraC=""0"" ValorMoraS=""100""/>")
        Dim xNodo As XmlNode = xCuota.DocumentElement
        Dim dPago As Decimal = 40, bCompleta As Boolean = True
        Call New ABCuotas(p).aplicarMetodologiaMoraC("1", xNodo, dPago, False, bCompleta, Nothing, Nothing, True, "<FLAGS><FLAG NOMBRE=""Seguro"" MORA=""true""/></FLAGS>")
        Assert.Equal({"60", "0", "False"}, {xCuota.DocumentElement.GetAttribute("ValorMoraS"), dPago.ToString(), bCompleta.ToString()})
    End Sub

    ' addPrestamos stores the loan with its account in its own transaction and answers its id.
    <Fact>
    Public Sub AddPrestamos_GuardaElPrestamoEnSuTransaccion()
        Dim p As New PRSTSM() : p.CapitalInicial = 1200000 : p.Interes = 2 : p.Plazo = 12 : p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Prueba"
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1200000 : p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False)
        oPrestamo.CrearCuenta = 1 : oPrestamo.IdPrestamo = "0" : oPrestamo.Ctivo = DateTime.Now.Ticks Mod 100000000L
        Dim xSolicitud As New XmlDocument : xSolicitud.LoadXml("<SOLICITUD/>")
        Dim xRta = New FRNKatios("DEMO").addPrestamos(oPrestamo, 0, xSolicitud)
        Assert.Equal({"0", oPrestamo.IdPrestamo}, {xRta.SelectSingleNode("//ERROR").InnerText, xRta.SelectSingleNode("//TECNICA").InnerText})
        Assert.Equal(1200000.0, New FRNKatios("DEMO").get_OPrestamoObj(oPrestamo.IdPrestamo, "").CapitalInicial)
    End Sub

    ' procesarPagoTrx posts the payment in the caller's transaction (its journal entry answered in
    ' TECNICA) and goes with it; a loan not disbursed answers 10003.
    <Fact>
    Public Sub ProcesarPagoTrx_PagaEnLaTransaccionDelLlamador()
        Dim sId As String = PrestamoDesembolsado()
        Dim sConexion As String = New FRNKatios("DEMO").getEmpresaBDat()
        For Each bConfirmar As Boolean In {False, True}
            Dim oGSQL As New GSQL(sConexion)
            Dim oCmd = oGSQL.crearTransaccion()
            Dim lError As Long
            Dim xRta = Pagar(sId, oCmd, lError)
            Assert.Equal("00000", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
            Dim sIdDiario As String = xRta.SelectSingleNode("/RESPUESTA/TECNICA").InnerText
            If bConfirmar Then oCmd.Transaction.Commit() Else oCmd.Transaction.Rollback()
            oGSQL.closeConnection()
            Dim xCuenta As XmlNode = New FRNKatios("DEMO").get_DetalleDiario(sIdDiario).SelectSingleNode("/RESPUESTA/DIARIO/@Cuenta")
            Assert.Equal(If(bConfirmar, sId, ""), If(xCuenta Is Nothing, "", xCuenta.Value.Trim()))
            Assert.Equal(If(bConfirmar, 1, 0), New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS.Cpagadas)
        Next
        Dim oSinDesembolso As New GSQL(sConexion)
        Assert.Equal("10003", Pagar(PrestamoDesembolsado(False), oSinDesembolso.crearTransaccion(), 0).SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        oSinDesembolso.closeConnection()
    End Sub

    ' FRNKatiosMC: the statements of a batch of loans, run as processes of the company's templates
    ' (CargarPlantilla): the amortization tables (AMORTIZACIONES) and the account statements
    ' (EXTRACTOS), a page a loan from the company's stylesheets, zipped, a loan paid one peso over its
    ' instalment (the rest kept as a credit balance) among them; a batch without loans gives no file.
    ' On the second instalment's due date the statement asks that instalment (capital + interest).
    <Fact>
    Public Sub Extractos_DanLaTablaYElSaldoDelPrestamoPagado()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim sId As String = PrestamoDesembolsado(True, sCtivo)
        Dim sCtivoFavor As String = (CLng(sCtivo) + 1).ToString()
        Dim sIdFavor As String = PrestamoDesembolsado(True, sCtivoFavor)
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearTransaccion()
        Pagar(sId, oCmd, 0)
        Pagar(sIdFavor, oCmd, 0, "113472")
        oCmd.Transaction.Commit() : oGSQL.closeConnection()
        Assert.Equal(1.0, New FRNKatios("DEMO").get_OPrestamoObj(sIdFavor, "").PRSTMSSALDOS.SaldoAFavor)
        Directory.CreateDirectory("Docs/PlantillaDC")
        Dim sLote As String = "Docs/PlantillaDC/lote" & sCtivo & ".xml"
        File.WriteAllText(sLote, "<XMLVALORES><PARAMETROS><ATR ID='FechaPago'>2027/02/15</ATR><ATR ID='FechaExpedicion'>2027/01/20</ATR><ATR ID='Prestamos'>" &
            "<RESPUESTA><PRESTAMOS NDOC='1030405060'><Prstms IdPrestamo='" & sId & "' Ctivo='" & sCtivo & "'/><Prstms IdPrestamo='" & sIdFavor & "' Ctivo='" & sCtivoFavor & "'/></PRESTAMOS></RESPUESTA></ATR></PARAMETROS></XMLVALORES>")
        File.WriteAllText("Docs/PlantillaDC/vacio.xml", "<XMLVALORES><PARAMETROS/></XMLVALORES>")

        ' Each file is looked at as it comes: a batch run in the same second takes the same folder.
        For Each sPlantilla As String In {"AMORTIZACIONES", "EXTRACTOS", "VACIO"}
            Dim oProceso As New PrisaDex.ProcesosEA With {.IdKatios = "DEMO", .TDoc = "CC", .NDoc = "1000", .Estado = "PENDIENTE", .TipoProceso = "EXPORTACION",
                .TipoServicio = "EXTRACTOS", .IdPlantilla = sPlantilla.Replace("VACIO", "AMORTIZACIONES"),
                .Data1 = "<RESPUESTA>LOTE_" & If(sPlantilla = "VACIO", "Docs/PlantillaDC/vacio.xml", sLote) & "</RESPUESTA>"}
            oProceso.IdProceso = New NExportarA(New FRNKatios("DEMO").getEmpresaBDat(), "DEMO").InsertProceso(oProceso)
            Dim sArchivo As String = New FRNKatios("DEMO").CargarPlantilla(oProceso, ".").SelectSingleNode("//LISTA").InnerText.Trim()
            Assert.Equal(sPlantilla <> "VACIO", File.Exists(sArchivo))
            If sPlantilla = "VACIO" Then Continue For
            ' A page a loan, the statements' PDFs in the zip of their batch within it.
            Using oZip = IO.Compression.ZipFile.OpenRead(sArchivo)
                Dim sNombres As String = String.Join("|", oZip.Entries.Select(Function(e) If(e.Name.EndsWith(".zip"),
                    String.Join("|", New IO.Compression.ZipArchive(e.Open()).Entries.Select(Function(i) i.Name)), e.Name)))
                For Each sPrestamo As String In {sCtivo, sCtivoFavor}
                    Assert.Contains("- " & sPrestamo & ".pdf", sNombres)
                Next
            End Using
        Next
        Dim sPaginas As String = String.Join("", Directory.GetFiles("LocalStorage", "*_" & sCtivo & ".html", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        Assert.Contains("<td>1019267</td>", sPaginas)
        Assert.Contains("Saldo de capital 1019269, valor a pagar 113471", sPaginas)
        Assert.Contains("Vence el 2027/01/20", sPaginas)
    End Sub

    ' prestamo_AddMGR (raw XML) creates each loan of the file with its own charges: the first loan's
    ' charge is not written again for the second loan, which has none.
    <Fact>
    Public Sub MigracionPrestamos_CadaPrestamoLlevaSoloSusCargos()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 10000000L).ToString()
        Dim sEncabezado As String = "<IDPRESTAMO>0</IDPRESTAMO><TDOC>1</TDOC><NDOC>1030405060</NDOC><DESCRIPCION>Migrado</DESCRIPCION><IDTIPOPRESTAMO>FIJA</IDTIPOPRESTAMO><PRODUCTO>LIBRANZA</PRODUCTO>" &
            "<FECHACREACION>2026/12/15</FECHACREACION><FECHAINICIAL>2027/01/15</FECHAINICIAL><PLAZO>12</PLAZO><IDESTADO>ACTIVO</IDESTADO><CAPITALINICIAL>1200000</CAPITALINICIAL><CAPITALSOLICITADO>1200000</CAPITALSOLICITADO><INTERESES>2</INTERESES>"
        Dim xRta = New FRNKatios("DEMO").prestamo_AddMGR("<PRESTAMOS TIMPORTACION='CREACION'><PRESTAMO><ENCABEZADO><CTIVO>" & sCtivo & "1</CTIVO>" & sEncabezado & "</ENCABEZADO>" &
            "<CARGOS><CARGO TipoCargo='ADMIN' Nombre='ESTUDIO' Valor='50000' FinIncluido='0' Metodo='FIJO'/></CARGOS></PRESTAMO>" &
            "<PRESTAMO><ENCABEZADO><CTIVO>" & sCtivo & "2</CTIVO>" & sEncabezado & "</ENCABEZADO></PRESTAMO></PRESTAMOS>", False, "1", "80000001", "", "", "", "", "", Nothing, Nothing, False)
        Assert.Equal("0", xRta.SelectSingleNode("//ERROR").InnerText)
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearComando()
        oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar, 30).Value = sCtivo & "_"
        Assert.Equal("1", oGSQL.sql_SeleccionValor("SELECT COUNT(*) FROM PrestamosCargos c JOIN Prestamos p ON p.IdKatios = c.IdKatios AND CAST(p.IdPrestamo AS VARCHAR) = c.IdPrestamo " &
            "WHERE p.IdKatios = 'DEMO' AND CAST(p.Ctivo AS VARCHAR) LIKE @Ctivo", oCmd))
        oGSQL.closeConnection()
    End Sub

    ' prestamos_Simulacion: the plan of the caller's capture, normalised by the company's product, nothing written.
    <Fact>
    Public Sub Simulacion_DaElPlanDelCapitalPedido()
        Dim p As New PRSTSM() : p.CapitalInicial = 2000000 : p.Interes = 2 : p.Plazo = 12
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 2000000 : p.FechaInicial = #1/15/2027#
        Dim xPlan = New FRNKatios("DEMO").prestamos_Simulacion("1", "900", "", p.TraerPlanXML(False).OuterXml)
        ' Pmt(2%, 12, 2000000) = 189119.19, floored.
        Assert.Equal("189119", xPlan.SelectSingleNode("/PRESTAMO/ENCABEZADO/VCuotaCorriente").InnerText)
    End Sub

    ' getPersonasCTA finds the persons by document or name; get_PersonaxIDGeneralJ reads a legal person.
    <Fact>
    Public Sub Personas_SeEncuentranPorNombreYLaJuridicaConSuRepresentante()
        Dim xPersonas = New FRNKatios("DEMO").getPersonasCTA("Perez", "DEMO", False)
        Assert.NotNull(xPersonas.SelectSingleNode("//personas[@tndoc='CC-79000001' and @nombres='Carlos Perez']"))
        Dim oEmpresa = New NPersona(New FRNKatios("DEMO").getEmpresaBDat(), "DEMO").get_PersonaxIDGeneralJ("3", "900000001")
        Assert.Equal("Empresa Demo S.A.S.", oEmpresa.Nombre)
        Assert.Equal("79000001", oEmpresa.NumeroDocRepresentanteLegal)
    End Sub

    ' RNProceso.Ejecutar runs the caller's query in its own transaction and answers its rows.
    <Fact>
    Public Sub Proceso_EjecutarDaLasFilasDeLaConsulta()
        Dim oDatos = New RNProceso("DEMO", "1", "80000001").Ejecutar("SELECT Ctivo, TDoc, NDoc FROM TProcesos WHERE IDKatios = 'DEMO' AND Ctivo IN ('900001', '900002') ORDER BY Ctivo")
        Assert.Equal(2, oDatos.Tables(0).Rows.Count)
        Assert.Equal("52000002", oDatos.Tables(0).Rows(1)("NDoc"))
    End Sub

    ' insertUpdateArchivo through ElraZo (FRNGenerales.insertUpdateArchivoLocal): a person's upload gets the
    ' next name of its folder, is kept under SYNC, moved into the storage's spool and registered in FileSystem.
    <Fact>
    Public Sub Archivo_SeGuardaConElSiguienteNombreYSeRegistra()
        Dim sBase As String = Configuration.ConfigurationManager.AppSettings("pathBaseImg")
        Dim sCons As String = New GSQL(New FRNKatios("DEMO").getEmpresaBDat()).sql_SeleccionValor("SELECT ISNULL(MAX(Cons), 0) + 1 FROM FileSystem WHERE IdKatios = 'DEMO' AND NDoc = '52000002' AND TipoProd = 'Cliente'")
        IO.File.WriteAllText(IO.Directory.CreateDirectory(sBase).FullName & "/subida.pdf", "%PDF-1.4 cedula")
        Dim xRta = New FRNGenerales("DEMO").insertUpdateArchivoLocal("52000002", "DEMO", "CEDULA", "Cedula", "2026/12/15", "Persona\CC\52000002\Cliente\CEDULA", "subida.pdf", "Imagenes",
                                                                   "", ".pdf", "CC", "2026/12/15", "", "", "Cliente", "", "WEB", "1", "")
        Assert.Equal("0", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
        Dim sNombre As String = "CEDULA_52000002_" & sCons & ".pdf"
        Assert.True(IO.File.Exists(sBase & "/Imagenes/DEMO/Persona/CC/52000002/Cliente/CEDULA/" & sNombre))
        Assert.True(IO.File.Exists(sBase & "/SpoolImagenes/Imagenes-DEMO-Persona-CC-52000002-Cliente-CEDULA-" & sNombre))
        Dim oGSQL As New GSQL(New FRNKatios("DEMO").getEmpresaBDat())
        Dim oCmd = oGSQL.crearComando()
        oCmd.Parameters.Add("@Nombre", SqlDbType.VarChar, 200).Value = sNombre
        Assert.Equal("15", oGSQL.sql_SeleccionValor("SELECT fileSize FROM FileSystem WHERE IdKatios = 'DEMO' AND Nombre = @Nombre", oCmd))
        oGSQL.closeConnection()
    End Sub

    ' AddDiarioNotificacion: a mail's journal entry (0903) waiting for the mail engine, with its attachment
    ' under the entry's folder; a required attachment that isn't there answers the code's error.
    <Fact>
    Public Sub Notificacion_DejaLaEntradaEnEsperaConSuAdjunto()
        Dim sAdjunto As String = IO.Path.Combine(IO.Path.GetTempPath(), "Pagare" & DateTime.Now.Ticks & ".pdf")
        IO.File.WriteAllText(sAdjunto, "%PDF-1.4 pagare")
        Dim xRta = New FRNKatios("DEMO").AddDiarioNotificacion("MAIL", "1", "79000001", "990001", "ana@cliente.example", True, "Pagare", sAdjunto)
        Dim sIdDiario As String = xRta.SelectSingleNode("//TRANSACCION/@IdDiario").Value
        Dim xDiario As XmlNode = New FRNKatios("DEMO").get_DetalleDiario(sIdDiario).SelectSingleNode("/RESPUESTA/DIARIO")
        Assert.Equal({"0903", "ESPERA"}, {xDiario.Attributes("IdTrx").Value.Trim(), xDiario.Attributes("Ref2").Value})
        Assert.True(IO.File.Exists("/tmp/sistema/diario/DEMO/" & sIdDiario & "/ADJUNTO/" & IO.Path.GetFileName(sAdjunto)))
        Dim xSinAdjunto = New FRNKatios("DEMO").AddDiarioNotificacion("MAIL", "1", "79000001", "990001", "ana@cliente.example", True, "Pagare", "/tmp/no-existe.pdf")
        Assert.Equal("No se encuentra el archivo: /tmp/no-existe.pdf", xSinAdjunto.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText)
    End Sub

    ' A loan of 1,000 at 2% in 12 instalments of 94.56, with the instalment rounded to hundreds,
    ' gets an instalment of 100.
    <Fact>
    Public Sub Constructor_RedondeaUnaCuotaMenorQueElAjuste()
        Dim p As New PRSTSM() : p.CapitalInicial = 1000 : p.CapitalSolicitado = 1000 : p.Interes = 2 : p.Plazo = 12 : p.ValorCuotaCorriente = 94.56D
        p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Prueba" : p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA"
        p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Dim oPrestamo As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False, iloParametros:=New PrisaDex.Parametros With {.AJCuota = 2})
        Assert.Equal(100D, oPrestamo.ValorCuotaCorriente)
    End Sub

End Class
