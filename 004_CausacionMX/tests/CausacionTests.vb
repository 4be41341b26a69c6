Imports RenveRex

' CausacionMX's accrual over the demo company of db/: a promoter's customer loan, made and disbursed
' by the loan engine with its variable schedule, accrued on its first due date.
Public Class CausacionTests

    Private Shared Function Valor(oCuota As Contable.Negocio.DetalleVar, sConcepto As String) As Double
        Return oCuota.conceptos.Find(Function(c) c.concepto = sConcepto).valor
    End Function

    ' The first value of a statement on the demo company's database, with the document @NDoc.
    Private Shared Function Consulta(sQuery As String, sNDoc As String) As String
        Dim oGsql As New GSQL(New FRNLorrinix("DEMO").Conexion)
        Dim oCmd As SqlClient.SqlCommand = oGsql.crearComando()
        oCmd.CommandText = sQuery
        oCmd.Parameters.Add("@NDoc", System.Data.SqlDbType.VarChar, 30).Value = sNDoc
        Dim sValor As String = oGsql.sql_valorSPQuery(oCmd)
        oGsql.closeConnection()
        Return sValor
    End Function

    ' A promoter of this run's own (a person with a new number): the customer's first installment
    ' becomes her credit's installment, with the loan's blindaje, its data file and the loan accrued.
    ' A promoter whose document is not a number cannot get a credit: the run is undone.
    <Fact>
    Public Sub LaCuotaDelClienteEsLaDelCreditoDeSuPromotora()
        Dim sNDoc As String = "7" & (DateTime.Now.Ticks Mod 100000000L).ToString("00000000")
        Consulta("INSERT INTO Personas (IdKatios, TDoc, NDoc, Nombres, Apellidos, TipoPersona) VALUES ('DEMO', '1', @NDoc, 'Promotora', 'De Prueba', 'NATURAL')", sNDoc)
        Dim oCliente As PRSTSM = Credito("1-" & sNDoc, Today.AddMonths(-1))
        Dim dCorte As Date = CDate(oCliente.DetalleVar(0).FechaVencimiento)
        Dim oMal As PRSTSM = Credito("1-P" & sNDoc, Today.AddMonths(-1).AddDays(-1))

        Call New CausacionMX.Causacion("DEMO").causar(dCorte, dCorte)
        Call New CausacionMX.Causacion("DEMO").causar(CDate(oMal.DetalleVar(0).FechaVencimiento), CDate(oMal.DetalleVar(0).FechaVencimiento))

        Dim sPromotora As String = Consulta("SELECT IdPrestamo FROM Prstms WHERE IdKatios='DEMO' AND Producto='PROMOTORAS-IXRAVEX' AND NDoc=@NDoc", sNDoc)
        Dim oCuota As Contable.Negocio.DetalleVar = New FRNKatios("DEMO").get_OPrestamoObj(sPromotora, "").DetalleVar(0)
        Assert.Equal(Valor(oCliente.DetalleVar(0), "Capital"), Valor(oCuota, "Capital"))
        Assert.Equal(Valor(oCliente.DetalleVar(0), "Interes"), Valor(oCuota, "Interes"))
        Assert.Equal(15000.0, Valor(oCuota, "Blindaje"))
        Assert.Equal(dCorte, CDate(oCuota.FechaVencimiento))
        Assert.Equal(1, New FRNKatios("DEMO").get_OPrestamoObj(oCliente.IdPrestamo, "").PRSTMSSALDOS.Ccausadas)
        Dim sDatos As String = IO.File.ReadAllText(IO.Directory.GetFiles("FTP/SYNC/Imagenes/DEMO/Producto/DEMO/PROMOTORAS-IXRAVEX/" & sNDoc & "/XEC")(0))
        Assert.Contains("<Cliente>52987654</Cliente>", sDatos)

        Assert.Equal(0, New FRNKatios("DEMO").get_OPrestamoObj(oMal.IdPrestamo, "").PRSTMSSALDOS.Ccausadas)
        Assert.Null(Consulta("SELECT IdPrestamo FROM Prstms WHERE IdKatios='DEMO' AND NDoc=@NDoc", "P" & sNDoc))
    End Sub

End Class
