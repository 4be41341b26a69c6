' Registers a new loan in an accounting journal and answers installment questions from
' variable-rate and variable-capital XML. addPrestamo fills the shared oDetalle with a creation
' line and with one update value per loan field and per charge. It derives the net disbursed
' amount from the plan XML and hands the loan to FRNLorrinix for creation. It then books ADMIN
' charges as receivables or payables, rebuilds the journal XML and runs procesar on it.
' getCuotaVariable and getInteresVariable read PVAR nodes under /RESPUESTA, keyed by Concepto
' CAPITAL or TASA and by installment number, and use the instance's Interes, Plazo, CapitalInicial
' and oloParametros.Decimales; tieneIntervaloCargos scans both charge collections, and these three
' helpers return an empty string, False or zero on any exception.
Imports System.Xml
Imports System.Xml.Serialization

Partial Public Class PRSTSM

#Region "NUEVO"

    ''' <summary>
    ''' Writes the whole loan into the journal detail, creates it through FRNLorrinix, books admin
    ''' charges as receivables or payables, and rebuilds the journal XML as the response. The
    ''' journal is rebuilt only when creation reports ERROR = "0"; otherwise the creation response
    ''' is returned as is.
    ''' </summary>
    Public Overloads Function addPrestamo(idDiario As Long, oCmdEjecutar As System.Data.SqlClient.SqlCommand, xSolicitud As XmlDocument, Optional xParametros As XmlDocument = Nothing) As XmlDocument
        Dim dValorPrestamo As Decimal
        Dim lIdGenerado As Long
        Dim sXMLDiario As String = Nothing
        Dim sNPagaduria As String = Nothing
        Dim sAtributos As String = Nothing
        Dim lCtivo, lFondo As Long
        Dim dBaseAfiliacion, dIntIniciales, dIva, dValorIngreso As Decimal
        Dim iLinea As Integer = 1
        Dim lTotalGenerado As Long
        ' The same instance creates the loan, posts every receivable or payable and registers the
        ' guarantee fee; a second instance is created later only to read the journal back.
        Dim oFRNLorrinix As New FRNLorrinix(IdLorrinix)
        Dim xRespuesta As XmlDocument
        Dim sCtivoFondo, sXMLValores As String
        Dim xConceptos As New XmlDocument
        lTotalGenerado = 0
        xRespuesta = New XmlDocument
        Dim xValores As New XmlDocument
        oDetalle = New ADetalle
        ' The result is expected as fund, hyphen, consecutive with both parts numeric: "12-345"
        ' gives lFondo 12 and lCtivo 345. lIdGenerado is still 0 at this point.
        sCtivoFondo = oFRNLorrinix.get_CtivoFondo("5006", oCmdEjecutar, lIdGenerado)
        lFondo = CLng(sCtivoFondo.Split("-"c)(0))
        lCtivo = CLng(sCtivoFondo.Split("-"c)(1))
        oDetalle.addEValor(CStr(iLinea), "5006", "0", 0D, 0, "CREACION", CStr(idDiario), IdPrestamo, CStr(lCtivo), CStr(lFondo))
        ' Each loan field is written as an ACTUALIZACION value keyed by IdPrestamo, NDoc and TDoc;
        ' dates and numbers pass through CStr, so their text follows the current culture.
        oDetalle.addValor("NDoc", "ACTUALIZACION", NDoc, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("TDoc", "ACTUALIZACION", TDoc, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("IdPrestamo", "ACTUALIZACION", IdPrestamo, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Descripcion", "ACTUALIZACION", Descripcion.TrimEnd(), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("IdTipoPrestamo", "ACTUALIZACION", IdTipoPrestamo, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("FechaCreacion", "ACTUALIZACION", CStr(FechaCreacion), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("FechaInicial", "ACTUALIZACION", CStr(FechaInicial), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("FechaDesembolso", "ACTUALIZACION", CStr(FechaDesembolso), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("CapitalSolicitado", "ACTUALIZACION", CStr(CapitalSolicitado), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("CapitalInicial", "ACTUALIZACION", CStr(CapitalInicial), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Interes", "ACTUALIZACION", CStr(Interes), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Plazo", "ACTUALIZACION", CStr(Plazo), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("IdEstado", "ACTUALIZACION", IdEstado, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Producto", "ACTUALIZACION", Producto, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Ctivo", "ACTUALIZACION", CStr(Ctivo), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Empresa", "ACTUALIZACION", Empresa, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Asociado1", "ACTUALIZACION", Asociado1, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Asociado2", "ACTUALIZACION", Asociado2, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Asociado3", "ACTUALIZACION", Asociado3, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("TDocPagaduria", "ACTUALIZACION", TDocPagaduria, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("NDocPagaduria", "ACTUALIZACION", NDocPagaduria, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("TDocFondeador", "ACTUALIZACION", TDocFondeador, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("NDocFondeador", "ACTUALIZACION", NDocFondeador, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Solicitud", "ACTUALIZACION", Solicitud, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("SubEstado", "ACTUALIZACION", SubEstado, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("PGCodigo", "ACTUALIZACION", PGCodigo, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("OFCodigo", "ACTUALIZACION", CStr(OFCodigo), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("KAsociada", "ACTUALIZACION", KAsociada, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Comercial", "ACTUALIZACION", Comercial, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        ' Installment counters, balances and the last payment date come from PRSTMSSALDOS rather
        ' than from the loan's own fields.
        oDetalle.addValor("Ccausadas", "ACTUALIZACION", CStr(PRSTMSSALDOS.Ccausadas), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Cpagadas", "ACTUALIZACION", CStr(PRSTMSSALDOS.Cpagadas), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("Cvencidas", "ACTUALIZACION", CStr(PRSTMSSALDOS.Cvencidas), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("SaldoAFavor", "ACTUALIZACION", CStr(PRSTMSSALDOS.SaldoAFavor), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("ValorCuotaCorriente", "ACTUALIZACION", CStr(ValorCuotaCorriente), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("ValorCuotaTotal", "ACTUALIZACION", CStr(ValorCuotaTotal), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("FechaUltimoPago", "ACTUALIZACION", CStr(PRSTMSSALDOS.FechaUltimoPago), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("CapitalVencido", "ACTUALIZACION", CStr(PRSTMSSALDOS.CapitalVencido), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("DiasIncorporacion", "ACTUALIZACION", CStr(DiasIncorporacion), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("MetodoIncorporacion", "ACTUALIZACION", MetodoIncorporacion, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("IdProyectoVenta", "ACTUALIZACION", IdProyectoVenta, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        oDetalle.addValor("SaldoCapital", "ACTUALIZACION", CStr(PRSTMSSALDOS.SaldoCapital), "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        ' NPAGADURIA is optional; without it sNPagaduria stays Nothing, no NPagaduria value is
        ' written, and Nothing is what addPrestamos receives.
        If xParametros IsNot Nothing AndAlso xParametros.DocumentElement.SelectSingleNode("PARAMETRO[@ID='NPAGADURIA']") IsNot Nothing Then
            sNPagaduria = xParametros.DocumentElement.SelectSingleNode("PARAMETRO[@ID='NPAGADURIA']").InnerText
            oDetalle.addValor("NPagaduria", "ACTUALIZACION", sNPagaduria, "0", CStr(0), IdPrestamo, NDoc, TDoc, "0", "")
        End If
        ' Each named charge becomes a value carrying its amount twice and its Cuenta in place of
        ' IdPrestamo; charges with no Nombre are skipped here but are still seen by the loop after
        ' creation.
        For Each oCargo As PrisaDex.PrestamosCargos In PrestamosCargos
            If oCargo.Nombre IsNot Nothing Then oDetalle.addValor(oCargo.Nombre, "ACTUALIZACION", CStr(oCargo.Valor), "0", CStr(oCargo.Valor), oCargo.Cuenta, NDoc, TDoc, "0", "")
        Next
        ' Wrapping the plan in an XMLVALORES root lets the absolute XPaths below reach
        ' PRESTAMO/ENCABEZADO; without a VALOR node the loan value, and so the income before
        ' deductions, stays 0.
        sXMLValores = "<XMLVALORES>"
        sXMLValores &= TraerPlanXML(False).OuterXml
        sXMLValores &= "</XMLVALORES>"
        xValores.LoadXml(sXMLValores)
        If xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/VALOR") IsNot Nothing Then dValorPrestamo = CDec(xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/VALOR").InnerText)
        dValorIngreso = dValorPrestamo
        If xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']") IsNot Nothing Then
            dIntIniciales = CDec(xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']").Attributes("VALOR").Value)
            oDetalle.addValor("DIVERSAS", "ACTUALIZACION", CStr(dIntIniciales), "0", CStr(dIntIniciales), IdPrestamo, NDoc, TDoc, "0", "")
        End If
        If xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']") IsNot Nothing Then
            ' The AFILIACION amount is taken as already including 16% VAT: 116,000 gives a base of
            ' 100,000 and an IVA value of 16,000.
            dBaseAfiliacion = CDec(CDec(xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']").Attributes("VALOR").Value) / 1.16)
            dIva = CDec(dBaseAfiliacion * 0.16)
            oDetalle.addValor("IVA", "ACTUALIZACION", CStr(dIva), "0", CStr(dIva), IdPrestamo, NDoc, TDoc, "0", "")
        End If
        ' The disbursed income is the loan value less each initial charge present, with AFILIACION
        ' subtracted gross of VAT: 1,000,000 less AFILIACION 116,000, INTINICIALES 20,000 and
        ' SEGURO 10,000 leaves 854,000; an absent charge subtracts nothing.
        If xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']") IsNot Nothing Then dValorIngreso = dValorIngreso - CDec(xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='AFILIACION']").Attributes("VALOR").Value)
        If xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']") IsNot Nothing Then dValorIngreso = dValorIngreso - CDec(xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='INTINICIALES']").Attributes("VALOR").Value)
        If xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='APORTEINICIAL']") IsNot Nothing Then dValorIngreso = dValorIngreso - CDec(xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='APORTEINICIAL']").Attributes("VALOR").Value)
        If xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='SEGURO']") IsNot Nothing Then dValorIngreso = dValorIngreso - CDec(xValores.SelectSingleNode("/XMLVALORES/PRESTAMO/ENCABEZADO/PRESTAMOSCARGOS/CARGO[@NOMBRE='SEGURO']").Attributes("VALOR").Value)
        oDetalle.addValor("VALINGRESO", "ACTUALIZACION", CStr(dValorIngreso), "0", CStr(dValorIngreso), IdPrestamo, NDoc, TDoc, "0", "")
        ' Creation receives the loan itself, and only after every value above is in oDetalle; its
        ' ERROR text decides below whether the journal is rebuilt.
        xRespuesta = oFRNLorrinix.addPrestamos(Me, oCmdEjecutar, lIdGenerado, xSolicitud, sNPagaduria)
        For Each oCargo As PrisaDex.PrestamosCargos In PrestamosCargos
            ' Only charges whose TipoCargo is exactly "ADMIN" (case-sensitive, unlike the
            ' guarantee check below) are booked: FinIncluido 3 posts a receivable (CXC) and 4 a
            ' payable (CXP), both built by generarXMLConceptosCXC, with OCPrestamo set to this
            ' loan before each call. A nonzero lIdGenerado after a posting is added to
            ' lTotalGenerado.
            If oCargo.TipoCargo = "ADMIN" AndAlso oCargo.FinIncluido = CDbl("3") Then
                xConceptos = CType(generarXMLConceptosCXC(Me, "CXC", CDbl(oCargo.Valor), oCargo.Nombre), XmlDocument)
                oFRNLorrinix.OCPrestamo = Me
                oFRNLorrinix.procesarGenCXPCXC(Now, TDUsuarioActivo, NDUsuarioActivo, UrlStorage, Nothing, oCmdEjecutar, lIdGenerado, "", Empresa, TDocEmpresa, "", CStr(Now), "", "", xConceptos.OuterXml, True)
                If lIdGenerado <> 0 Then lTotalGenerado = lTotalGenerado + lIdGenerado
            ElseIf oCargo.TipoCargo = "ADMIN" AndAlso oCargo.FinIncluido = CDbl("4") Then
                xConceptos = CType(generarXMLConceptosCXC(Me, "CXP", CDbl(oCargo.Valor), oCargo.Nombre), XmlDocument)
                oFRNLorrinix.OCPrestamo = Me
                oFRNLorrinix.procesarGenCXPCXC(Now, TDUsuarioActivo, NDUsuarioActivo, UrlStorage, Nothing, oCmdEjecutar, lIdGenerado, "", Empresa, TDocEmpresa, "", CStr(Now), "", "", xConceptos.OuterXml, True)
                If lIdGenerado <> 0 Then lTotalGenerado = lTotalGenerado + lIdGenerado
            End If
            ' The guarantee fee is registered only when IdLorrinix is ORIGINAR, with trimmed,
            ' case-insensitive matching. A charge whose TipoCargo or Nombre is Nothing is not
            ' registered.
            If IdLorrinix.Trim().ToUpper().Equals("ORIGINAR") AndAlso oCargo.TipoCargo IsNot Nothing AndAlso oCargo.Nombre IsNot Nothing AndAlso oCargo.TipoCargo.Trim().ToUpper().Equals("ADMIN") AndAlso oCargo.Nombre.Trim().ToUpper().Equals("FIANZA") Then oFRNLorrinix.insertFNZXCredito(CStr(Ctivo), CStr(oCargo.Valor), PGCodigo, CStr(DiasIncorporacion))
        Next
        ' On any other ERROR text procesar is not called either.
        If xRespuesta.DocumentElement.SelectSingleNode("ERROR").InnerText = "0" Then
            Dim xDetalleDiario As New XmlDocument
            Dim oLorrinixDiario As New FRNLorrinix(IdLorrinix)
            xDetalleDiario = oLorrinixDiario.get_DetalleDiario(CStr(idDiario), oCmdEjecutar)
            ' Journal attributes are copied except IdDiario, matched case-insensitively, because
            ' it is written first from the parameter and an element cannot repeat an attribute;
            ' values are escaped since they are spliced into single-quoted text.
            If xDetalleDiario IsNot Nothing AndAlso xDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes IsNot Nothing Then
                For Each oAtributo As XmlAttribute In xDetalleDiario.SelectSingleNode("RESPUESTA/DIARIO").Attributes
                    If oAtributo.Name.ToUpper().Trim() <> "IDDIARIO" Then
                        sAtributos = sAtributos & " " & oAtributo.Name & "='" & oAtributo.Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;") & "'"
                    End If
                Next
            End If
            ' sXMLDiario and sAtributos start as Nothing, which VB string concatenation treats as
            ' empty, so with no attributes copied the element is just a DIARIO carrying IdDiario.
            sXMLDiario = sXMLDiario & "<DIARIO IdDiario=""" & CStr(idDiario) & """" & sAtributos & ">"
            ' The children are the accounting header built from oDetalle, so the response reflects
            ' the values added above.
            sXMLDiario &= oDetalle.getXMLEncabezadoContabilidad().DocumentElement.InnerXml
            sXMLDiario &= "</DIARIO>"
            ' This replaces the creation response; procesar runs afterwards, so whatever it
            ' changes is not in the returned XML.
            xRespuesta.LoadXml(sXMLDiario)
            procesar("5006", CStr(idDiario), oCmdEjecutar, lIdGenerado, True, True, "", "", Nothing, False)
        End If
        Return xRespuesta
    End Function

    ''' <summary>
    ''' Classifies installment isCuota against the CAPITAL nodes, testing each in document order so
    ''' that the last matching node decides. Equal installment with a nonnegative Valor gives
    ''' CUOTAEXACTA; a later installment after a positive Valor gives CUOTAFIJA and reprices
    ''' dValorCuota. No CAPITAL nodes gives CUOTAFIJA without touching dValorCuota, while nodes that
    ''' all lie after isCuota leave an empty string.
    ''' </summary>
    Public Function getCuotaVariable(isCuota As Integer, xVariable As XmlDocument, ByRef dValorCuota As Double) As String
        Dim bEncontrado As Boolean
        Dim sTipoCuota As String
        Try
            sTipoCuota = ""
            bEncontrado = False
            For Each oNodo As XmlNode In xVariable.SelectNodes("/RESPUESTA/PVAR[@Concepto='CAPITAL']")
                bEncontrado = True
                If isCuota = CDbl(oNodo.Attributes("Cuota").Value) And CDbl(oNodo.Attributes("Valor").Value) >= 0 Then
                    sTipoCuota = "CUOTAEXACTA"
                ElseIf isCuota > CDbl(oNodo.Attributes("Cuota").Value) And CDbl(oNodo.Attributes("Valor").Value) > 0 Then
                    sTipoCuota = "CUOTAFIJA"
                    ' Pmt returns a negative payment for a positive present value, hence the sign
                    ' flip: with Plazo 12 and a node at installment 4, CapitalInicial is spread
                    ' over 12 - 4 + 1 = 9 periods at Interes/100 per period.
                    dValorCuota = Math.Round(Pmt(Interes / 100, Plazo - CDbl(oNodo.Attributes("Cuota").Value) + 1, CapitalInicial, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                End If
            Next
            If Not bEncontrado Then sTipoCuota = "CUOTAFIJA"
            Return sTipoCuota
        Catch ex As Exception
            ' A missing or non-numeric Cuota or Valor attribute ends here and yields an empty
            ' type.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True as soon as any interval in oPrestamosCargos or lPrestamosCargosA has both Inicio and
    ''' Fin above zero; an interval with either bound at 0 does not count, and an exception, such as
    ''' iterating a collection that is Nothing, gives False.
    ''' </summary>
    Public Function tieneIntervaloCargos() As Boolean
        Try
            For Each oCargo As PrisaDex.PrestamosCargos In oPrestamosCargos
                For Each oIntervalo As PrisaDex.PrstmsCargoIntervalo In oCargo.IntervalosCargos
                    If oIntervalo.Inicio > 0 And oIntervalo.Fin > 0 Then
                        Return True
                    End If
                Next
            Next
            For Each oCargoA As PrisaDex.PrestamosCargos In lPrestamosCargosA
                For Each oIntervaloA As PrisaDex.PrstmsCargoIntervalo In oCargoA.IntervalosCargos
                    If oIntervaloA.Inicio > 0 And oIntervaloA.Fin > 0 Then
                        Return True
                    End If
                Next
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The rate in force is the Valor of the last TASA node, in document order, whose Cuota is not
    ''' after iCuota, so nodes read as ascending start points: with 2 from installment 1 and 1.5
    ''' from installment 5, installment 7 gets 1.5, and 1,000,000 of capital yields 15,000.
    ''' </summary>
    Public Function getInteresVariable(xVariable As XmlDocument, iCuota As Integer, dCapitalInicial As Double) As Double
        Dim dTasa, dInteres As Double
        Try
            dInteres = 0
            dTasa = 0
            For Each oNodo As XmlNode In xVariable.SelectNodes("/RESPUESTA/PVAR[@Concepto='TASA']")
                If iCuota >= CDbl(oNodo.Attributes("Cuota").Value) Then dTasa = CDbl(oNodo.Attributes("Valor").Value)
            Next
            ' A rate of 0, or no node in force, gives 0 interest; otherwise the rate is a
            ' percentage applied once to dCapitalInicial and rounded to oloParametros.Decimales.
            If dTasa <> 0 Then dInteres = Math.Round(dCapitalInicial * (dTasa / 100), oloParametros.Decimales)
            Return dInteres
        Catch ex As Exception
            ' Missing or non-numeric attributes give 0 interest rather than an error.
            Return 0
        End Try
    End Function

#End Region

End Class
