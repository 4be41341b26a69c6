Imports RenveRex

''' <summary>
''' The README's example of CausacionMX, a library that no part calls: a loan of a promoter's
''' customer, made and disbursed by the loan engine with its variable schedule, then the accrual of
''' the installments due on its first due date, by promoter. Needs the local servers first
''' (tools/servers.sh) and runs from its output folder.
''' </summary>
Module Ejemplo

    Private Function Conceptos(oCuota As Contable.Negocio.DetalleVar) As String
        Return oCuota.NoCuota & " (" & String.Join(", ", oCuota.conceptos.Select(Function(c) c.concepto & " " & c.valor)) & ")"
    End Function

    Sub Main()
        Dim oKatios As New FRNKatios("DEMO")
        Dim dAhora As Date = Now

        ' 1. A loan of Luisa, a customer of the promoter Rosa (1-79000002), its first installment due today.
        Dim oCliente As PRSTSM = Credito("1-79000002", Today.AddMonths(-1))
        Dim dCorte As Date = CDate(oCliente.DetalleVar(0).FechaVencimiento)
        Console.WriteLine("Prestamo " & oCliente.IdPrestamo & ", cuota " & Conceptos(oCliente.DetalleVar(0)) & " vence " & dCorte.ToString("yyyy/MM/dd"))

        ' 2. The accrual of the installments due that day, by promoter: her credit takes them.
        Call New CausacionMX.Causacion("DEMO").causar(dCorte, dCorte)

        ' 3. What it left: the customer's loan accrued, the promoter's credit with this cut's
        '    installment, her statement and receipt (PDF) and their data (XML).
        Console.WriteLine("Cuotas causadas del prestamo " & oCliente.IdPrestamo & ": " & oKatios.get_OPrestamoObj(oCliente.IdPrestamo, "").PRSTMSSALDOS.Ccausadas)
        Dim sPromotora As String = New FRNLorrinix("DEMO").ejecutarQueryGenerico("SELECT IdPrestamo FROM Prstms WHERE IdKatios='DEMO' AND Producto='PROMOTORAS-IXRAVEX' AND NDoc='79000002'", "2", "0")
        Dim oPromotora As PRSTSM = oKatios.get_OPrestamoObj(sPromotora.Trim(), "")
        Console.WriteLine("Credito de la promotora " & oPromotora.IdPrestamo & ", cuota " & Conceptos(oPromotora.DetalleVar.Last()))
        For Each sArchivo As String In IO.Directory.GetFiles(".", "*", IO.SearchOption.AllDirectories)
            If (sArchivo.Contains("Diario") OrElse sArchivo.Contains("XEC")) AndAlso IO.File.GetLastWriteTime(sArchivo) >= dAhora Then Console.WriteLine("  " & sArchivo)
        Next

        ' 4. A promoter whose document is not a number cannot get a credit: the day's run is undone.
        Dim oMal As PRSTSM = Credito("1-ROSA", Today.AddMonths(-1).AddDays(-1))
        Call New CausacionMX.Causacion("DEMO").causar(CDate(oMal.DetalleVar(0).FechaVencimiento), CDate(oMal.DetalleVar(0).FechaVencimiento))
        Console.WriteLine("Promotora 1-ROSA: cuotas causadas del prestamo " & oMal.IdPrestamo & ": " & oKatios.get_OPrestamoObj(oMal.IdPrestamo, "").PRSTMSSALDOS.Ccausadas)
    End Sub

End Module
