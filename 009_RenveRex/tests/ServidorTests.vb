Imports RenveRex

' The queries of Servidor.asmx (audits, service status, novelties, the dynamic menu) and WFST.asmx
' (the posting flows of a transaction, a sale's with its order account among them), on the demo
' company through the SQL Server stand-in.
Public Class ServidorTests

    Private Shared ReadOnly gsConexion As String = New FRNKatios("DEMO").getEmpresaBDat()

    <Fact>
    Public Sub Auditoria_GuardaElValorQueDifiereYLoQuitaCuandoCoincide()
        Dim oKatios As New FRNKatios("DEMO")
        Dim sProducto As String = "P" & DateTime.Now.Ticks
        Dim xAud = oKatios.insUpdDelValoresDiferentes(sProducto, "PRESTAMO", "TASA", "2.10", "2.00", "TASA", "1", "Tasa distinta a la pactada")
        Assert.Equal("2.00", xAud.SelectSingleNode("/RESPUESTA/AUD/@ValorReal").Value)
        Dim sRuta As String = "/RESPUESTA/AUD[@IdProducto='" & sProducto & "']"
        Assert.NotNull(oKatios.getAuditoriaGeneral("TASA", 1).SelectSingleNode(sRuta))
        Assert.Null(oKatios.getAuditoriaGeneral("TASA", 0).SelectSingleNode(sRuta))

        oKatios.insUpdDelValoresDiferentes(sProducto, "PRESTAMO", "TASA", "2.00", "2.00", "TASA", "1", "")
        Assert.Null(oKatios.getAuditoriaGeneral("TASA", 1).SelectSingleNode(sRuta))
    End Sub

    <Fact>
    Public Sub EstadoDeServicios_MuestraLoQueElServicioReporto()
        Dim sError As String = "Sin conexion " & DateTime.Now.Ticks
        Dim oExportar As New NExportarA(gsConexion, "DEMO")
        oExportar.UpdateStatusServicio("EXPORTACION", 3, sError, Now)
        Dim xServicio = New FRNKatios("DEMO").getStatusServicio().SelectSingleNode("//StatusServicios[@IDServicio='EXPORTACION']")
        Assert.Equal("3", xServicio.Attributes("HilosActivos").Value)
        Assert.Equal(sError, xServicio.Attributes("Error").Value)
    End Sub

    <Fact>
    Public Sub Novedades_LaRegistradaSeEncuentraPorSuTextoYUnaQueNoEsXmlDa10008()
        Dim sTexto As String = "Cambio de pagaduria " & DateTime.Now.Ticks
        Dim oMov As New Movimiento(gsConexion, New ListaCuentas(gsConexion, "DEMO"), "DEMO", Now, "CC", "1000", "0004", "1001", 0, "", "", New XmlDocument, 1)
        Assert.Equal("0", oMov.registrarNovedad("1501", "<NOVEDAD Tipo=""2"" Estado=""1"" TipoTercero=""1""/>", sTexto).SelectSingleNode("//ERROR").InnerText)

        Dim sBusqueda As String = "<BUSQUEDA><Descripcion>" & sTexto.Substring(20) & "</Descripcion><Tipo>2</Tipo><Estado>1</Estado><FechaI>" &
            Today.ToString("yyyy-MM-dd") & "</FechaI><FechaF>" & Today.ToString("yyyy-MM-dd") & "</FechaF><TipoTercero>1</TipoTercero></BUSQUEDA>"
        Dim xNovedad = New FRNKatios("DEMO").buscarNovedades(sBusqueda).SelectSingleNode("/RESPUESTA/NOVEDAD")
        Assert.Equal(sTexto, xNovedad.Attributes("Nombre").Value)
        Assert.Equal("1501", xNovedad.Attributes("IdPrestamo").Value)

        Assert.Equal("10008", oMov.registrarNovedad("1501", "no es xml", sTexto).SelectSingleNode("//ERROR").InnerText)
    End Sub

    <Fact>
    Public Sub MenuDinamico_AnidaLasOpcionesQueElPerfilPuedeUsar()
        Dim xMenu = New FRNKatios("DEMO").traerMenuDinamicoSECOpciones("WEB", "ADMINISTRADOR")
        Dim xRaiz = xMenu.SelectSingleNode("//MENU/OPCION[@IDElemento='WE7']")
        Assert.Equal("Clientes", xRaiz.SelectSingleNode("OPCION[@IDElemento='100']/@Descripcion").Value)
        ' Option 110 hangs from 100, but the profile has no right to it.
        Assert.Null(xRaiz.SelectSingleNode(".//OPCION[@IDElemento='110']"))
        Assert.Null(New FRNKatios("DEMO").traerMenuDinamicoSECOpciones("WEB", "SINPERFIL").SelectSingleNode("//OPCION/OPCION"))
    End Sub

    <Fact>
    Public Sub GraficasPorNivel_BajanDeLaRegionalALaOficinaYASusEstados()
        Dim oKatios As New FRNKatios("DEMO")
        Dim xRegional = oKatios.cargarGraficasNiv1("CC", "1000").SelectSingleNode("/RESPUESTA/GRAFICA[@Id='R1']")
        Assert.Equal("3", xRegional.Attributes("Cantidad").Value)
        Assert.Equal("6700000.00", xRegional.Attributes("Valor").Value)
        Assert.Equal("2", oKatios.cargarGraficasNiv2("R1", "CC", "1000").SelectSingleNode("/RESPUESTA/GRAFICA[@Nombre='Oficina Centro']/@Cantidad").Value)
        Assert.Equal("2", oKatios.cargarGraficasNiv3("11").SelectSingleNode("/RESPUESTA/GRAFICA[@Id='VIGENTE']/@Cantidad").Value)
        Assert.Null(oKatios.cargarGraficasNiv1("CC", "999").SelectSingleNode("//GRAFICA"))
    End Sub

    <Fact>
    Public Sub FlujosDePrestamo_AsientanCadaValorEnSuCuentaYElNegativoAlOtroLado()
        Dim oPrestamo As New PRSTSM()
        oPrestamo.IdPrestamo = 1501 : oPrestamo.TDoc = "CC" : oPrestamo.NDoc = "79000001"
        Dim xTrx As New XmlDocument
        xTrx.LoadXml("<TRX IDTRX=""0805""><L IDREF=""FR"" TERCERO=""@IDEmpresa"" OP=""DB"" IDCTA=""1001"" MEMO=""@FIJO/Fondo de reserva""/>" &
                     "<L IDREF=""VCONSIGNAR"" TERCERO=""@Cliente"" OP=""DB"" IDCTA=""@IdDestino""/></TRX>")
        Dim xDef As New XmlDocument
        xDef.LoadXml("<DEF><CUENTAS><CUENTA TIPO=""IdDestino"" VALOR=""1005""/></CUENTAS><TERCEROS><TERCERO TIPO=""IUEmpresa"" VALOR=""900000001""/></TERCEROS>" &
                     "<SALDOS><SALDO TIPO=""FReserva"" VALOR=""12000""/><SALDO TIPO=""VCONSIGNAR"" VALOR=""-12000""/></SALDOS></DEF>")
        Dim xFlujos = oPrestamo.getXMLFlujos(xTrx.DocumentElement, xDef, New ListaCuentas(gsConexion, "DEMO"))

        Assert.Equal("0805", xFlujos.DocumentElement.Attributes("IDTRX").Value)
        Dim xCaja = xFlujos.SelectSingleNode("//CATEGORIAS[@Categoria='1001']")
        Assert.Equal("DB", xCaja.Attributes("Operacion").Value)
        Assert.Equal("Caja General", xCaja.Attributes("NombreCuenta").Value)
        Assert.Equal("900000001", xCaja.Attributes("NDocT").Value)
        Dim xProveedor = xFlujos.SelectSingleNode("//CATEGORIAS[@Categoria='1005']")
        Assert.Equal("CR", xProveedor.Attributes("Operacion").Value)
        Assert.Equal("12000", xProveedor.Attributes("Valor").Value)

        xDef.SelectSingleNode("//CUENTAS").RemoveAll()
        Dim oError = Assert.ThrowsAny(Of Exception)(Function() oPrestamo.getXMLFlujos(xTrx.DocumentElement, xDef, New ListaCuentas(gsConexion, "DEMO")))
        Assert.Equal("Debe Seleccionar una Cuenta Destino y actualizar la transacción", oError.Message)
    End Sub

    ' Sales to funders: an empty payment list answers, a purchase value with decimals is saved
    ' under a comma culture, and an empty payroll search answers with an error.
    <Fact>
    Public Sub VentaDeCartera_PagosVaciosValorDeCompraConComaYBusquedaVacia()
        Dim oKatios As New FRNKatios("DEMO")
        Assert.Equal("0", oKatios.procesarPagosF(Nothing, Nothing).SelectSingleNode("//ERROR").InnerText)
        Assert.Equal("10003", oKatios.get_PagaduriaBusquedaV2("", "DEMO").SelectSingleNode("//ERROR").InnerText)

        Dim oGSQL As New GSQL(gsConexion)
        Dim sId As String = (DateTime.Now.Ticks Mod 900000000L + 100000000L).ToString()
        oGSQL.SQL_EjecutaSentencia("INSERT INTO VentaXFondo (IdKatios, Proyecto, IdPrestamo, FUPago) VALUES ('DEMO', 1, " & sId & ", '2024/01/15')")
        EnCulturaDiaMesAnio(Sub() oKatios.updateVentaXFondo(sId, 1234.5D))
        Dim sValor As String = oGSQL.sql_SeleccionValor("SELECT ValorCompra FROM VentaXFondo WHERE IdKatios='DEMO' AND Proyecto=1 AND IdPrestamo=" & sId)
        oGSQL.SQL_EjecutaSentencia("DELETE FROM VentaXFondo WHERE IdKatios='DEMO' AND Proyecto=1 AND IdPrestamo=" & sId)
        Assert.Equal(1234.5D, CDec(Val(sValor)))
    End Sub

    ' The flows of a sale: a line on the order account (@IdPrtOrden) takes no name from the line
    ' before it, and an amount that rounds to zero (0 decimals) makes no line.
    <Fact>
    Public Sub Flujos_LaCuentaDeOrdenNoTomaElNombreDeLaAnteriorYUnValorQueRedondeaACeroNoSeEscribe()
        Dim xDef As New XmlDocument
        xDef.LoadXml("<DEF><SALDOS><SALDO TIPO='FReserva' VALOR='150'/><SALDO TIPO='VCONSIGNAR' VALOR='0.4'/></SALDOS></DEF>")
        Dim xTrx As New XmlDocument
        xTrx.LoadXml("<TRX IDTRX='6002'><CTA IDREF='FR' TERCERO='' OP='DB' IDCTA='1001'/><CTA IDREF='FR' TERCERO='' OP='CR' IDCTA='@IdPrtOrden'/>" &
                     "<CTA IDREF='VCONSIGNAR' TERCERO='' OP='DB' IDCTA='1001'/></TRX>")

        Dim xFlujos As XmlDocument = New PRSTSM().getXMLFlujos(xTrx.DocumentElement, xDef, New ListaCuentas(gsConexion, "DEMO"))
        Assert.Equal({"Caja General", ""}, xFlujos.SelectNodes("/RESPUESTA/CATEGORIAS/@NombreCuenta").Cast(Of XmlNode).Select(Function(n) n.Value).ToArray())
    End Sub

End Class
