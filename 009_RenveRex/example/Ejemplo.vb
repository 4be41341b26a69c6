Imports RenveRex

''' <summary>
''' The README's example of RenveRex: its purposes that no other part calls, each through its public
''' call on the demo company DEMO. Needs the local servers first (tools/servers.sh).
''' </summary>
Module Ejemplo

    Private Function Xml(ByVal s As String) As XmlDocument
        Dim x As New XmlDocument
        x.LoadXml(s)
        Return x
    End Function

    Sub Main()
        Dim sConexion As String = New FRNKatios("DEMO").getEmpresaBDat()
        Dim oCuentas As New ListaCuentas(sConexion, "DEMO")

        ' 1. The cash desk: an opening balance, a receipt, a payment, a notice by SMS.
        Dim oCaja As New Caja(oCuentas, sConexion, "DEMO", "CC", "1000", "127.0.0.1")
        Console.WriteLine("Caja.SaldoInicial: " & oCaja.SaldoInicial(Now, "Socio", "Apertura de caja",
            Xml("<RESPUESTA><CATEGORIAS Categoria=""1001"" Valor=""500000"" Operacion=""DB"" NDocT=""1000"" TDocT=""CC""/><CATEGORIAS Categoria=""1006"" Valor=""500000"" Operacion=""CR"" NDocT=""1000"" TDocT=""CC""/></RESPUESTA>"),
            500000, "1001", 1).OuterXml)
        Console.WriteLine("Caja.Deposito: " & oCaja.Deposito(Now, "Cliente", "Venta de contado",
            Xml("<RESPUESTA><CATEGORIAS Categoria=""1003"" Valor=""150000""/></RESPUESTA>"), 150000, "1001", "Varios", 1).SelectSingleNode("//TRANSACCION").OuterXml)
        Console.WriteLine("Caja.Pago: " & oCaja.Pago(Now, "Proveedor", "Papeleria",
            Xml("<RESPUESTA><CATEGORIAS Categoria=""1004"" Valor=""40000""/></RESPUESTA>"), 40000, "1001", 1).SelectSingleNode("/RESPUESTA/ERROR").OuterXml)
        Console.WriteLine("CajaIC.TransferenciaM1 (consignacion de caja a banco): " & oCaja.TransferenciaM1(Now, "Consignacion", "Consignacion al banco",
            Xml("<RESPUESTA><CATEGORIAS Categoria=""1002"" Valor=""60000""/></RESPUESTA>"), 60000, "1001", 1, "0006", "", "").OuterXml)
        Console.WriteLine("Caja.Pago descuadrado: " & oCaja.Pago(Now, "Proveedor", "Papeleria",
            Xml("<RESPUESTA><CATEGORIAS Categoria=""1004"" Valor=""40000""/></RESPUESTA>"), 45000, "1001", 1).OuterXml)
        Console.WriteLine("Caja.AdministrativoProyVentasMGR 0031 (SMS): " & oCaja.AdministrativoProyVentasMGR(Now, "CC", "1000", "Su pago fue recibido",
            Xml("<RESPUESTA/>"), 0, "1001", 1, "0031", "", "", "300-555 1234").SelectSingleNode("/RESPUESTA/ERROR").OuterXml)
        Console.WriteLine("GestorCaja.AdministrativoProyVentas 0031 (SMS): " & oCaja.AdministrativoProyVentas(Now, "CC", "1000", "Su cuota vence manana",
            Xml("<RESPUESTA/>"), 0, "1001", 1, "0031", "", "", "300 555-1234").SelectSingleNode("/RESPUESTA/ERROR").OuterXml)
        ' ORG, one of the companies whose notices go through contactosolutions, sends it there.
        Dim oCajaORG As New Caja(New ListaCuentas(New FRNKatios("ORG").getEmpresaBDat(), "ORG"), New FRNKatios("ORG").getEmpresaBDat(), "ORG", "CC", "1000", "127.0.0.1")
        Console.WriteLine("Caja.AdministrativoProyVentasMGR 0031 de ORG (SMS por contactosolutions): " & oCajaORG.AdministrativoProyVentasMGR(Now, "CC", "1000", "Su credito fue aprobado",
            Xml("<RESPUESTA/>"), 0, "1001", 1, "0031", "", "", "310 555-0001").SelectSingleNode("/RESPUESTA/ERROR").OuterXml)
        Dim oTrx As New GSQL(sConexion)
        Dim oCmd = oTrx.crearTransaccion()
        Console.WriteLine("Caja.AdministrativoTrx (en la transaccion del llamador): " & oCaja.AdministrativoTrx(Now, "CC", "79000001", "Gestion de cobro",
            Xml("<RESPUESTA/>"), 25000, "1001", 1, "0004", "", "", "", Nothing, Nothing, oCmd).SelectSingleNode("//TRANSACCION/@IdDiario").Value)
        oCmd.Transaction.Commit()
        oTrx.closeConnection()
        ' CajaIC.CRIngresoPagoCuota: the next instalment of DEMO's fixed-instalment loan 990201 paid in cash.
        Dim oPrestamo As New Prestamo(sConexion, "DEMO", "990201")
        Dim xCuota = Xml("<RESPUESTA ModeloVenta="""" Tipo="""" CuentaFondo=""""><CATEGORIAS Categoria=""1001"" Valor=""" & oPrestamo.ValorCuota & """ Operacion=""DB"" NDocT=""52000009"" TDocT=""CC"" IDProducto=""990201"" Memo=""Cuota""/>" &
            "<CATEGORIAS Categoria=""990201"" Valor=""" & oPrestamo.ValorCapitalCuota & """ Operacion=""CR"" NDocT=""52000009"" TDocT=""CC"" IDProducto=""990201"" Memo=""Capital""/>" &
            "<CATEGORIAS Categoria=""1101"" Valor=""" & (oPrestamo.ValorCuota - oPrestamo.ValorCapitalCuota) & """ Operacion=""CR"" NDocT=""52000009"" TDocT=""CC"" IDProducto=""990201"" Memo=""Interes""/></RESPUESTA>")
        Console.WriteLine("CajaIC.CRIngresoPagoCuota (cuota " & oPrestamo.NumeroCuota & " de " & oPrestamo.ValorCuota & "): " &
            oCaja.CRIngresoPagoCuota(Now, "Ana Ruiz", "Pago Cuota " & oPrestamo.NumeroCuota, xCuota, oPrestamo.ValorCuota, "990201", "", "", "0810").SelectSingleNode("/RESPUESTA/ERROR").OuterXml)
        oPrestamo = New Prestamo(sConexion, "DEMO", "990201")
        Console.WriteLine("  prestamo 990201: siguiente cuota " & oPrestamo.NumeroCuota & ", saldo " & oPrestamo.ValorSaldoPrestamo & ", cuenta " & oCuentas.Item("990201").Saldo)
        Console.WriteLine("  SMS recibidos: " & New Net.WebClient().DownloadString("http://127.0.0.1:8131/messages?telefono=3005551234"))
        Console.WriteLine("  SMS recibidos de ORG: " & New Net.WebClient().DownloadString("http://127.0.0.1:8131/messages?telefono=3105550001"))

        ' 2. Mail: the validation mail through the SMTP server, and the notification the mail engine sends.
        Dim oEnvio As New EnvioCorreos("DEMO")
        oEnvio.sIDKEY = "K1"
        oEnvio.enviarMailValidacion("ana@cliente.example", "VC", "Ana")
        Console.WriteLine("EnvioCorreos.enviarMailValidacion: correos en el servidor SMTP: " &
                          New Net.WebClient().DownloadString("http://127.0.0.1:1080/api/email").Split({"""subject"":"}, StringSplitOptions.None).Length - 1)
        Dim oNotif As New CorreoMotorNotif()
        Dim sError As String = ""
        Dim sIdDiario As String = oNotif.GenerarTrasaccionDiarioVC("DEMO", "CC", "1000", "ana@cliente.example", "K1", sError)
        oNotif.CuerpoMsjValidacionCorreo("DEMO", "ana@cliente.example", "http://127.0.0.1:8080", "K1", sIdDiario, sError)
        Console.WriteLine("CorreoMotorNotif: " & oNotif.ArmarXMLNotificacion("DEMO", sIdDiario, "ana@cliente.example", "OUTPUT", "Validacion de correo", sError))

        ' 3. Accounts: the balances after the movements above.
        For Each sId As String In {"1001", "1003", "1004", "1006"}
            Dim oCuenta As Cuenta = oCuentas.Item(sId)
            Console.WriteLine("Cuenta " & sId & " " & oCuenta.Nombre & ": saldo " & oCuenta.Saldo)
        Next

        ' 6. Holidays, associates, persons, the journal's extra data.
        Dim lFestivos = New NFestivos(sConexion, "DEMO").get_Festivos()
        Console.WriteLine("NFestivos: " & lFestivos.Count & " festivos, el primero " & lFestivos(0).Fecha.ToString("yyyy-MM-dd") & " " & lFestivos(0).Descripcion)
        For Each oAsociado In New NAsociado(sConexion, "DEMO").AsociadosxGrupo("1")
            Console.WriteLine("NAsociado: " & oAsociado.Nombre & " aporte " & oAsociado.DN1)
        Next
        Dim oFondeadores As New NFondeador(sConexion, "DEMO")
        Console.WriteLine("NFondeador: " & oFondeadores.Fondeadores.Count & " fondeadores; " & oFondeadores.FondeadoreXDocumento("NIT-900100200").Nombre &
                          ", plantillas " & oFondeadores.getPlantillasFondeador("NIT-900100200").OuterXml)
        Console.WriteLine("NPersona: " & New NPersona(sConexion, "DEMO").get_PersonaxIDGeneralN("CC", "79000001").Nombre1)
        Dim oGSQL As New GSQL(sConexion)
        Dim lError As Long
        Dim oDetalle As New PrisaDex.DetalleRegistroTRX With {.IdDiario = sIdDiario, .Data1 = "Entrega de pagare", .Data2 = "", .Data3 = "", .Data4 = "",
            .Data5 = "", .Ref1 = "", .Ref2 = "", .Tipo = "DOCUMENTO", .Fecha1 = Today, .Fecha2 = Today, .Fecha3 = Today}
        Dim oDiario As New NDiario(sConexion, "DEMO")
        oDiario.registrarDetalleTRX(oGSQL.crearComando(lError, sError), oDetalle, lError, sError)
        oGSQL.closeConnection()
        Console.WriteLine("NDiario.registrarDetalleTRX: error " & lError)

        ' 5. Export: a new company cloned from DEMO onto a database that exists.
        Dim oExportar As New NExportarA(sConexion, "DEMO")
        Dim sBaseDatos As String = New GSQL(sConexion).sql_SeleccionValor("SELECT current_database()")
        Dim sEmpresa As String = "E" & (DateTime.Now.Ticks Mod 100000000L)
        Console.WriteLine("NExportarA.existeBD(" & sBaseDatos & "): " & oExportar.existeBD(sBaseDatos) & ", existeBD(" & sEmpresa & "): " & oExportar.existeBD(sEmpresa))
        Dim sClonar As String = "<PARAMETROS><PARAMETRO ID='NOMEMP'>Empresa " & sEmpresa & "</PARAMETRO><PARAMETRO ID='BDTEMP'>" & sBaseDatos & "</PARAMETRO></PARAMETROS>"
        Console.WriteLine("NExportarA.migrarCrearKatiosBDOrigen: " & oExportar.migrarCrearKatiosBDOrigen("DEMO", sEmpresa, sClonar).OuterXml & " " &
                          oExportar.getEmpresasKatios().SelectSingleNode("//Katios[@IdKatios='" & sEmpresa & "']").OuterXml & "; otra vez: " &
                          oExportar.migrarCrearKatiosBDOrigen("DEMO", sEmpresa, sClonar).SelectSingleNode("//ERROR").OuterXml)

        ' 7 and 8. A loan made by the engine and disbursed, an instalment paid (procesarPagoTrx) and its balances.
        Dim p As New PRSTSM() : p.CapitalInicial = 1200000 : p.Interes = 2 : p.Plazo = 12 : p.TDoc = "1" : p.NDoc = "1030405060" : p.Descripcion = "Ejemplo"
        p.IdLorrinix = "DEMO" : p.Producto = "LIBRANZA" : p.IdTipoPrestamo = "FIJA" : p.CapitalSolicitado = 1200000 : p.FechaCreacion = #12/15/2026# : p.FechaInicial = #1/15/2027#
        Dim oCredito As New PRSTSM("DEMO", "1", "80000001", "", p.TraerPlanXML(False).OuterXml, False)
        oCredito.CrearCuenta = 1 : oCredito.IdPrestamo = "0" : oCredito.Ctivo = DateTime.Now.Ticks Mod 100000L
        Console.WriteLine("FRNKatios.prestamos_add: " & New FRNKatios("DEMO").prestamos_add(oCredito, 0).SelectSingleNode("//ERROR").OuterXml & " prestamo " & oCredito.IdPrestamo)
        Console.WriteLine("FRNKatios.prestamos_Desembolso: " & New FRNKatios("DEMO").prestamos_Desembolso("1", "80000001", "", oCredito.IdPrestamo, 1200000, #12/15/2026#, "Desembolso",
            sXMLGiro:="<RESPUESTA IDCUENTA=""1002""><CUENTA VALOR=""1200000"" IDCUENTADDESEMBOLSODESTINO=""1002""/></RESPUESTA>", dFechaInicial:=#12/15/2026#).OuterXml)
        Console.WriteLine("FRNKatios.procesarPagoTrx: " & New FRNLorrinix("DEMO").procesarPagoTRXWeb("1", "80000001", "", New FRNKatios("DEMO").get_OPrestamoXML(oCredito.IdPrestamo, "", "1", False, "", True).OuterXml,
            "<PARAMETROS><ATRIBUTO ID='VLR'>113471</ATRIBUTO><ATRIBUTO ID='FPG'>2027/01/15</ATRIBUTO><ATRIBUTO ID='REF'>CAJA</ATRIBUTO><ATRIBUTO ID='APLContabilidad'>1</ATRIBUTO></PARAMETROS>",
            False, "", "", "", "1002").OuterXml)
        Dim oSaldos As PrestamosSdos = New FRNKatios("DEMO").get_OPrestamoObj(oCredito.IdPrestamo, "").PRSTMSSALDOS
        Console.WriteLine("PrestamosSdos: Cpagadas " & oSaldos.Cpagadas & ", KPAGADO " & oSaldos.KPAGADO & ", IPAGADO " & oSaldos.IPAGADO & ", SaldoCapital " & oSaldos.SaldoCapital)
        Dim oKatiosSdos As New FRNKatios("DEMO")
        oKatiosSdos.agregarPrstmsLiquidacion(oKatiosSdos.get_OPrestamoXML(oCredito.IdPrestamo, "", "1", False, "", True), oSaldos.SaldoCapital, #2/15/2027#, "RETAN", "<SALDOSCORTE/>")
        Console.WriteLine("PrstmsLiquidaciones: " & oKatiosSdos.SP_GetLiquidacionXDocumento("1", "1030405060", "RETAN").SelectSingleNode("//LIQUIDACION[@Ctivo='" & oCredito.Ctivo & "']").OuterXml)
        ' 4. A migration file run as a process: its movements are stored, the payment of the loan of its
        ' Ctivo (the loan above) goes through the loan engine, and the process ends at 100.
        Dim oProceso As New PrisaDex.ProcesosEA With {.IdKatios = "DEMO", .TDoc = "CC", .NDoc = "1000", .Estado = "PENDIENTE",
            .TipoProceso = "IMPORTACION", .TipoServicio = "MIGRACION", .Data1 = "<RESPUESTA/>", .IdPlantilla = "1", .NombreArchivoE = "datos.xml"}
        oProceso.IdProceso = oExportar.InsertProceso(oProceso)
        IO.Directory.CreateDirectory("MIGRACION")
        IO.File.WriteAllText("MIGRACION/datos&param.xml", "<PRESTAMOS TIMPORTACION='ACTUALIZACION'><PRESTAMO><ENCABEZADO><CTIVO>" & oCredito.Ctivo & "</CTIVO></ENCABEZADO>" &
            "<TRXS><TRX TIPO='PAGO' REFERENCIA='VENTANILLA' FECHA='2027/02/15' VALOR='113471'/></TRXS></PRESTAMO></PRESTAMOS>")
        IO.File.WriteAllText("MIGRACION/param.xml", "<PARAMETROS><DESDE>20270201</DESDE><HASTA>20270228</HASTA><CORTE>False</CORTE><PROCESO>False</PROCESO></PARAMETROS>")
        Console.WriteLine("FRNMigracion.migrarTRX: " & New FRNMigracion("DEMO").migrarTRX("MIGRACION/datos&param.xml", oProceso).OuterXml &
                          ", avance " & oExportar.getOProcesoEA(oProceso.IdProceso).Avance & ", " &
                          New FRNKatios("DEMO").getPrstmsMovimientos(#2/28/2027#, #2/1/2027#, oProceso.IdProceso).SelectSingleNode("//PRSTMSMovimientos").OuterXml)
        oSaldos = New FRNKatios("DEMO").get_OPrestamoObj(oCredito.IdPrestamo, "").PRSTMSSALDOS
        Console.WriteLine("  PrestamosSdos tras la migracion: Cpagadas " & oSaldos.Cpagadas & ", KPAGADO " & oSaldos.KPAGADO & ", IPAGADO " & oSaldos.IPAGADO & ", SaldoCapital " & oSaldos.SaldoCapital)
        ' 8. FRNKatiosMC: the amortization table and the statement of that loan, run as processes of DEMO's templates.
        IO.Directory.CreateDirectory("Docs/PlantillaDC")
        IO.File.WriteAllText("Docs/PlantillaDC/lote.xml", "<XMLVALORES><PARAMETROS><ATR ID='FechaPago'>2027/01/15</ATR><ATR ID='FechaExpedicion'>2027/01/20</ATR>" &
            "<ATR ID='Prestamos'><RESPUESTA><PRESTAMOS NDOC='1030405060'><Prstms IdPrestamo='" & oCredito.IdPrestamo & "'/></PRESTAMOS></RESPUESTA></ATR></PARAMETROS></XMLVALORES>")
        For Each sPlantilla As String In {"AMORTIZACIONES", "EXTRACTOS"}
            Dim oLote As New PrisaDex.ProcesosEA With {.IdKatios = "DEMO", .TDoc = "CC", .NDoc = "1000", .Estado = "PENDIENTE", .TipoProceso = "EXPORTACION",
                .TipoServicio = "EXTRACTOS", .IdPlantilla = sPlantilla, .Data1 = "<RESPUESTA>LOTE_Docs/PlantillaDC/lote.xml</RESPUESTA>"}
            oLote.IdProceso = oExportar.InsertProceso(oLote)
            Dim sZip As String = New FRNKatios("DEMO").CargarPlantilla(oLote, ".").SelectSingleNode("//LISTA").InnerText.Trim()
            Console.WriteLine("FRNKatios.CargarPlantilla " & sPlantilla & ": " & sZip & " " & String.Join(", ", IO.Compression.ZipFile.OpenRead(sZip).Entries.Select(Function(e) e.Name)))
        Next

        ' 12. The loan engine's other purposes: a simulation, persons, a query run as a process's, an upload, a mail's journal entry.
        Dim pSim As New PRSTSM() : pSim.CapitalInicial = 2000000 : pSim.Interes = 2 : pSim.Plazo = 12
        pSim.IdLorrinix = "DEMO" : pSim.Producto = "LIBRANZA" : pSim.IdTipoPrestamo = "FIJA" : pSim.CapitalSolicitado = 2000000 : pSim.FechaInicial = #1/15/2027#
        Console.WriteLine("FRNKatios.prestamos_Simulacion: " & New FRNKatios("DEMO").prestamos_Simulacion("1", "900", "", pSim.TraerPlanXML(False).OuterXml).SelectSingleNode("//VCuotaCorriente").OuterXml)
        Console.WriteLine("FRNKatios.getPersonasCTA: " & New FRNKatios("DEMO").getPersonasCTA("Perez", "DEMO", False).OuterXml)
        Dim oEmpresa = New NPersona(sConexion, "DEMO").get_PersonaxIDGeneralJ("3", "900000001")
        Console.WriteLine("NPersona.get_PersonaxIDGeneralJ: " & oEmpresa.Nombre & ", representante " & oEmpresa.NumeroDocRepresentanteLegal)
        Console.WriteLine("RNProceso.Ejecutar: " & New RNProceso("DEMO", "1", "80000001").Ejecutar("SELECT Ctivo, Estado FROM TProcesos WHERE IDKatios = 'DEMO' AND Ctivo LIKE '9000%'").Tables(0).Rows.Count & " procesos")
        Dim sSubidas As String = Configuration.ConfigurationManager.AppSettings("pathBaseImg")
        IO.Directory.CreateDirectory(sSubidas) : IO.File.WriteAllText(sSubidas & "/cedula.pdf", "%PDF-1.4 cedula")
        Console.WriteLine("FRNGenerales.insertUpdateArchivoLocal: " & New FRNGenerales("DEMO").insertUpdateArchivoLocal("79000001", "DEMO", "CEDULA", "Cedula", Today.ToString("yyyy/MM/dd"),
            "Persona\CC\79000001\Cliente\CEDULA", "cedula.pdf", "Imagenes", "", ".pdf", "CC", Today.ToString("yyyy/MM/dd"), "", "", "Cliente", "", "WEB", "1", "").OuterXml & " " &
            New GSQL(sConexion).sql_SeleccionValor("SELECT TOP 1 Nombre FROM FileSystem WHERE IdKatios = 'DEMO' AND NDoc = '79000001' AND Tipo = 'CEDULA' ORDER BY FechaSubida DESC"))
        IO.File.WriteAllText(sSubidas & "/pagare.pdf", "%PDF-1.4 pagare")
        Console.WriteLine("FRNKatios.AddDiarioNotificacion: " & New FRNKatios("DEMO").AddDiarioNotificacion("MAIL", "1", "79000001", oCredito.IdPrestamo, "ana@cliente.example", True, "Pagare", sSubidas & "/pagare.pdf").SelectSingleNode("//TRANSACCION").OuterXml)

        ' 7. Application checks: a change to DESEMBOLSO with an active reason is refused.
        Console.WriteLine("ValidaSolicitud.validaCuasales: " & New ValidaSolicitud().validaCuasales(New PrisaDex.Solicitud With {.EstadoA = "RADICACION",
            .Estado = "DESEMBOLSO", .Causales = New List(Of PrisaDex.Causales) From {New PrisaDex.Causales With {.Estado = "ACTIVO"}}}))

        ' 9. Servidor.asmx: audits, service status, novelties, graphs by level, the dynamic menu; WFST.asmx's posting flows.
        Dim oKatios As New FRNKatios("DEMO")
        oKatios.insUpdDelValoresDiferentes("1501", "PRESTAMO", "TASA", "2.10", "2.00", "TASA", "1", "Tasa distinta a la pactada")
        Console.WriteLine("FRNKatios.getAuditoriaGeneral: " & oKatios.getAuditoriaGeneral("TASA", 1).OuterXml)
        Console.WriteLine("FRNKatios.getStatusServicio: " & oKatios.getStatusServicio().SelectSingleNode("//StatusServicios").OuterXml)
        Dim oMov As New Movimiento(sConexion, oCuentas, "DEMO", Now, "CC", "1000", "0004", "1001", 0, "", "", New XmlDocument, 1)
        oMov.registrarNovedad("1501", "<NOVEDAD Tipo=""2"" Estado=""1"" TipoTercero=""1""/>", "Cambio de pagaduria")
        Console.WriteLine("FRNKatios.buscarNovedades: " & oKatios.buscarNovedades("<B><Descripcion>pagaduria</Descripcion><Tipo>2</Tipo><Estado>1</Estado><FechaI>" &
            Today.ToString("yyyy-MM-dd") & "</FechaI><FechaF>" & Today.ToString("yyyy-MM-dd") & "</FechaF><TipoTercero>1</TipoTercero></B>").DocumentElement.ChildNodes.Count & " novedades hoy")
        Console.WriteLine("FRNKatios.cargarGraficasNiv1: " & oKatios.cargarGraficasNiv1("CC", "1000").OuterXml)
        Console.WriteLine("FRNKatios.cargarGraficasNiv2: " & oKatios.cargarGraficasNiv2("R1", "CC", "1000").OuterXml)
        Console.WriteLine("FRNKatios.cargarGraficasNiv3: " & oKatios.cargarGraficasNiv3("11").OuterXml)
        Console.WriteLine("FRNKatios.traerMenuDinamicoSECOpciones: " & oKatios.traerMenuDinamicoSECOpciones("WEB", "ADMINISTRADOR").OuterXml)
        ' WFST.asmx: a transaction's definition and the loan's balances made postings on the company's accounts.
        Dim oFlujo As New PRSTSM() : oFlujo.IdPrestamo = 1501 : oFlujo.TDoc = "CC" : oFlujo.NDoc = "79000001"
        Console.WriteLine("PRSTSM.getXMLFlujos: " & oFlujo.getXMLFlujos(Xml("<TRX IDTRX=""0805""><L IDREF=""FR"" TERCERO=""@IDEmpresa"" OP=""DB"" IDCTA=""1001"" MEMO=""@FIJO/Fondo de reserva""/>" &
            "<L IDREF=""VCONSIGNAR"" TERCERO=""@Cliente"" OP=""DB"" IDCTA=""@IdDestino""/></TRX>").DocumentElement, Xml("<DEF><CUENTAS><CUENTA TIPO=""IdDestino"" VALOR=""1005""/></CUENTAS>" &
            "<TERCEROS><TERCERO TIPO=""IUEmpresa"" VALOR=""900000001""/></TERCEROS><SALDOS><SALDO TIPO=""FReserva"" VALOR=""12000""/><SALDO TIPO=""VCONSIGNAR"" VALOR=""-12000""/></SALDOS></DEF>"), oCuentas).OuterXml)

        ' 10. frmEnviarMensajes: a notice's PDF and body from the company's stylesheets, under its journal entry.
        Dim xSolicitud As New XmlDocument
        xSolicitud.LoadXml("<SOLICITUD IdSolicitud=""77"" Nombres=""Ana Ruiz"" TDoc=""CC"" NDoc=""52000009"" Valor=""3500000"" Estado=""APROBADA""/>")
        Call New frmEnviarMensajes().generarCorreo("DEMO", "Notificacion.xsl", "NotificacionCuerpo.xsl", xSolicitud, sIdDiario, "77", sError)
        For Each sArchivo In IO.Directory.GetFiles("/tmp/sistema/diario/DEMO/" & sIdDiario, "77_*", IO.SearchOption.AllDirectories)
            Console.WriteLine("frmEnviarMensajes.generarCorreo: " & sArchivo & " (" & New IO.FileInfo(sArchivo).Length & " bytes)")
        Next

        ' 11. PrisaDex's account statement from an amortization and the payment of its first installment.
        Dim xAmortizacion = Xml("<EXTRACTO><PRESTAMO><ENCABEZADO><Valor>1000000</Valor></ENCABEZADO><PRESTAMOSCARGOS/><AmortizacionAlDia>" &
            "<Cuota NoCuota='1' Estado='2' FechaVencimiento='2026/02/15' Capital='80000' Interes='20000' CuotaTotal='100000'>" &
            "<Diario FechaEfectiva='2026/02/14' Dato2='VENTANILLA'><PrstmsEnc REFERENCIA='NORMAL' IdTrx='5003' SALDO='0' IdDiario='10' VALOR='100000'>" &
            "<Detalle NombreCuenta='KPAGADO' Debito='80000' Credito='0'/><Detalle NombreCuenta='IPAGADO' Debito='20000' Credito='0'/></PrstmsEnc></Diario></Cuota>" &
            "</AmortizacionAlDia></PRESTAMO></EXTRACTO>")
        Console.WriteLine("Extracto.crearXMLExtracto: " & New PrisaDex.Extracto().crearXMLExtracto(xAmortizacion).SelectSingleNode("//Cuota").OuterXml)

        ' 10. CsvFile: a CSV of the balances.
        Using oCsv As New CsvFile.CsvFileWriter("saldos.csv")
            oCsv.WriteRow(New List(Of String) From {"Cuenta", "Saldo"})
            oCsv.WriteRow(New List(Of String) From {oCuentas.Item("1001").Nombre, oCuentas.Item("1001").Saldo.ToString()})
        End Using
        Console.WriteLine("CsvFile: " & IO.File.ReadAllText("saldos.csv").Replace(vbCrLf, " | ").Replace(vbLf, " | "))
    End Sub

End Module
