Imports RenveRex

' Contable's accounting as the loan engine calls it (RNContable over RenveRex's postings), on the
' demo company of db/.
Public Class RNContableTests

    ' LIBRANZA's own DESEMBOLSO transaction posted under a journal entry for a loan the engine made:
    ' the loan's account is debited and the bank account 1002 credited by the amount, the answer
    ' carries the entry's number. From an account that does not exist it answers the engine's error.
    <Fact>
    Public Sub ElDesembolsoSeContabilizaEnLasCuentasDeSuTransaccion()
        ConservarAppSettings()
        Dim dValor As Double = 500000 + DateTime.Now.Ticks Mod 1000
        Dim oCredito As PRSTSM = Prestamo(dValor)
        Dim lError, lErrorMal As Long, sIdDiario As String = "", sIdDiarioMal As String = ""

        Dim xRespuesta As XmlDocument = Desembolso(oCredito, dValor, "1002", lError, sIdDiario)
        Dim xMal As XmlDocument = Desembolso(oCredito, dValor, "999999", lErrorMal, sIdDiarioMal)

        Assert.Equal(0, lError)
        Assert.NotEqual("", xRespuesta.SelectSingleNode("RESPUESTA/CTIVO").InnerText)
        Dim xAsientos As XmlDocument = Asientos(sIdDiario)
        Assert.Equal(dValor, CDbl(xAsientos.SelectSingleNode("//row[@IdCuenta='" & oCredito.IdPrestamo & "']/@Debito").Value))
        Assert.Equal(dValor, CDbl(xAsientos.SelectSingleNode("//row[@IdCuenta='1002']/@Credito").Value))
        Assert.Equal(10008, lErrorMal)
        Assert.Equal("Error al obtener cuenta 2", xMal.SelectSingleNode("RESPUESTA/TECNICA").InnerText)
    End Sub

End Class
