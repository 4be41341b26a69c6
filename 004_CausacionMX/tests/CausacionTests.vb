Imports RenveRex

' CausacionMX's accrual over the demo company of db/: a promoter's customer loan, made and disbursed
' by the loan engine with its variable schedule, accrued on its first due date.
Public Class CausacionTests

    Private Shared Function Valor(oCuota As Contable.Negocio.DetalleVar, sConcepto As String) As Double
        Return oCuota.conceptos.Find(Function(c) c.concepto = sConcepto).valor
    End Function

    ' A promoter of this run's own (a person with a new number): the customer's first installment
    ' becomes her credit's installment, with the loan's blindaje, its data file and the loan accrued.
    ' A promoter whose document is not a number cannot get a credit: the run is undone.
    <Fact>
    Public Sub LaCuotaDelClienteEsLaDelCreditoDeSuPromotora()
        Dim oFrn As New FRNLorrinix("DEMO")
        Dim sNDoc As String = "7" & (DateTime.Now.Ticks Mod 100000000L).ToString("00000000")
        Call New GSQL(oFrn.Conexion).SQL_EjecutaSentencia("INSERT INTO Personas (IdKatios, TDoc, NDoc, Nombres, Apellidos, TipoPersona) " &
            "VALUES ('DEMO', '1', '" & sNDoc & "', 'Promotora', 'De Prueba', 'NATURAL')")
        Dim oCliente As PRSTSM = Credito("1-" & sNDoc, Today.AddMonths(-1))
        Dim dCorte As Date = CDate(oCliente.DetalleVar(0).FechaVencimiento)
        Dim oMal As PRSTSM = Credito("1-P" & sNDoc, Today.AddMonths(-1).AddDays(-1))

        Call New CausacionMX.Causacion("DEMO").causar(dCorte, dCorte)
        Call New CausacionMX.Causacion("DEMO").causar(CDate(oMal.DetalleVar(0).FechaVencimiento), CDate(oMal.DetalleVar(0).FechaVencimiento))

        Dim sPromotora As String = oFrn.ejecutarQueryGenerico("SELECT IdPrestamo FROM Prstms WHERE IdKatios='DEMO' AND Producto='PROMOTORAS-IXRAVEX' AND NDoc='" & sNDoc & "'", "2", "0")
        Dim oCuota As Contable.Negocio.DetalleVar = New FRNKatios("DEMO").get_OPrestamoObj(sPromotora.Trim(), "").DetalleVar(0)
        Assert.Equal(Valor(oCliente.DetalleVar(0), "Capital"), Valor(oCuota, "Capital"))
        Assert.Equal(Valor(oCliente.DetalleVar(0), "Interes"), Valor(oCuota, "Interes"))
        Assert.Equal(15000.0, Valor(oCuota, "Blindaje"))
        Assert.Equal(1, New FRNKatios("DEMO").get_OPrestamoObj(oCliente.IdPrestamo, "").PRSTMSSALDOS.Ccausadas)
        Dim sDatos As String = IO.File.ReadAllText(IO.Directory.GetFiles("FTP/SYNC/Imagenes/DEMO/Producto/DEMO/PROMOTORAS-IXRAVEX/" & sNDoc & "/XEC")(0))
        Assert.Contains("<Cliente>52987654</Cliente>", sDatos)

        Assert.Equal(0, New FRNKatios("DEMO").get_OPrestamoObj(oMal.IdPrestamo, "").PRSTMSSALDOS.Ccausadas)
        Assert.Equal("", oFrn.ejecutarQueryGenerico("SELECT IdPrestamo FROM Prstms WHERE IdKatios='DEMO' AND NDoc='P" & sNDoc & "'", "2", "0").Trim())
    End Sub

End Class
