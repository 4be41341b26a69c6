Imports System.IO
Imports RenveRex

' Processes and migration (NExportarA, FRNMigracion, the error report IError), a process's state
' changes (RNProceso.cambiarEstado) and the application checks (ValidaSolicitud) of the demo company.
Public Class ProcesosTests

    Private Shared ReadOnly gsConexion As String = New FRNKatios("DEMO").getEmpresaBDat()

    Private Shared Function NuevoProceso(ByVal sTipoServicio As String) As PrisaDex.ProcesosEA
        Dim oProceso As New PrisaDex.ProcesosEA With {.IdKatios = "DEMO", .TDoc = "CC", .NDoc = "1000", .Estado = "PENDIENTE",
            .TipoProceso = "IMPORTACION", .TipoServicio = sTipoServicio, .Data1 = "<RESPUESTA/>", .IdPlantilla = "1", .NombreArchivoE = "datos.xml"}
        oProceso.IdProceso = New NExportarA(gsConexion, "DEMO").InsertProceso(oProceso)
        Return oProceso
    End Function

    <Fact>
    Public Sub Proceso_AvanzaTerminaYDejaSuArchivo()
        Dim sServicio As String = "S" & (DateTime.Now.Ticks Mod 100000000L)
        Dim oExportar As New NExportarA(gsConexion, "DEMO")
        Dim oProceso = NuevoProceso(sServicio)
        Assert.Equal(oProceso.IdProceso, oExportar.get_ProcesosxEstado("PENDIENTE", sServicio).Single().IdProceso)

        oProceso.Estado = "EN PROCESO" : oProceso.Avance = 40
        oExportar.updateProceso(oProceso)
        Assert.Equal(40, oExportar.getOProcesoEA(oProceso.IdProceso).Avance)
        Assert.Equal("EN PROCESO", oExportar.get_ProcesosServicioProcecos(sServicio).Single().Estado)
        Assert.Equal("", oExportar.validarProceso(oProceso.IdProceso))

        oProceso.Estado = "TERMINADO" : oProceso.Avance = 100 : oProceso.Archivo = "salida/datos.csv"
        oExportar.updateProceso(oProceso)
        Assert.Equal("salida/datos.csv", oExportar.validarProceso(oProceso.IdProceso))
        Assert.Empty(oExportar.get_ProcesosServicioProcecos(sServicio))
    End Sub

    ' A migration file run as a process: its movement is stored and paid, through the loan engine, to
    ' the loan of the file's Ctivo (SP_GETPRESTAMO's type 2), whose balances take the instalment.
    <Fact>
    Public Sub Migracion_GuardaLosMovimientosDelArchivoYPagaElPrestamo()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim sId As String = PrestamoMotorTests.PrestamoDesembolsado(True, sCtivo)
        Directory.CreateDirectory("MIGRACION")
        File.WriteAllText("MIGRACION/datos" & sCtivo & "&param.xml",
            "<PRESTAMOS TIMPORTACION='ACTUALIZACION'><PRESTAMO><ENCABEZADO><CTIVO>" & sCtivo & "</CTIVO></ENCABEZADO><TRXS>" &
            "<TRX TIPO='PAGO' REFERENCIA='VENTANILLA' FECHA='2027/01/15' VALOR='113471'/></TRXS></PRESTAMO></PRESTAMOS>")
        File.WriteAllText("MIGRACION/param.xml", "<PARAMETROS><DESDE>20270101</DESDE><HASTA>20270131</HASTA><CORTE>False</CORTE><PROCESO>False</PROCESO></PARAMETROS>")
        Dim oProceso = NuevoProceso("MIGRACION")

        Dim xRta = New FRNMigracion("DEMO").migrarTRX("MIGRACION/datos" & sCtivo & "&param.xml", oProceso)
        Assert.Equal("0", xRta.SelectSingleNode("//ERROR").InnerText)
        Assert.Equal(100, New NExportarA(gsConexion, "DEMO").getOProcesoEA(oProceso.IdProceso).Avance)
        Dim xMov = New FRNKatios("DEMO").getPrstmsMovimientos(#1/31/2027#, #1/1/2027#, oProceso.IdProceso).SelectSingleNode("//PRSTMSMovimientos")
        Assert.Equal(sCtivo, xMov.Attributes("Ctivo").Value)
        Assert.Equal("113471.00", xMov.Attributes("Valor").Value)
        Dim oSaldos As PrestamosSdos = New FRNKatios("DEMO").get_OPrestamoObj(sId, "").PRSTMSSALDOS
        Assert.Equal({1.0, 1200000.0 - 89471.0}, {CDbl(oSaldos.Cpagadas), oSaldos.SaldoCapital})

        xRta = New FRNMigracion("DEMO").migrarTRX("NOEXISTE/datos&param.xml", oProceso)
        Assert.Equal("Directorio no existe", xRta.SelectSingleNode("//DESCRIPCION").InnerText)
    End Sub

    ' A sale's migration (prestamo_AddVentaMGRV2) with two loans: each loan takes its own start date
    ' and office. The product needs its abbreviation (IdSiglaPrd) for the loan's description.
    <Fact>
    Public Sub MigracionVentas_CadaPrestamoTomaSusPropiosDatos()
        ConservarAppSettings()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmd = oGSQL.crearComando()
        oCmd.CommandText = "UPDATE ProductosxFondo SET IdSiglaPrd = 'LB' WHERE IdKatios = 'DEMO' AND Nombre = 'LIBRANZA' AND IdSiglaPrd IS NULL"
        oGSQL.SQL_EjecutaSentencia(oCmd)
        oGSQL.closeConnection()
        Directory.CreateDirectory("MIGRACION")
        File.WriteAllText("MIGRACION/ventas" & sCtivo & ".xml", "<VENTAS><VENTA>" &
            "<PRESTAMO Ctivo='" & sCtivo & "' Producto='LIBRANZA' Valor='1000000' TDoc='1' NDoc='1030405060' Plazo='12' Interes='2' FechaInicio='2027/01/15' Oficina='1'/>" &
            "<PRESTAMO Ctivo='" & sCtivo & "1' Producto='LIBRANZA' Valor='2000000' TDoc='1' NDoc='1030405060' Plazo='12' Interes='2' FechaInicio='2027/03/15' Oficina='2'/></VENTA></VENTAS>")

        Dim xRta = New FRNKatios("DEMO").prestamo_AddVentaMGRV2("MIGRACION/ventas" & sCtivo & ".xml", "1", "80000001", "")
        Assert.Equal("0", xRta.SelectSingleNode("//ERROR").InnerText)
        Dim xSegundo = New FRNKatios("DEMO").get_PrestamoxPersona("DEMO", "1030405060").SelectSingleNode("//Prstms[@Ctivo='" & sCtivo & "1']")
        Assert.Equal({"2027-03-15", "2"}, {xSegundo.Attributes("FechaInicial").Value, xSegundo.Attributes("OFCodigo").Value})
    End Sub

    ' A DC transaction whose transfer the cash desk refuses (its account doesn't exist) makes the
    ' file's answer carry the cash desk's error, not a success.
    <Fact>
    Public Sub TrxDC_UnaTransferenciaRechazadaDaSuError()
        Directory.CreateDirectory("MIGRACION")
        File.WriteAllText("MIGRACION/trxdc.xml", "<TRXS><TRX><ENCABEZADO><Fecha>2027/01/15</Fecha><Tdoc>CC</Tdoc><Ndoc>1000</Ndoc>" &
            "<Memo>Traslado</Memo><Valor>5000</Valor><Cuenta>999999999999</Cuenta><Canal>Varios</Canal><Referencia>R1</Referencia>" &
            "<IdTrx>0004</IdTrx></ENCABEZADO><RESPUESTA><CATEGORIAS Categoria='1003' Valor='5000'/></RESPUESTA></TRX></TRXS>")
        Dim xRta = New FRNKatios("DEMO").trxDC_AddMGR("MIGRACION/trxdc.xml", Nothing)
        Assert.Contains("Error al obtener cuenta", xRta.SelectSingleNode("/RESPUESTA/ERROR").InnerText)
    End Sub

    ' Export: a new company cloned from the demo company's row onto a database that exists (existeBD
    ' asks the server's catalogue); the same company again answers the code's error 10.
    <Fact>
    Public Sub MigrarCrearKatios_CreaLaEmpresaSobreUnaBaseQueExiste()
        Dim oExportar As New NExportarA(gsConexion, "DEMO")
        Dim sBaseDatos As String = New GSQL(gsConexion).sql_SeleccionValor("SELECT current_database()")
        Dim sEmpresa As String = "E" & (DateTime.Now.Ticks Mod 100000000L)
        Assert.Equal("1", oExportar.existeBD(sBaseDatos))
        Assert.Equal("0", oExportar.existeBD(sEmpresa))
        Dim sParametros As String = "<PARAMETROS><PARAMETRO ID='NOMEMP'>Empresa " & sEmpresa & "</PARAMETRO><PARAMETRO ID='BDTEMP'>" & sBaseDatos & "</PARAMETRO></PARAMETROS>"

        Assert.Equal("0", oExportar.migrarCrearKatiosBDOrigen("DEMO", sEmpresa, sParametros).SelectSingleNode("//ERROR").InnerText)
        Dim xEmpresa = oExportar.getEmpresasKatios().SelectSingleNode("//Katios[@IdKatios='" & sEmpresa & "']")
        Assert.Equal("Empresa " & sEmpresa, xEmpresa.Attributes("Empresa").Value)
        Assert.Equal("1", oExportar.existeBD(xEmpresa.Attributes("BaseDatos").Value))
        Assert.Equal("10", oExportar.migrarCrearKatiosBDOrigen("DEMO", sEmpresa, sParametros).SelectSingleNode("//ERROR").InnerText)
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmd = oGSQL.crearComando()
        oCmd.CommandText = "DELETE FROM Katios WHERE IdKatios = @IdKatios"
        oCmd.Parameters.Add("@IdKatios", SqlDbType.VarChar, 20).Value = sEmpresa
        oGSQL.SQL_EjecutaSentencia(oCmd)
        oGSQL.closeConnection()
    End Sub

    ' An adjustment's simulated lines become its TRXS and its CONTABILIDAD whatever the account's name.
    <Fact>
    Public Sub Ajustes_HomologanLasCuentasConApostrofoOAmpersand()
        Dim xSimulacion As New XmlDocument
        xSimulacion.LoadXml("<DETALLES><DETALLE ACCION='DB' NOMBRE=""Seguro D'Angelo &amp; Cia"" VALOR='1500'/></DETALLES>")
        Dim oKatios As New FRNKatios("DEMO")
        Dim xTrxs As XmlDocument = oKatios.homologarEstructura(xSimulacion)
        Assert.Equal("Seguro D'Angelo & Cia", xTrxs.SelectSingleNode("TRXS/TRX[@DB='1500']/@NombreCuenta").Value)
        oKatios.appendXMLContabilidadCuenta(xSimulacion, xTrxs)
        Assert.Equal("Seguro D'Angelo & Cia", xTrxs.SelectSingleNode("TRXS/CONTABILIDAD/CUENTA[@DEBITO='1500']/@NOMBRE").Value)
    End Sub

    <Fact>
    Public Sub ValidaCausales_NoDejaPasarAlDesembolsoConUnaCausalActiva()
        Dim oSolicitud As New PrisaDex.Solicitud With {.EstadoA = "RADICACION", .Estado = "DESEMBOLSO",
            .Causales = New List(Of PrisaDex.Causales) From {New PrisaDex.Causales With {.Estado = "ACTIVO"}}}
        Assert.False(New ValidaSolicitud().validaCuasales(oSolicitud))
        oSolicitud.Causales(0).Estado = "INACTIVO"
        Assert.True(New ValidaSolicitud().validaCuasales(oSolicitud))
        oSolicitud.Causales(0).Estado = "ACTIVO" : oSolicitud.Estado = "ANALISIS"
        Assert.True(New ValidaSolicitud().validaCuasales(oSolicitud))
    End Sub

    <Fact>
    Public Sub Migracion_GuardaUnaReferenciaConApostrofo()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Directory.CreateDirectory("MIGRACION")
        File.WriteAllText("MIGRACION/apos" & sCtivo & "&param.xml",
            "<PRESTAMOS TIMPORTACION='ACTUALIZACION'><PRESTAMO><ENCABEZADO><CTIVO>" & sCtivo & "</CTIVO></ENCABEZADO><TRXS>" &
            "<TRX TIPO='PAGO' REFERENCIA=""ABONO D'ANGELO"" FECHA='2027/01/15' VALOR='1000'/></TRXS></PRESTAMO></PRESTAMOS>")
        File.WriteAllText("MIGRACION/param.xml", "<PARAMETROS><DESDE>20270101</DESDE><HASTA>20270131</HASTA><CORTE>False</CORTE><PROCESO>False</PROCESO></PARAMETROS>")
        Dim oProceso As New PrisaDex.ProcesosEA With {.IdKatios = "DEMO", .TDoc = "CC", .NDoc = "1000", .Estado = "PENDIENTE",
            .TipoProceso = "IMPORTACION", .TipoServicio = "MIGRACION", .Data1 = "<RESPUESTA/>", .IdPlantilla = "1", .NombreArchivoE = "datos.xml"}
        oProceso.IdProceso = New NExportarA(New FRNKatios("DEMO").getEmpresaBDat(), "DEMO").InsertProceso(oProceso)

        Dim xRta = New FRNMigracion("DEMO").migrarTRX("MIGRACION/apos" & sCtivo & "&param.xml", oProceso)
        Assert.Equal("0", xRta.SelectSingleNode("//ERROR").InnerText)
        Dim xMov = New FRNKatios("DEMO").getPrstmsMovimientos(#1/31/2027#, #1/1/2027#, oProceso.IdProceso).SelectSingleNode("//PRSTMSMovimientos")
        Assert.Equal("ABONO D'ANGELO", xMov.Attributes("Referencia").Value)
    End Sub

    <Fact>
    Public Sub IErrorSave_GuardaElInformeConArrobaYAmpersand()
        Dim oError As New IError
        oError.addError("Persona ana@demo.example", "Capital & intereses no registrados", "<RESPUESTA><ERROR>1</ERROR></RESPUESTA>")
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "IError_" & Guid.NewGuid().ToString("N") & ".xml")
        Assert.Equal(sPath, oError.Save(sPath, "3", "10", "2024-01-15 08:00:00", "2024-01-15 08:05:00"))
        Dim xInforme As New XmlDocument
        xInforme.Load(sPath)
        IO.File.Delete(sPath)
        Dim xReporte As XmlNode = xInforme.SelectSingleNode("/INFORME/REPORTE")
        Assert.Equal("Persona ana@demo.example", xReporte.Attributes("ENCABEZADO").Value)
        Assert.Equal("Capital & intereses no registrados", xReporte.Attributes("DESCRIPCION").Value)
        Assert.Equal("1", xReporte.SelectSingleNode("RESPUESTA/ERROR").InnerText)
    End Sub

    ' A loan process (TRAMITE) starts only at TRAMITE/CREADO: a start straight at VIGENTE/DESEMBOLSADO
    ' has no row in the matrix and answers 6.
    <Fact>
    Public Sub CambiarEstado_UnCambioQueLaMatrizNoTieneRespondeError6()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Assert.Equal(6, New RNProceso("DEMO", "1", "79000001").cambiarEstado("DEMO", "TRAMITE", sCtivo, "VIGENTE", "DESEMBOLSADO", "", "", "PROCESO"))
    End Sub

    ' A loan process stored at TRAMITE/ANULADO, moved as if it were at TRAMITE/CREADO, answers 3.
    <Fact>
    Public Sub CambiarEstado_UnSubEstadoAnteriorQueNoEsElGuardadoRespondeError3()
        Dim sCtivo As String = (DateTime.Now.Ticks Mod 100000000L).ToString()
        Dim oGSQL As New GSQL(gsConexion)
        Dim oCmd = oGSQL.crearComando()
        oCmd.CommandText = "INSERT INTO TProcesos (IDKatios, IDProceso, Ctivo, CodCtivo, Estado, SubEstado, EstadoGeneral) VALUES ('DEMO', 'TRAMITE', @Ctivo, '0', 'TRAMITE', 'ANULADO', 'PROCESO')"
        oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar, 50).Value = sCtivo
        oGSQL.SQL_EjecutaSentencia(oCmd)
        oGSQL.closeConnection()

        Dim iRta As Integer = New RNProceso("DEMO", "1", "79000001").cambiarEstado("DEMO", "TRAMITE", sCtivo, "VIGENTE", "DESEMBOLSADO", "TRAMITE", "CREADO", "PROCESO")

        oCmd = oGSQL.crearComando()
        oCmd.CommandText = "DELETE FROM TProcesos WHERE IDKatios = 'DEMO' AND IDProceso = 'TRAMITE' AND Ctivo = @Ctivo"
        oCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar, 50).Value = sCtivo
        oGSQL.SQL_EjecutaSentencia(oCmd)
        oGSQL.closeConnection()
        Assert.Equal(3, iRta)
    End Sub

End Class
