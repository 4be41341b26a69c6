' Runs against the SQL Server stand-in (bash stubs/SqlServerStandIn/start.sh) and the demo company
' DEMO of db/.
Public Class CuentasTests

    ' An account's detail lists the journal's postings on it, with their amounts; an account with no
    ' postings lists none.
    <Fact>
    Public Sub GetDetalleCuenta_ListsThePostingsOnTheAccount()
        Dim oCuentas As New WE8Generales.Cuentas("DEMO")

        Dim xDetalle As XmlDocument = oCuentas.getDetalleCuenta("1002")
        Dim xVacia As XmlDocument = oCuentas.getDetalleCuenta("999999")

        Assert.Equal(2, xDetalle.SelectNodes("/RESPUESTA/C1").Count)
        Assert.Equal("475000.00", xDetalle.SelectSingleNode("/RESPUESTA/C1[@IdDiario='9000001']/@Debito").Value)
        Assert.Equal(0, xVacia.SelectNodes("/RESPUESTA/C1").Count)
    End Sub

End Class
