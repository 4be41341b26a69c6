' Opens one SQL transaction, runs get_OPrestamoPagoTrx on it for each selected loan, and gathers
' the comparison text each run leaves in sComparacion under a COMAPARACIONES root. iCostoVista
' from every run is summed into iCosto; a zero total commits the transaction and any other total
' rolls it back. crearTransaccion must run first because its command is passed to every loan run,
' and the connection is closed before each return. The first method handles one loan and returns
' the raw comparison document; the second handles a comma list and turns each SALDOSCORTE node
' into one comma-separated row under RESPUESTA/COMPARACION.
Imports PrisaDex
Imports System.Xml

Partial Public Class FRNKatios

#Region "Orquestador Seltelor"

    ''' <summary>
    ''' Returns Nothing if no transaction could be opened, and a COMAPARACIONES root with no
    ''' children when no loan node matches sPrestamos.
    ''' </summary>
    Public Function get_OPrestamoPagoComparacion(sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String, sParametros As String, sPrestamos As String) As XmlDocument
        Dim OModelo As XmlDocument = New XmlDocument()
        Dim OXMLPrestamo As XmlNode
        Dim SQLc As SqlClient.SqlCommand
        Dim OSQL As GSQL
        Dim SBitacora As String
        Dim dcFechaFinMora As Date
        Dim oResParam As XmlDocument = New XmlDocument()
        OSQL = New GSQL(gsConexion)
        Dim OListaPrestamos As XmlDocument = New XmlDocument()
        oResParam.LoadXml(sParametros)
        Dim OGl As Globales = Globales.GetInstance()
        Dim iCostoVista As Long, iCosto As Long
        ' iCostoVista and SBitacora are passed to crearTransaccion and read back later; a Nothing
        ' command means nothing else may run.
        SQLc = OSQL.crearTransaccion(iCostoVista, SBitacora)
        Dim sRespuesta As String
        If SQLc Is Nothing Then
            OSQL.closeConnection()
            Return Nothing
        End If

        ' The FPG date is read from sParametros after the loan query, so a missing FPG attribute
        ' fails only once the transaction is already open.
        OListaPrestamos = getPrestamosConsulta(sPrestamos)

        dcFechaFinMora = oResParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim sComparaciones As String = "<COMAPARACIONES>"
        OXMLPrestamo = Nothing
        ' The match is exact and ordinal, with no trimming, so " 12" does not select ctivo "12";
        ' only the first matching node is processed.
        For Each oNodoPrestamo As XmlNode In OListaPrestamos.SelectNodes("RESPUESTA/Prestamos")
            Dim oAtrCtivo As XmlAttribute = oNodoPrestamo.Attributes("ctivo")
            If oAtrCtivo IsNot Nothing AndAlso String.Equals(oAtrCtivo.Value, sPrestamos, StringComparison.Ordinal) Then
                OXMLPrestamo = oNodoPrestamo
                Exit For
            End If
        Next

        If OXMLPrestamo IsNot Nothing Then
            Dim sComparacion As String = "Comparacion "
            ' SQLc is shared so the loan's payment work joins this method's transaction;
            ' sComparacion starts as "Comparacion " and its value after the call is what gets
            ' appended.
            sRespuesta &= Me.get_OPrestamoPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage,
                                                          Me.get_OPrestamoXML(OXMLPrestamo.Attributes("idprestamo").InnerText, sUrlStorage, "1", False, "", True).OuterXml,
                                                          sParametros, SQLc,
                                                          iCostoVista, sComparacion, Nothing, False).OuterXml
            sComparaciones &= sComparacion
            iCosto = iCosto + iCostoVista
        End If

        sComparaciones &= "</COMAPARACIONES>"

        ' iCosto starts at 0, so with one loan it is 0 + iCostoVista; a run giving 5 rolls back,
        ' and a run giving 0 commits.
        If iCosto <> 0 Then
            SQLc.Transaction.Rollback()
        Else
            SQLc.Transaction.Commit()
        End If
        OSQL.closeConnection()

        ' The root is spelled COMAPARACIONES, and the second method's XPath uses the same
        ' spelling, so a rename must change both.
        OModelo.LoadXml(sComparaciones)
        Return OModelo

    End Function

    ''' <summary>
    ''' Each comma-separated entry in sPrestamos is trimmed and compared against the trimmed ctivo. A
    ''' loan listed twice is still processed once, because each node is visited once.
    ''' </summary>
    Public Function get_OPrestamoPagoCompRetanqueoArchivo(sTDocUsuarioActivo As String, sNDocUsuarioActivo As String, sUrlStorage As String, sParametros As String, sPrestamos As String) As XmlDocument
        Dim OModelo As XmlDocument = New XmlDocument()
        Dim OXMLPrestamo As XmlNode
        Dim SQLc As SqlClient.SqlCommand
        Dim OSQL As GSQL
        Dim SBitacora As String
        Dim dcFechaFinMora As Date
        Dim oResParam As XmlDocument = New XmlDocument()
        Dim iCosto As Long, iCostoVista As Long
        Dim sRespuesta As String
        OSQL = New GSQL(gsConexion)
        Dim OListaPrestamos As XmlDocument = New XmlDocument()
        oResParam.LoadXml(sParametros)
        Dim OGl As Globales = Globales.GetInstance()

        ' Same setup as the single-loan method; every later failure path must roll back and close
        ' this transaction.
        SQLc = OSQL.crearTransaccion(iCostoVista, SBitacora)
        If SQLc Is Nothing Then
            OSQL.closeConnection()
            Return Nothing
        End If

        ' Without a comma only that one loan is queried; with a comma the full list is fetched and
        ' filtered below, so "7" queries one loan while "7,9" scans every node.
        If Not sPrestamos.Contains(",") Then
            OListaPrestamos = getPrestamoConsulta(sPrestamos.Trim())
        Else
            OListaPrestamos = getPrestamosConsulta()
        End If

        dcFechaFinMora = oResParam.DocumentElement.SelectSingleNode("ATRIBUTO[@ID='FPG']").InnerText
        Dim sComparaciones As String = "<COMAPARACIONES>"
        For Each OXMLPrestamo In OListaPrestamos.SelectNodes("RESPUESTA/Prestamos")
            If sPrestamos.Split(",").Select(Function(s) s.Trim()).Contains(OXMLPrestamo.Attributes("ctivo").InnerText.Trim()) Then
                Dim sComparacion As String = "Comparacion "
                Dim xPrstComp As XmlDocument = Me.get_OPrestamoXML(OXMLPrestamo.Attributes("idprestamo").InnerText, sUrlStorage, "1", False, "", True)
                ' A loan whose XML cannot be built aborts the whole batch, and work done for
                ' earlier loans is rolled back with it.
                If xPrstComp Is Nothing Then
                    SQLc.Transaction.Rollback()
                    OSQL.closeConnection()
                    Return OGl.ArmarRtaError("10003", OXMLPrestamo.Attributes("idprestamo").InnerText)
                End If
                sRespuesta &= Me.get_OPrestamoPagoTrx(sTDocUsuarioActivo, sNDocUsuarioActivo, sUrlStorage,
                                            xPrstComp.OuterXml,
                                            sParametros, SQLc,
                                            iCostoVista, sComparacion, Nothing, False).OuterXml
                sComparaciones &= sComparacion
                ' The sum covers every loan, so one run with a nonzero value makes the final check
                ' roll back the whole batch.
                iCosto = iCosto + iCostoVista
            End If
        Next

        sComparaciones &= "</COMAPARACIONES>"

        ' The trace below is built from the nodes parsed here, so only SALDOSCORTE elements
        ' directly under the root become rows.
        OModelo.LoadXml(sComparaciones)

        Dim sTraza As String = "<RESPUESTA>"

        sTraza &= "<COMPARACION>"

        For Each xmlCab As XmlNode In OModelo.SelectNodes("/COMAPARACIONES/SALDOSCORTE")
            ' Only the text before the first space of Libranza is kept: "123 ABC" gives "123".
            sTraza &= xmlCab.Attributes("Libranza").Value.Split(" ")(0)
            sTraza &= ","
            ' The second column is always this fixed literal, whatever the node holds.
            sTraza &= "OBRILIO"
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoCapital").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("CXC").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("CuotaMes").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoMora").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("IntFinales").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SegFinales").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("Aval").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SComplementarios").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("GCobranza").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoFavor").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("OtrosDescuentos").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("Subtotal").Value
            sTraza &= ","
            ' The second comma leaves an empty column after Subtotal, which keeps later fields in
            ' their expected positions.
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoCorriente").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoMora").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("OtrosDescuentos").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("Aval").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SComplementarios").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("GCobranza").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("ValorTotal").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("FechaVencimiento").Value
            sTraza &= ","
            ' The same FPG date fills this column in every row; "/" in the format follows the
            ' current culture's date separator.
            sTraza &= Format(dcFechaFinMora, "yyyy/MM/dd")
            sTraza &= ","
            sTraza &= xmlCab.Attributes("ValorMoraCapital").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("ValorMoraIntereses").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("ValorMoraAval").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("ValorMoraSeguro").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("ValorMoraAporte").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoCapitalCuotaMes").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("Documento").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("CXPInteresAnticipado").Value
            sTraza &= ","
            ' CXCInteresCorriente and DiasCXCIntAnt fall back to 0 when absent, while every other
            ' attribute read here must be present on the node.
            If xmlCab.Attributes("CXCInteresCorriente") IsNot Nothing Then
                sTraza &= xmlCab.Attributes("CXCInteresCorriente").Value
            Else
                sTraza &= 0
            End If
            sTraza &= ","
            sTraza &= xmlCab.Attributes("CXPInteresCorriente").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("CXPInteresSeguro").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoMoraAporte").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("SaldoMoraSeguro").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("IntAnticipados").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("CXPIntAnt").Value
            sTraza &= ","
            sTraza &= xmlCab.Attributes("DiasCXPIntAnt").Value
            sTraza &= ","
            If xmlCab.Attributes("DiasCXCIntAnt") IsNot Nothing Then
                sTraza &= xmlCab.Attributes("DiasCXCIntAnt").Value
            Else
                sTraza &= 0
            End If
        Next

        sTraza &= "</COMPARACION>"

        sTraza &= "</RESPUESTA>"

        Dim ODoc As XmlDocument = New XmlDocument()
        ODoc.LoadXml(sTraza)

        ' On failure the error text joins the last loan's iCostoVista with SBitacora, so with
        ' several loans it is not the summed iCosto.
        If iCosto <> 0 Then
            SQLc.Transaction.Rollback()
            OSQL.closeConnection()
            Return OGl.ArmarRtaError("10003", iCostoVista & SBitacora)
        Else
            SQLc.Transaction.Commit()
            OSQL.closeConnection()
            Return ODoc
        End If


    End Function

#End Region
End Class
