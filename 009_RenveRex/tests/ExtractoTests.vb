' PrisaDex's account statement (Extracto.crearXMLExtracto), as RenveRex calls it with a loan's
' amortization and the journal entries paid against each installment, the portfolio a batch of
' statements belongs to (FRNKatiosMC.getKASociada), an export template's zipped document batches and
' the rows of a payment project.
Public Class ExtractoTests

    <Fact>
    Public Sub Extracto_AplicaLosPagosDeCadaCuotaYMuestraLaMoraDeLaVencida()
        Dim xAmortizacion As New XmlDocument
        xAmortizacion.LoadXml(
            "<EXTRACTO><PRESTAMO><ENCABEZADO><Valor>1000000</Valor></ENCABEZADO><PRESTAMOSCARGOS>" &
            "<CARGO TIPOCARGO='CUOTA' DESCRIPCION='Seguro' NOMBRE='SEGURO' SIGLA='S' REGLA='MORA' ACTIVO='TRUE' ORDEN='1'/></PRESTAMOSCARGOS><AmortizacionAlDia>" &
            "<Cuota NoCuota='1' Estado='2' FechaVencimiento='2026/02/15' Capital='80000' Interes='20000' SEGURO='1500' CuotaTotal='101500'>" &
            "<Diario FechaEfectiva='2026/02/14' Dato2='TERCEROS'><PrstmsEnc REFERENCIA='NORMAL' IdTrx='5003' SALDO='0' IdDiario='10' VALOR='101500'>" &
            "<Detalle NombreCuenta='KPAGADO' Debito='80000' Credito='0'/><Detalle NombreCuenta='IPAGADO' Debito='20000' Credito='0'/>" &
            "<Detalle NombreCuenta='SPAGADO' Debito='1500' Credito='0'/></PrstmsEnc></Diario></Cuota>" &
            "<Cuota NoCuota='2' Estado='3' FechaVencimiento='2026/03/15' Capital='81600' Interes='18400' SEGURO='1500' CuotaTotal='101500' DiasMoraTotal='5' ValorMoraC='300'/>" &
            "</AmortizacionAlDia></PRESTAMO></EXTRACTO>")

        Dim xExtracto As XmlDocument = New PrisaDex.Extracto().crearXMLExtracto(xAmortizacion)

        Dim xPagada = xExtracto.SelectSingleNode("/RESPUESTA/Cuota[@Cuota='1']")
        Assert.Equal("920000", xPagada.Attributes("nvoSdo").Value)
        Assert.Equal("1500", xPagada.Attributes("SEGURO").Value)
        Dim xPago = xPagada.SelectSingleNode("Trx")
        Assert.Equal("NOMINA", xPago.Attributes("REFERENCIA").Value)
        Assert.Equal("80000", xPago.SelectSingleNode("Aplicacion/@Capital").Value)
        Assert.Equal("1500", xPago.SelectSingleNode("Aplicacion/@Seguro").Value)
        Assert.Equal("101500", xPago.SelectSingleNode("Aplicacion/@Total").Value)
        Assert.Equal("920000", xPago.SelectSingleNode("Saldos/@NvoSaldo").Value)

        Dim xVencida = xExtracto.SelectSingleNode("/RESPUESTA/Cuota[@Cuota='2']")
        Assert.Equal("838400", xVencida.Attributes("nvoSdo").Value)
        Assert.Equal("5", xVencida.SelectSingleNode("Trx/Moras/@DiasCuota").Value)
        Assert.Equal("300", xVencida.SelectSingleNode("Trx/Moras/@IMTOTAL").Value)
        Assert.NotNull(xExtracto.SelectSingleNode("/RESPUESTA/Columnas[Titulo='Sdo Seguro']"))
    End Sub

    <Fact>
    Public Sub KAsociada_LaCarteraDeUnaEmpresaAsociadaVaComoCEXP()
        Dim xPrestamos As New XmlDocument
        xPrestamos.LoadXml("<PRESTAMOS><Prstms IdPrestamo=""1"" KAsociada=""ORG""/><Prstms IdPrestamo=""2"" KAsociada="" usc ""/></PRESTAMOS>")
        Assert.Equal("CEXP", New RenveRex.FRNKatios().getKASociada(xPrestamos.DocumentElement))
        xPrestamos.DocumentElement.LastChild.Attributes("KAsociada").Value = "ORG"
        Assert.Equal("ORG", New RenveRex.FRNKatios().getKASociada(xPrestamos.DocumentElement))
    End Sub

    ' CargarPlantillaV3: each record's document folder goes into a batch of MaxNoReg, every batch
    ' zipped, the last one too.
    <Fact>
    Public Sub CargarPlantillaV3_ComprimeTambienElUltimoLote()
        For Each sDoc As String In {"71", "72", "73"}
            IO.Directory.CreateDirectory("IMAGENES/PERSONA/" & sDoc & "/CEDULA")
            IO.File.WriteAllText("IMAGENES/PERSONA/" & sDoc & "/CEDULA/c.tif", sDoc)
        Next
        Dim sLote As String = "LOTE" & DateTime.Now.Ticks
        Dim xPlantilla As New XmlDocument, xDatos As New XmlDocument
        xPlantilla.LoadXml("<PLANTILLA NomArchivoSalida='" & sLote & "' MaxNoReg='2' TipoProceso='LOTE' RAIZ='/R/P' ConfiguracionDocs=""&lt;DOCS&gt;&lt;DOC IDPRODUCTO='' NDOC='@NDoc' IDPRESTAMO='' TDOC='' CARPETA='CEDULA'/&gt;&lt;/DOCS&gt;""/>")
        xDatos.LoadXml("<R><P NDoc='71'/><P NDoc='72'/><P NDoc='73'/></R>")
        Assert.Equal("0", New RenveRex.FRNKatios().CargarPlantillaV3("DOC1", xDatos, 1, xPlantilla.DocumentElement).SelectSingleNode("//ERROR").InnerText)
        Assert.True(IO.File.Exists("DOC/" & sLote & "_002.zip"))
        Assert.False(IO.Directory.Exists("DOC/" & sLote & "_002"))
    End Sub

    ' adicionarDetalleFor: a payment whose reference holds an ampersand is added like any other.
    <Fact>
    Public Sub AdicionarDetalleFor_AgregaElPagoDeReferenciaConAmpersand()
        Dim dt As New DataTable
        For Each sColumna As String In {"IdKatios", "Ctivo", "CodCtivo", "IdPrestamo", "Valor", "XMLTrx", "Proyecto", "CantidadTitulos", "FPago", "ValorPago", "Memo", "AplicaMora", "StatusDetalle", "DescripcionStatus", "IdDiario", "Referencia"}
            dt.Columns.Add(sColumna)
        Next
        Dim oProyPago As New PrisaDex.ProyPagos With {.Detalle = New List(Of PrisaDex.ProYPagoDetalle)}
        Dim oPago As New RenveRex.FRNKatios.ListaPago With {._FechaPago = #1/15/2027#, ._ValorPago = 100000, ._AplicaMora = "TRUE", ._Referencia = "NOMINA P&G"}
        Dim iOperaciones As Integer
        Call New RenveRex.FRNKatios().adicionarDetalleFor("1", False, "", " 1500 ", Nothing, Nothing, oProyPago, New PrisaDex.ProYPagoDetalle, iOperaciones, oPago, True, Nothing, dt, False)
        Assert.Equal(1, iOperaciones)
        Assert.Equal("NOMINA P&G", dt.Rows(0)("Referencia"))
    End Sub

End Class
