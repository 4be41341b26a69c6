Imports RenveRex

''' <summary>
''' The README's example of Contable as the loan engine calls it: a loan's disbursement posted by
''' RNContable.AplicarContabilidadTotal with the product's own transaction, and the lines it posted;
''' then the same posting from an account that does not exist. Needs the local servers first
''' (tools/servers.sh) and runs from its output folder.
''' </summary>
Module Ejemplo

    Sub Main()
        Dim oCredito As PRSTSM = Prestamo(750000)
        Dim lError As Long, sIdDiario As String = ""
        Console.WriteLine("RNContable.AplicarContabilidadTotal (prestamo " & oCredito.IdPrestamo & "): " & Desembolso(oCredito, 750000, "1002", lError, sIdDiario).OuterXml)
        Console.WriteLine("  asientos del diario " & sIdDiario & ": " & Asientos(sIdDiario).OuterXml)
        Console.WriteLine("  desde la cuenta 999999: " & Desembolso(oCredito, 750000, "999999", lError, sIdDiario).OuterXml)
    End Sub

End Module
