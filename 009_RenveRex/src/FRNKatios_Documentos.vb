' Reads comma-separated template files and applies each row's amount to the loans found for a
' document within a payroll entity. Optionally, it posts a payment transaction per loan, and it
' records a ProYPagoDetalle line for each loan it handles, both in the database and in
' oProyPagos.Detalle. The public readers walk each line in fixed-size groups: triples in
' cargarPlantillaLibDoc and pairs in cargarPlantillaDoc. Each complete group goes to
' cargarPrestamos, and after every processed group the readers raise the progress percentage on
' oProceso through updateProceso. cargarPrestamos either matches one loan by its Ctivo attribute
' and applies the whole amount to it, or walks every loan of the document installment by
' installment. A failed payment or a failed detail insert is raised as an exception that ends the
' reader loop, and the Finally blocks still close the file.
Imports System.IO
Imports System.Xml
Imports PrisaDex
Imports System.Data.SqlClient

Partial Public Class FRNKatios

    ''' <summary>
    ''' Función especializada en cargar las aplicaciones de un CSV a las obligaciones
    ''' </summary>
    ''' <param name="sPath">Nombre de la plantilla</param>
    ''' <remarks></remarks>
    Public Function cargarPlantillaLibDoc(ByVal sPath As String, bPagar As Boolean, ByRef dValorPagaduria As Decimal, sPagaduria As String _
                                   , ByRef lError As Long, ByRef sError As String, ByRef lAcum As Long, ByRef oProyPagos As ProyPagos, _
                                   oCmdEjecutar As SqlCommand, ByRef oProceso As ProcesosEA, avance As Decimal, pAvance As Decimal, _
                                   total As Decimal, ByRef dValorPR As Decimal)
        ' The reader is opened before the Try, so a missing or unreadable file throws here with
        ' nothing to close; once it is open, the Finally below closes it whether the rows finish
        ' or an exception from cargarPrestamos escapes.
        Dim objReader As New StreamReader(sPath)
        Try

        ' Peek returns -1 at end of stream; an empty file gives no iterations and leaves every
        ' ByRef total unchanged.
        Do While objReader.Peek() >= 0
            Dim sLine As String
            Dim arrText() As String
            Dim i As Int32
            ' These locals are declared inside the loop without initializers, so VB keeps their
            ' values between passes; the resets at the end of each group stop a field from leaking
            ' into the next group. A Nothing string compares equal to "" in VB, so an unset field
            ' counts as empty.
            Dim sLib, sDoc, sValor As String
            sLine = objReader.ReadLine()
            arrText = sLine.Split(",")
            ' Three fields are consumed per pass, through the i += 2 at the end plus the Next step
            ' of 1. For a line "A,B,300,C,D,250" the groups are (A,B,300) and (C,D,250), and the
            ' pass at i = 6 finds no fields and is skipped. A trailing incomplete group, such as
            ' the last two of five fields, leaves sValor empty and is ignored.
            For i = 0 To arrText.Count
                If arrText.Count > i Then
                    sLib = arrText.ElementAt(i)
                End If
                If arrText.Count > i + 1 Then
                    sDoc = arrText.ElementAt(i + 1)
                End If
                If arrText.Count > i + 2 Then
                    sValor = arrText.ElementAt(i + 2)
                End If
                ' A group is processed only when all three fields are non-empty; a line such as
                ' "A,,300" is skipped without counting progress.
                If sLib <> "" AndAlso sValor <> "" AndAlso sDoc <> "" Then
                    ' The first field reaches cargarPrestamos as the document and the second as
                    ' the value compared with each loan's Ctivo attribute, so a non-empty second
                    ' field always takes the single-loan branch. sValor is converted to Decimal on
                    ' the call, so a non-numeric value throws before any work. lError must be 0 on
                    ' entry, and the resets below keep it 0 for the next group.
                    cargarPrestamos(sLib, sValor, dValorPagaduria, sPagaduria, aoStorage.VirtualURL, "", "", "", "", oProyPagos, oCmdEjecutar, lError, sError, bPagar, sDoc)
                    ' cargarPrestamos sets lError to -1 only when no loan of the document carries
                    ' the given Ctivo, and such an amount is left out of dValorPR. Both branches
                    ' reset lError to 0, so lAcum receives zero here and an unmatched row does not
                    ' stop the file.
                    If lError <> -1 Then
                        ' dValorPR totals the amounts actually applied; the string is converted to
                        ' Decimal using the current culture, as any implicit VB string conversion
                        ' is.
                        dValorPR = dValorPR + sValor
                        lError = 0
                    ElseIf lError = -1 Then
                        lError = 0
                    End If
                    lAcum += lError
                    ' avance, pAvance and total are ByVal, so the counter advances only within
                    ' this call. Example: avance 10 and total 40 give 27.5 after one row, which
                    ' Convert.ToInt32 rounds half to even, to 28. A total of 0 makes the Decimal
                    ' division throw DivideByZeroException. updateProceso runs only when the
                    ' unrounded percentage exceeds the stored value.
                    If oProceso IsNot Nothing Then
                        avance = avance + 1
                        pAvance = (avance * 100) / total
                        If pAvance > oProceso.Avance Then
                            oProceso.Avance = Convert.ToInt32(pAvance)
                            updateProceso(oProceso)
                        End If
                    End If
                End If
                sLib = ""
                sValor = ""
                sDoc = ""
                i += 2
            Next
        Loop
        Finally
        objReader.Close()
        End Try
    End Function
    ''' <summary>
    ''' cargar cada uno de los préstamos para pago
    ''' </summary>
    ''' <param name="sDocumento">numero de documento</param>
    ''' <param name="dValorPagado">valor a pagar</param>
    ''' <param name="oProyPagos">pagos previos del documento a los préstamos</param>
    ''' <remarks></remarks>    
    Private Function cargarPrestamos(ByVal sDocumento As String, ByVal sValor As Decimal, ByRef dValorPagado As Decimal, sPagaduria As String _
                                   , sUrlStorage As String, sModeloVenta As String, sIUEmpresa As String, sTDocEmpresa As String, sCuentaOrigen As String _
                                   , ByRef oProyPagos As ProyPagos, oCmdEjecutar As SqlCommand, ByRef lError As Long, ByRef sError As String, Optional bPagar As Boolean = False, Optional sLib As String = "")
        Dim oPrestamos As New XmlDocument
        Dim oLibranzas As New XmlDocument
        Dim ValorPagadoTrx As Decimal
        Dim bFondo As Boolean
        Dim bMostrarLibranza As Boolean = False
        Dim oPlantilla As New XmlDocument
        Dim dValorLiquidacion As Decimal
        ' The amount starts whole: the single-loan branch applies it as is, while the all-loans
        ' branch reduces it by each installment.
        dValorLiquidacion = sValor
        bFondo = False

        ' The detail list is created only once, so oProyPagos collects entries across every row of
        ' a file.
        If oProyPagos.Detalle Is Nothing Then
            oProyPagos.Detalle = New List(Of ProYPagoDetalle)
        End If

        ' Loans are queried by document and by the part of sPagaduria after the first hyphen; for
        ' "10-20" and "10-20-30" that part is "20". A value without a hyphen throws
        ' IndexOutOfRangeException.
        oPrestamos = get_PrestamoxPagPer(gsIdKatios, sDocumento, sPagaduria.Split("-")(1), True)

        ' A non-empty sLib selects one loan and applies the whole amount to it; an empty sLib
        ' spreads the amount over every loan returned.
        If (sLib <> "") Then
            'Verificación para determinar si existe el prestamo entre los libradores de la pagaduria
            Dim oNode As XmlNode = Nothing
            ' Only Prstms children of RESPUESTA are searched. The comparison is ordinal, so case
            ' and spaces must match the attribute exactly, and the first match wins if several
            ' loans share a Ctivo.
            For Each oCandidato As XmlNode In oPrestamos.SelectNodes("/RESPUESTA/Prstms")
                Dim oAtributo As XmlNode = Nothing
                If oCandidato.Attributes IsNot Nothing Then
                    oAtributo = oCandidato.Attributes("Ctivo")
                End If
                If oAtributo IsNot Nothing AndAlso String.Equals(oAtributo.Value, sLib, StringComparison.Ordinal) Then
                    oNode = oCandidato
                    Exit For
                End If
            Next
            If Not oNode Is Nothing Then
                Dim oPrestamoActual As PRSTSM
                ' The loan is loaded by the IdPrestamo attribute of the matched node; a node
                ' without that attribute throws NullReferenceException.
                oPrestamoActual = get_OPrestamo(oNode.Attributes("IdPrestamo").InnerText, "1")
                Dim oDetalle As New ProYPagoDetalle
                oDetalle.IdPrestamo = oPrestamoActual.IdPrestamo
                ' Unlike the all-loans branch, the detail here records the full amount from the
                ' file, not the loan's installment.
                oDetalle.Valor = dValorLiquidacion
                oDetalle.XMLTrx = ""
                oDetalle.Ctivo = oProyPagos.Ctivo
                oDetalle.CodCtivo = oProyPagos.CodCtivo
                If Not oPrestamoActual Is Nothing Then
                    Dim sXMLVar As String
                    If bPagar Then

                        ' A negative amount skips the payment but still records the detail,
                        ' provided lError is 0.
                        If (dValorLiquidacion >= 0) Then
                            ' The '/' in the date format is replaced by the current culture's date
                            ' separator, and the amount is concatenated with current-culture
                            ' number formatting.
                            sXMLVar = "<PARAMETROS><ATRIBUTO ID='FPG'>" & DateTime.Now.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & dValorLiquidacion & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO></PARAMETROS>"
                            ' procesarPagoTrx receives the loan's plan XML and leaves its result
                            ' code in lError for the check below.
                            procesarPagoTrx(TDocUsuarioActual,
                                            gsUsuarioActual,
                                            aoStorage.VirtualURL,
                                            oPrestamoActual.TraerPlanXML(False).OuterXml,
                                            sXMLVar,
                                            oCmdEjecutar, lError, False, sModeloVenta, sIUEmpresa, sTDocEmpresa, sCuentaOrigen, bFondo, False, False, False, False, "", "")
                        End If
                    End If
                    ' When bPagar is false or the amount is negative, lError still holds the
                    ' caller's value, so a non-zero value on entry also raises the exception.
                    ' Otherwise the detail is inserted on the same command, and either failure is
                    ' thrown to readers that do not catch it.
                    If lError = 0 Then
                        ProyPagoDetalle_add(oDetalle, oCmdEjecutar, lError)
                        If lError <> 0 Then
                            Throw New Exception("El pago para el prestamo " & oPrestamoActual.IdPrestamo & "no se pudo realizar")
                        End If
                    Else
                        Throw New Exception("El pago para el prestamo " & oPrestamoActual.IdPrestamo & "no se pudo realizar")
                    End If
                End If
                ' Reaching this line means the insert succeeded, because each failure path above
                ' throws first.
                oProyPagos.Detalle.Add(oDetalle)
            Else
                ' -1 tells cargarPlantillaLibDoc that no loan matched; nothing is paid and no
                ' detail is added.
                lError = -1
            End If
        Else
            ' Loans are taken in the order the query returns them, and that order decides which
            ' installments fit in the amount. An empty result leaves lError and the list
            ' unchanged.
            For Each onode As XmlNode In oPrestamos.SelectNodes("/RESPUESTA/Prstms")
                Dim oPrestamoActual As PRSTSM
                oPrestamoActual = get_OPrestamo(onode.Attributes("IdPrestamo").InnerText, "1")
                ' The remainder drops by each installment before the check, so a loan is paid only
                ' if its installment still fits in what is left.
                dValorLiquidacion = dValorLiquidacion - oPrestamoActual.ValorCuotaTotal
                ' The detail takes the installment. For example, with 500 and a first installment of
                ' 200, 300 remains and the detail gets 200. A second installment of 400 leaves -100,
                ' and its detail gets 400.
                Dim dValorCuota As Decimal = oPrestamoActual.ValorCuotaTotal
                Dim oDetalle As New ProYPagoDetalle
                oDetalle.IdPrestamo = oPrestamoActual.IdPrestamo
                oDetalle.Valor = dValorCuota
                oDetalle.XMLTrx = ""
                oDetalle.Ctivo = oProyPagos.Ctivo
                oDetalle.CodCtivo = oProyPagos.CodCtivo
                If Not oPrestamoActual Is Nothing Then
                    Dim sXMLVar As String
                    If bPagar Then
                        ' In the example above, the 400 installment is not paid because the
                        ' remainder is -100, yet its detail is still inserted and added. Once the
                        ' remainder is negative, only a negative installment could raise it again.
                        If dValorLiquidacion >= 0 Then
                            'CXMLVar contiene la composición de los elementos recibidos para el abono
                            sXMLVar = "<PARAMETROS><ATRIBUTO ID='FPG'>" & DateTime.Now.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & dValorCuota & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO></PARAMETROS>"
                            procesarPagoTrx(TDocUsuarioActual,
                                            gsUsuarioActual,
                                            aoStorage.VirtualURL,
                                            oPrestamoActual.TraerPlanXML(False).OuterXml,
                                            sXMLVar,
                                            oCmdEjecutar, lError, False, sModeloVenta, sIUEmpresa, sTDocEmpresa, sCuentaOrigen, bFondo, False, False, False, False, "", "")
                        End If

                    End If
                    ' A failure on any loan throws and stops the loop; details for earlier loans
                    ' stay in oProyPagos.Detalle.
                    If lError = 0 Then
                        ProyPagoDetalle_add(oDetalle, oCmdEjecutar, lError)
                        If lError <> 0 Then
                            Throw New Exception("El pago para el prestamo " & oPrestamoActual.IdPrestamo & "no se pudo realizar")
                        End If
                    Else

                        Throw New Exception("El pago para el prestamo " & oPrestamoActual.IdPrestamo & "no se pudo realizar")

                    End If
                End If
                oProyPagos.Detalle.Add(oDetalle)
            Next
        End If
    End Function
    ''' <summary>
    ''' Función especializada en cargar las aplicaciones de un CSV a las obligaciones
    ''' </summary>
    ''' <param name="sPath">Nombre de la plantilla</param>
    ''' <remarks></remarks>
    Public Function cargarPlantillaDoc(ByVal sPath As String, bPagar As Boolean, ByRef dValorPagaduria As Decimal, sPagaduria As String _
                                   , ByRef lError As Long, ByRef sError As String, ByRef lAcum As Long, ByRef oProyPagos As ProyPagos, _
                                   oCmdEjecutar As SqlCommand, ByRef oProceso As ProcesosEA, avance As Decimal, pAvance As Decimal, _
                                   total As Decimal, ByRef dValorPR As Decimal)
        ' As in cargarPlantillaLibDoc, the Finally closes the reader even when a row throws.
        Dim objReader As New StreamReader(sPath)
        Try

        Do While objReader.Peek() >= 0
            Dim sLine As String
            Dim arrText() As String
            Dim i As Int32
            Dim sLib, sValor As String
            sLine = objReader.ReadLine()
            arrText = sLine.Split(",")
            ' Two fields are consumed per pass, through the i += 1 plus the Next step. For
            ' "123,500,456,300" the pairs are (123,500) and (456,300), and the pass at i = 4 is
            ' skipped. An odd trailing field has no amount and is ignored.
            For i = 0 To arrText.Count
                If arrText.Count > i Then
                    sLib = arrText.ElementAt(i)
                End If
                If arrText.Count > i + 1 Then
                    sValor = arrText.ElementAt(i + 1)
                End If
                If sLib <> "" AndAlso sValor <> "" Then
                    ' The amount is added before cargarPrestamos runs, so a row whose payment then
                    ' throws is already counted in the caller's dValorPR.
                    dValorPR = dValorPR + sValor
                    ' An empty last argument sends cargarPrestamos to the all-loans branch. lError
                    ' is never reset here, so it must be 0 when this method is called, or the
                    ' first row with loans throws.
                    cargarPrestamos(sLib, sValor, dValorPagaduria, sPagaduria, aoStorage.VirtualURL, "", "", "", "", oProyPagos, oCmdEjecutar, lError, sError, bPagar, "")
                    ' After a row that does not throw, lError is 0, unless the document had no
                    ' loans; in that case the entry value is added again.
                    lAcum += lError
                    ' Progress follows the same rules as in cargarPlantillaLibDoc, one step per
                    ' processed pair.
                    If oProceso IsNot Nothing Then
                        avance = avance + 1
                        pAvance = (avance * 100) / total
                        If pAvance > oProceso.Avance Then
                            oProceso.Avance = Convert.ToInt32(pAvance)
                            updateProceso(oProceso)
                        End If
                    End If
                End If
                sLib = ""
                sValor = ""
                i += 1
            Next
        Loop
        Finally
        objReader.Close()
        End Try
    End Function
    ''' <summary>
    ''' cargar cada uno de los préstamos para pago
    ''' </summary>
    ''' <param name="sLibranza">numero de libranza</param>
    ''' <param name="sValor">Valor a aplicar</param>
    ''' <remarks></remarks>
    Private Function cargarPrestamosLib(ByVal sLibranza As String, sValor As Decimal, ByRef dValorPagado As Decimal, sPagaduria As String _
                                   , sUrlStorage As String, sModeloVenta As String, sIUEmpresa As String, sTDocEmpresa As String, sCuentaOrigen As String _
                                   , ByRef oProyPagos As ProyPagos, oCmdEjecutar As SqlCommand, ByRef lError As Long, ByRef sError As String, tipoDoc As String _
                                   , Optional bPagar As Boolean = False)
        Dim oLibranzas As New XmlDocument
        Dim oPrestamos As New XmlDocument
        Dim dValorLiquidacion As Decimal
        Dim bFondo As Boolean
        Dim bMostrarLibranza As Boolean = False
        Dim oPlantilla As New XmlDocument
        dValorLiquidacion = sValor
        bFondo = False

        If oProyPagos.Detalle Is Nothing Then
            oProyPagos.Detalle = New List(Of ProYPagoDetalle)
        End If

        Dim oPrestamoActual As PRSTSM
        ' The loan is loaded directly from sLibranza with "2" as the second argument, whereas
        ' cargarPrestamos passes an IdPrestamo with "1"; no list query or sPagaduria lookup
        ' happens here.
        oPrestamoActual = get_OPrestamo(sLibranza, "2")
        dValorLiquidacion = dValorLiquidacion - oPrestamoActual.ValorCuotaTotal
        ' As in cargarPrestamos, the detail takes the installment. For example, an amount of 500
        ' with an installment of 200 gives a detail value of 200.
        Dim dValorCuota As Decimal = oPrestamoActual.ValorCuotaTotal
        Dim oDetalle As New ProYPagoDetalle
        oDetalle.IdPrestamo = oPrestamoActual.IdPrestamo
        oDetalle.Valor = dValorCuota
        oDetalle.XMLTrx = ""
        oDetalle.Ctivo = oProyPagos.Ctivo
        oDetalle.CodCtivo = oProyPagos.CodCtivo
        If Not oPrestamoActual Is Nothing Then
            Dim sXMLVar As String
            ' Payment happens only when the installment fits in the amount, such as 200 out of
            ' 500. With 150 against 200 the remainder is -50 and nothing is paid, but the detail
            ' of 200 is still inserted when lError is 0.
            If dValorLiquidacion >= 0 Then
                If bPagar Then
                    'CXMLVar contiene la composición de los elementos recibidos para el abono

                    sXMLVar = "<PARAMETROS><ATRIBUTO ID='FPG'>" & DateTime.Now.ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='VLR'>" & dValorCuota & "</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO></PARAMETROS>"
                    procesarPagoTrx(TDocUsuarioActual,
                                    gsUsuarioActual,
                                    aoStorage.VirtualURL,
                                    oPrestamoActual.TraerPlanXML(False).OuterXml,
                                    sXMLVar,
                                    oCmdEjecutar, lError, False, sModeloVenta, sIUEmpresa, sTDocEmpresa, sCuentaOrigen, bFondo, False, False, False, False, "", "")
                End If
            End If
            ' lError is not reset on entry, so a non-zero value from the caller throws even when
            ' bPagar is false.
            If lError = 0 Then
                ProyPagoDetalle_add(oDetalle, oCmdEjecutar, lError)
                If lError <> 0 Then
                    Throw New Exception("El pago para el prestamo " & oPrestamoActual.IdPrestamo & "no se pudo realizar")
                End If
            Else

                Throw New Exception("El pago para el prestamo " & oPrestamoActual.IdPrestamo & "no se pudo realizar")

            End If
        End If
        oProyPagos.Detalle.Add(oDetalle)
    End Function
    ''' <summary>
    ''' Función especializada en cargar las aplicaciones de un CSV a las obligaciones, sin acumular el valor procesado
    ''' </summary>
    ''' <param name="sPath">Nombre de la plantilla</param>
    ''' <remarks></remarks>
    Public Function cargarPlantillaDoc(ByVal sPath As String, bPagar As Boolean, ByRef dValorPagaduria As Decimal, sPagaduria As String _
                                   , ByRef lError As Long, ByRef sError As String, ByRef lAcum As Long, ByRef oProyPagos As ProyPagos, _
                                   oCmdEjecutar As SqlCommand, ByRef oProceso As ProcesosEA, avance As Decimal, pAvance As Decimal, _
                                   total As Decimal)
        ' This overload has no dValorPR parameter, so amounts are applied but not totalled; VB
        ' picks it by argument count.
        Dim objReader As New StreamReader(sPath)
        Try

        Do While objReader.Peek() >= 0
            Dim sLine As String
            Dim arrText() As String
            Dim i As Int32
            Dim sLib, sValor As String
            sLine = objReader.ReadLine()
            arrText = sLine.Split(",")
            For i = 0 To arrText.Count
                If arrText.Count > i Then
                    sLib = arrText.ElementAt(i)
                End If
                If arrText.Count > i + 1 Then
                    sValor = arrText.ElementAt(i + 1)
                End If
                If sLib <> "" AndAlso sValor <> "" Then
                    ' Pairing, empty-field skipping and progress match the other
                    ' cargarPlantillaDoc. lError must be 0 on entry, and an exception from any row
                    ' ends the file with earlier rows already applied.
                    cargarPrestamos(sLib, sValor, dValorPagaduria, sPagaduria, aoStorage.VirtualURL, "", "", "", "", oProyPagos, oCmdEjecutar, lError, sError, bPagar, "")
                    lAcum += lError
                    If oProceso IsNot Nothing Then
                        avance = avance + 1
                        pAvance = (avance * 100) / total
                        If pAvance > oProceso.Avance Then
                            oProceso.Avance = Convert.ToInt32(pAvance)
                            updateProceso(oProceso)
                        End If
                    End If
                End If
                sLib = ""
                sValor = ""
                i += 1
            Next
        Loop
        Finally
        objReader.Close()
        End Try
    End Function
End Class
