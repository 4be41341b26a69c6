' Builds the loan's XML reports and saves the loan through the FRNLorrinix facade.
' GetResumenPrestamo assembles the header: it concatenates the loan's own fields with records
' fetched through the facade. GetInteresesDiarios wraps that header together with one row per day
' of present value and default interest for a given installment. SalvarV2 inserts the loan when
' the facade cannot find it, and otherwise updates its state and balances; its answer is a small
' RESPUESTA document. innerXMLCuota formats a single installment as a self-closing element and
' reads only its arguments.
Imports PrisaDex
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class PRSTSM


    ''' <summary>
    ''' Escapes "&amp;" as an entity and removes the two characters built from byte codes 31 and 25.
    ''' The ampersand must be replaced first, so the entities written into text built by hand stay
    ''' readable when the header is loaded as XML.
    ''' </summary>
    Public Function reemplazarCaracteresXML(ByVal sXML As String) As String
        Return sXML.Replace("&", "&amp;").Replace(Convert.ToChar(Convert.ToByte(31)).ToString(), "").Replace(Convert.ToChar(Convert.ToByte(25)).ToString(), "")
    End Function

    ''' <summary>
    ''' Returns INTERESES, which holds the loan header and a DIAADIA list with one DIA row per
    ''' calendar day, numbered from 1. The list runs from the day after installment iCuota's due
    ''' date up to a limit set by iDiasMora.
    ''' </summary>
    Public Function GetInteresesDiarios(ByVal iCuota As Integer, ByVal dValorSaldoMes As Decimal, ByVal iDiasMora As Integer, ByVal dCapital As Decimal, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim dTasaEfectiva As Decimal
        Dim dFechaFinCuota, dFechaLimite, dFecha As Date
        Dim dInteresMora, dValorPresente, dInteresMoraSeguro, dSeguro, dTasaUsura As Decimal
        Dim iDia As Integer
        Dim sXML As String
        Dim oXML As New XmlDocument
        iDia = 1
        ' The insurance charge is read once, before the loop; every day scales it by the same
        ' daily rate used for capital.
        dSeguro = CDec(getCargo("SEGURO"))
        ' The usury rate is looked up for the month starting iCuota - 1 months after FechaInicial.
        ' A result of -1 is treated as "not found", and the loan's own Interes is used instead.
        dTasaUsura = calcularUsura(Nothing, FechaInicial.AddMonths(iCuota - 1), oCmdEjecutar)
        If dTasaUsura = -1 Then dTasaUsura = Interes
        ' For iCuota = 2 the first day is FechaInicial plus two months plus one day, and the
        ' period ends three months after FechaInicial. With iDiasMora = 5 the limit is the first
        ' day plus 4, so five DIA rows are built; with iDiasMora = 0 the rows run through the end
        ' of the period.
        dFecha = FechaInicial.AddMonths(iCuota).AddDays(1)
        dFechaFinCuota = FechaInicial.AddMonths(iCuota + 1)
        If iDiasMora > 0 Then
            dFechaLimite = dFecha.AddDays(iDiasMora - 1)
        Else
            dFechaLimite = dFechaFinCuota
        End If
        ' Compounds the periodic rate twelve times. For Interes = 2 it gives 1.02^12 - 1, about
        ' 0.2682.
        dTasaEfectiva = CDec((1 + Interes / 100) ^ 12 - 1)
        sXML = "<INTERESES>"
        sXML &= GetResumenPrestamo()
        sXML &= "<DIAADIA>"
        While dFecha <= dFechaLimite
            ' Financial.PV with a negative payment returns a positive value: the remaining
            ' installments (Plazo - (iCuota + 1) of them, paid at the end of each period)
            ' discounted at Interes, plus one current installment. For Plazo = 12 and iCuota = 2,
            ' that is nine future installments plus the current one.
            dValorPresente = CDec(PV(Interes / 100, Plazo - (iCuota + 1), -ValorCuotaCorriente, 0, DueDate.EndOfPeriod) + ValorCuotaCorriente)
            ' Discounts that value back from the end of the period to the current day, using the
            ' Days360 count divided by 360 as the fraction of a year. As the day gets closer to
            ' dFechaFinCuota the exponent shrinks, so PV grows day by day.
            dValorPresente = CDec(dValorPresente / ((1 + dTasaEfectiva) ^ (Days360(dFecha, dFechaFinCuota, False) / 360)))
            sXML &= "<DIA "
            sXML = sXML & " DIA='" & iDia & "'"
            sXML = sXML & " FECHA='" & dFecha.ToString("yyyy/MM/dd") & "'"
            ' Days past the end of the period report PV and INTERES as 0. The default-interest
            ' attributes are still computed for them.
            If dFecha <= dFechaFinCuota Then
                sXML = sXML & " PV='" & dValorPresente & "'"
                ' On day 1 the interest is measured against the balance the caller passed in.
                ' Because of the assignment at the bottom of the loop, every later day measures
                ' the growth over the previous day's PV.
                sXML = sXML & " INTERES='" & (dValorPresente - dValorSaldoMes) & "'"
            Else
                sXML = sXML & " PV='" & 0 & "'"
                sXML = sXML & " INTERES='" & 0 & "'"
            End If
            sXML = sXML & " CUOTA='" & iCuota & "'"
            ' Default interest grows with the day number, and the usury rate is divided by 30 to
            ' get a daily rate. With dCapital = 1,000,000 and a usury rate of 30, each day adds
            ' 10,000, so day 3 gives 30,000.
            dInteresMora = dCapital * ((dTasaUsura / 100) / 30) * iDia
            dInteresMoraSeguro = dSeguro * ((dTasaUsura / 100) / 30) * iDia
            sXML = sXML & " IMORA='" & dInteresMora & "'"
            sXML = sXML & " IMORAS='" & dInteresMoraSeguro & "'"
            sXML &= " >"
            sXML &= "</DIA>"
            iDia = iDia + 1
            dValorSaldoMes = dValorPresente
            dFecha = dFecha.AddDays(1)
        End While
        sXML &= "</DIAADIA>"
        sXML &= "</INTERESES>"
        ' If the concatenated text is not well-formed XML, the caller receives an empty INTERESES
        ' root rather than an exception.
        Try
            oXML.LoadXml(sXML)
        Catch ex As Exception
            oXML.LoadXml("<INTERESES></INTERESES>")
        End Try
        Return oXML
    End Function

    ''' <summary>
    ''' Returns the body of an ENCABEZADO element as text. sXMLListo collects segments that are
    ''' ready to use, while sXML holds the text still being built. Each time XML fetched from the
    ''' facade is inserted, the pending sXML is escaped, flushed ahead of it and then reset.
    ''' </summary>
    Public Function GetResumenPrestamo() As String
        Dim sNombre As String
        Dim oFachada As FRNLorrinix
        Dim sXML As String
        Dim oConceptos As XmlDocument
        Dim sIUEmpresa, sIURepresentante As String
        Dim oConfiguracion As XmlDocument
        Dim oNodoLorrinix As XmlNode
        Dim oOficinas As XmlDocument
        Dim oFondeador As Fondeador
        Dim oVentas As XmlDocument
        Dim sXMLListo As String = ""
        oFachada = New FRNLorrinix(gsIdLorrinix)
        sXML = "<ENCABEZADO>"
        sXML = sXML & "<Site>" & UrlStorage & "/</Site>"
        sXML = sXML & "<Condiciones>" & gsCondiciones & "</Condiciones>"
        sXML = sXML & "<Carpeta>" & gsIdLorrinix.Trim() & "</Carpeta>"
        sXML = sXML & "<FREP>" & Format(Now, "yyyy/MM/dd HH:mmm:ss") & "</FREP>"
        sXML = sXML & "<Producto>" & Producto & "</Producto>"
        sXML = sXML & "<Ctivo>" & Ctivo & "</Ctivo>"
        sXML = sXML & "<IdPrestamo>" & IdPrestamo & "</IdPrestamo>"
        sXML = sXML & "<IdEstado>" & IdEstado & "</IdEstado>"
        sXML = sXML & "<estadopago>" & EstadoPago & "</estadopago>"
        sXML = sXML & "<EdadMora>" & EdadMora & "</EdadMora>"
        sXML = sXML & "<DiasVencidos>" & DiasVencidos & "</DiasVencidos>"
        sXML = sXML & "<Nombre>" & sNombre & "</Nombre>"
        sXML = sXML & "<Empresa>" & gsEmpresa & "</Empresa>"
        sXML = sXML & "<Asociado1>" & Asociado1 & "</Asociado1>"
        sXML = sXML & "<Asociado2>" & Asociado2 & "</Asociado2>"
        sXML = sXML & "<Asociado3>" & Asociado3 & "</Asociado3>"
        sXML = sXML & "<TDocPagaduria>" & TDocPagaduria & "</TDocPagaduria>"
        sXML = sXML & "<NDocPagaduria>" & NDocPagaduria & "</NDocPagaduria>"
        sXML = sXML & "<PIncorporacion>" & PIncorporacion & "</PIncorporacion>"
        sXML = sXML & "<TDocFondeador>" & TDocFondeador & "</TDocFondeador>"
        sXML = sXML & "<NDocForndedador>" & NDocFondeador & "</NDocForndedador>"
        sXML = sXML & "<Solicitud>" & Solicitud & "</Solicitud>"
        sXML = sXML & "<SubEstado>" & SubEstado & "</SubEstado>"
        sXML = sXML & "<SubEstadoPR>" & SubEstadoPR & "</SubEstadoPR>"
        sXML = sXML & "<PGCodigo>" & PGCodigo & "</PGCodigo>"
        sXML = sXML & "<OFCodigo>" & OFCodigo & "</OFCodigo>"
        sXML = sXML & "<KAsociada>" & gsKAsociada & "</KAsociada>"
        sXML = sXML & "<Comercial>" & Comercial & "</Comercial>"
        ' Comercial is expected to look like "type-number". Types "1" and "2" are looked up with
        ' empresa_get_PersonaxIDN, and any other type with empresa_getPersonaJGeneral; the Boolean
        ' passed to InnerDatosBasicosXML differs between the two.
        If Comercial IsNot Nothing AndAlso Comercial.Contains("-") Then
            Try
                If TDoc IsNot Nothing Then
                    sXML &= "<DATOSCOMERCIAL>"
                    If Comercial.Split("-"c)(0).Trim().Equals("1") Or Comercial.Split("-"c)(0).Trim().Equals("2") Then
                        sXML = sXML & InnerDatosBasicosXML(oFachada.empresa_get_PersonaxIDN(Comercial.Split("-"c)(0).Trim() & "-" & Comercial.Split("-"c)(1).Trim(), gsIdLorrinix), False)
                    Else
                        sXML = sXML & InnerDatosBasicosXML(oFachada.empresa_getPersonaJGeneral(Comercial.Split("-"c)(0).Trim() & "-" & Comercial.Split("-"c)(1).Trim(), gsIdLorrinix), True)
                    End If
                    sXML &= "</DATOSCOMERCIAL>"
                End If
            Catch ex As Exception
                ' The opening DATOSCOMERCIAL tag is written before the lookups, so closing it here
                ' keeps the header balanced when a lookup throws.
                sXML &= "</DATOSCOMERCIAL>"
            End Try
        End If
        sXML = sXML & "<Parametros>" & Parametros & "</Parametros>"
        ' Date.MinValue means the date was never set, and the element is then left out entirely
        ' instead of being written empty.
        If Not FechaCreacion.Equals(Date.MinValue) Then sXML = sXML & "<FechaCreacion>" & FechaCreacion & "</FechaCreacion>"
        If Not FechaInicial.Equals(Date.MinValue) Then sXML = sXML & "<FechaInicial>" & FechaInicial & "</FechaInicial>"
        If Not FechaDesembolso.Equals(Date.MinValue) Then sXML = sXML & "<FechaDesembolso>" & FechaDesembolso & "</FechaDesembolso>"
        sXML = sXML & "<CapitalSolicitado>" & CapitalSolicitado & "</CapitalSolicitado>"
        sXML = sXML & "<Intereses>" & Interes & "</Intereses>"
        sXML = sXML & "<IntesesEfectivoAnual>" & ((Interes / 100 + 1) ^ 12 - 1) & "</IntesesEfectivoAnual>"
        ' OFNombre is added only when the office lookup returns both the oficinas node and its
        ' OFNombre attribute.
        oOficinas = oFachada.oficinasxIDOficina(gsIdLorrinix, CStr(OFCodigo))
        If oOficinas.SelectSingleNode("RESPUESTA/oficinas") IsNot Nothing AndAlso oOficinas.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre") IsNot Nothing Then
            sXML = sXML & "<OFNombre>" & oOficinas.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre").Value & "</OFNombre>"
        End If
        sXML = sXML & "<Descripcion>" & gsDescripcion & "</Descripcion>"
        sXML = sXML & "<Plazo>" & Plazo & "</Plazo>"
        Try
            If TDoc IsNot Nothing Then
                sXML &= "<DEUDOR>"
                ' For the debtor, only type "1" uses the IDN lookup; every other type goes to
                ' empresa_getPersonaJGeneral.
                If TDoc.Trim().Equals("1") Then
                    sXML &= InnerDatosBasicosXML(oFachada.empresa_get_PersonaxIDN(TDoc.Trim() & "-" & NDoc.Trim(), gsIdLorrinix), False)
                Else
                    sXML &= InnerDatosBasicosXML(oFachada.empresa_getPersonaJGeneral(TDoc.Trim() & "-" & NDoc.Trim(), gsIdLorrinix), True)
                End If
                sXML &= "</DEUDOR>"
            End If
        Catch ex As Exception
            ' As with DATOSCOMERCIAL, the catch writes the closing tag to match the DEUDOR tag
            ' already opened.
            sXML &= "</DEUDOR>"
        End Try
        sXML = sXML & "<Tipo>" & IdTipoPrestamo & "</Tipo>"
        sXML = sXML & "<Fecha>" & Format(FechaInicial, "yyyy/MM/dd") & "</Fecha>"
        sXML = sXML & "<Valor>" & CapitalInicial & "</Valor>"
        ' -1 marks "no methodology", and Nothing marks "no account". Both produce an empty
        ' element, so these two tags are present in every header.
        If giMetodologiaPagoFond <> -1 Then
            sXML = sXML & "<MetodologiaPagoFond>" & giMetodologiaPagoFond & "</MetodologiaPagoFond>"
        Else
            sXML &= "<MetodologiaPagoFond></MetodologiaPagoFond>"
        End If
        If gsCuentaRecaudoFond IsNot Nothing Then
            sXML = sXML & "<CuentaRecaudoFond>" & gsCuentaRecaudoFond & "</CuentaRecaudoFond>"
        Else
            sXML &= "<CuentaRecaudoFond></CuentaRecaudoFond>"
        End If
        sXML &= "<FONDEADOR>"
        ' Funder data and sales are added only when a funder document number exists. The sales
        ' document returned by prestamo_getVentas is placed inside FONDEADOR, after the funder
        ' fields.
        If NDocFondeador <> String.Empty Then
            oFondeador = oFachada.get_FondeadoreXDocumento(TDocFondeador & "-" & NDocFondeador)
            sXML = sXML & "<NDOC>" & NDocFondeador & "</NDOC>"
            sXML = sXML & "<TDOC>" & TDocFondeador & "</TDOC>"
            ' The funder's name is read through its Persona type.
            sXML = sXML & "<NOMBRE>" & CType(oFondeador, Persona).Nombre & "</NOMBRE>"
            sXML = sXML & "<HABILES>" & oFondeador.Habiles & "</HABILES>"
            sXML = sXML & "<TASA>" & oFondeador.Tasa & "</TASA>"
            sXML = sXML & "<ANUALIDAD>" & oFondeador.DAnualidad & "</ANUALIDAD>"
            sXML = sXML & "<XMILCONTABLE>" & oFondeador.XMilContable & "</XMILCONTABLE>"
            sXML = sXML & "<INCLUYESEGUROS>" & oFondeador.ISeguros & "</INCLUYESEGUROS>"
            sXML = sXML & "<DTF>" & oFondeador.IncrementaDTF & "</DTF>"
            sXML = sXML & "<APLICAIVA>" & oFondeador.AplicaIva & "</APLICAIVA>"
            sXML = sXML & "<CUENTAFR>" & oFondeador.CuentaFR & "</CUENTAFR>"
            sXML = sXML & "<CUENTAFR2>" & oFondeador.CuentaFR2 & "</CUENTAFR2>"
            sXML = sXML & "<FRESERVA>" & oFondeador.FReserva & "</FRESERVA>"
            sXML = sXML & "<FRESERVA2>" & oFondeador.FReserva2 & "</FRESERVA2>"
            oVentas = oFachada.prestamo_getVentas(IdPrestamo)
            sXMLListo = sXMLListo & reemplazarCaracteresXML(sXML) & oVentas.OuterXml
            sXML = ""
        End If
        sXML &= "</FONDEADOR>"
        sXML &= "<SALDOS>"
        ' Balance children come from PRSTMSSALDOS and goPSaldos, and they are written only when
        ' PRSTMSSALDOS is set. Otherwise SALDOS stays empty.
        If PRSTMSSALDOS IsNot Nothing Then
            sXML = sXML & "<SCAA>" & PRSTMSSALDOS.SCAA & "</SCAA>"
            sXML = sXML & "<SCAI>" & PRSTMSSALDOS.SCAI & "</SCAI>"
            sXML = sXML & "<SCAK>" & PRSTMSSALDOS.SCAK & "</SCAK>"
            sXML = sXML & "<SCAS>" & PRSTMSSALDOS.SCAS & "</SCAS>"
            sXML = sXML & "<SCAAV>" & PRSTMSSALDOS.SCAAV & "</SCAAV>"
            sXML = sXML & "<IMTOTAL>" & PRSTMSSALDOS.IMTOTAL & "</IMTOTAL>"
            sXML = sXML & "<ISTOTAL>" & PRSTMSSALDOS.ISTOTAL & "</ISTOTAL>"
            sXML = sXML & "<KPAGADO>" & PRSTMSSALDOS.KPAGADO & "</KPAGADO>"
            sXML = sXML & "<IPAGADO>" & PRSTMSSALDOS.IPAGADO & "</IPAGADO>"
            sXML = sXML & "<SPAGADO>" & PRSTMSSALDOS.SPAGADO & "</SPAGADO>"
            sXML = sXML & "<APAGADO>" & PRSTMSSALDOS.APAGADO & "</APAGADO>"
            sXML = sXML & "<AVPAGADO>" & PRSTMSSALDOS.AVPAGADO & "</AVPAGADO>"
            sXML = sXML & "<SCActual>" & PRSTMSSALDOS.SCActual & "</SCActual>"
            sXML = sXML & "<SaldoAFavor>" & goPSaldos.SaldoAFavor & "</SaldoAFavor>"
            If Not goPSaldos.FechaUltimoPago.Equals(Date.MinValue) Then sXML = sXML & "<FechaUltimoPago>" & goPSaldos.FechaUltimoPago & "</FechaUltimoPago>"
            sXML = sXML & "<SaldoCapital>" & goPSaldos.SaldoCapital & "</SaldoCapital>"
            sXML = sXML & "<Cvencidas>" & goPSaldos.Cvencidas & "</Cvencidas>"
            sXML = sXML & "<CActual>" & PRSTMSSALDOS.SaldoCapital & "</CActual>"
        End If
        sXML &= "</SALDOS>"
        oConceptos = CType(oFachada.get_VConceptosPrestamo(IdPrestamo, Nothing), XmlDocument)
        If oConceptos IsNot Nothing AndAlso oConceptos.DocumentElement IsNot Nothing Then
            sXML &= "<CONCEPTOS>"
            ' Each CONCEPTOSXFONDO node is copied as it is, with its OuterXml. Before the node,
            ' the pending text is flushed, which includes the CONCEPTOS opening tag on the first
            ' pass. If there are no nodes, the opening tag simply stays in sXML and the element is
            ' empty.
            For Each oNodo As XmlNode In oConceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                sXMLListo = sXMLListo & reemplazarCaracteresXML(sXML) & oNodo.OuterXml
                sXML = ""
            Next
            sXML &= "</CONCEPTOS>"
        End If
        sXML &= "<VCuotaCorriente>"
        sXML &= ValorCuotaCorriente
        sXML &= "</VCuotaCorriente>"
        sXML &= "<VCuotaTotal>"
        sXML &= ValorCuotaTotal
        sXML &= "</VCuotaTotal>"
        sXML &= "<TInt>"
        If PRSTMSSALDOS IsNot Nothing Then sXML &= PRSTMSSALDOS.InteresesCapital
        sXML &= "</TInt>"
        ' Four per thousand of the initial capital; for example, 1,000,000 gives 4,000.
        sXML = sXML & "<Cuatro>" & (CapitalInicial * 0.004) & "</Cuatro>"
        sXML = sXML & "<DiasIncorporacion>" & DiasIncorporacion & "</DiasIncorporacion>"
        sXML = sXML & "<MetodoIncorporacion>" & MetodoIncorporacion & "</MetodoIncorporacion>"
        sXML = sXML & "<TDOC>" & TDoc & "</TDOC>"
        sXML = sXML & "<NDOC>" & NDoc & "</NDOC>"
        sXML &= "<ORIGEN>"
        sIUEmpresa = ""
        sIURepresentante = ""
        ' The company and representative identifiers come from the lorrinix node of the
        ' configuration. If that node is missing, both identifiers stay empty and the lookups
        ' below run with just the "3-" or "1-" prefix.
        oConfiguracion = oFachada.empresa_Configuracionv2()
        oNodoLorrinix = oConfiguracion.SelectSingleNode("/RESPUESTA/lorrinix")
        If oNodoLorrinix IsNot Nothing Then
            sIUEmpresa = oNodoLorrinix.Attributes("IUEmpresa").Value
            sIURepresentante = oNodoLorrinix.Attributes("IURepresentante").Value
        End If
        sXML &= "<Empresa>"
        Try
            ' Lookup failures are swallowed, which leaves the Empresa or Representante element
            ' empty but present.
            sXML &= InnerDatosBasicosXML(oFachada.empresa_getPersonaJGeneral("3-" & sIUEmpresa.Trim(), gsIdLorrinix), False)
        Catch ex As Exception
        End Try
        sXML &= "</Empresa>"
        sXML &= "<Representante>"
        Try
            sXML &= InnerDatosBasicosXML(oFachada.empresa_getPersonaNGeneral("1-" & sIURepresentante.Trim(), gsIdLorrinix), False)
        Catch ex As Exception
        End Try
        sXML &= "</Representante>"
        sXML &= "</ORIGEN>"
        sXML &= "</ENCABEZADO>"
        ' The replacement runs over the header text only; the XML copied in from sales and
        ' concepts is already escaped and is kept as it is.
        Return sXMLListo & reemplazarCaracteresXML(sXML)
    End Function

    ''' <summary>
    ''' Saves the loan inside the caller's command. get_OPrestamo decides which path runs: insert
    ''' when it returns Nothing, or when IdPrestamo is empty and no lookup is made; update
    ''' otherwise. Both outcomes return ERROR 00000, so only DESCRIPCION tells success apart from an
    ''' error code.
    ''' </summary>
    Public Function SalvarV2(ByRef oCmdEjecutar As SqlCommand) As XmlDocument
        Dim lError As Long
        Dim oPrestamo As PRSTSM
        Dim oFachada As FRNLorrinix
        Dim oXML As New XmlDocument
        oFachada = New FRNLorrinix(IdLorrinix)
        Dim bExiste As Boolean
        If IdPrestamo <> "" Then oPrestamo = oFachada.get_OPrestamo(IdPrestamo, oCmdEjecutar, lError, "1")
        bExiste = False
        If oPrestamo IsNot Nothing Then bExiste = True
        Select Case bExiste
            Case False
                ' calcularCuota runs before prestamos_add so that the installment values are set
                ' on this instance before it is inserted.
                calcularCuota()
                oFachada.prestamos_add(Me, oCmdEjecutar, lError, "", "P", "0")
                If lError = "0" Then
                    oXML.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION> Proceso exitoso </DESCRIPCION></RESPUESTA>")
                    SalvarV2 = oXML
                Else
                    oXML.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & lError & "</DESCRIPCION></RESPUESTA>")
                    SalvarV2 = oXML
                End If
            Case True
                ' Marks the loan TERMINADO from its paid installments. Type codes ending in "V"
                ' finish at exactly 2 paid, and those ending in "A" at exactly 3. PAVAL is never
                ' changed here. Every other type finishes once paid installments exceed Plazo or
                ' the capital balance reaches zero.
                Select Case IdTipoPrestamo
                    Case "PCVTFIV", "CCVTFIV", "CVTFIV"
                        If PRSTMSSALDOS.Cpagadas = 2 Then IdEstado = "TERMINADO"
                    Case "PCVTFIA", "CCVTFIA", "CVTFIA"
                        If PRSTMSSALDOS.Cpagadas = 3 Then IdEstado = "TERMINADO"
                    Case "PAVAL"
                    Case Else
                        If PRSTMSSALDOS.Cpagadas > Plazo Then IdEstado = "TERMINADO"
                        If PRSTMSSALDOS.SaldoCapital = 0 Then IdEstado = "TERMINADO"
                End Select
                ' Balances are written only after the main update reports error "0". A failure in
                ' either step returns that step's code in DESCRIPCION.
                oFachada.prestamos_upd(Me, oCmdEjecutar, lError)
                If lError = "0" Then
                    oFachada.prestamos_updSaldosP(Me, oCmdEjecutar, lError)
                    If lError = "0" Then
                        oXML.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION> Proceso exitoso </DESCRIPCION></RESPUESTA>")
                        SalvarV2 = oXML
                    Else
                        oXML.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & lError & "</DESCRIPCION></RESPUESTA>")
                        SalvarV2 = oXML
                    End If
                Else
                    oXML.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION>" & lError & "</DESCRIPCION></RESPUESTA>")
                    SalvarV2 = oXML
                End If
        End Select
    End Function

    ''' <summary>
    ''' The Interes parameter shadows the class member of the same name inside this method. Total is
    ''' the sum of capital, interest, default interest, insurance and other charges: 100 + 20 + 5 +
    ''' 3 + 2 is written as 130.00.
    ''' </summary>
    Public Function innerXMLCuota(ByVal Numero As Decimal, ByVal Fecha As Date, ByVal Capital As Decimal, ByVal Interes As Decimal, ByVal DiasMora As Integer, ByVal Mora As Decimal, ByVal Seguro As Decimal, ByVal Otros As Decimal, ByVal VPagado As Decimal, ByVal Pagado As String, ByVal Saldo As Decimal, ByVal fechapago As Date) As String
        Dim sDescripcion As String
        Dim sXML As String
        Dim dTotal As Decimal = Capital + Interes + Mora + Seguro + Otros
        ' sDescripcion starts as Nothing, which concatenates as an empty string. Str puts a
        ' leading space before positive numbers and Trim removes it, so installment 3 gives "
        ' Cuota 3".
        sDescripcion = sDescripcion & " Cuota " & Trim(Str(Numero))
        sXML = "<Cuota"
        sXML = sXML & " Numero =""" & Format(Numero, "0") & """"
        ' FecPagoCuota is taken from fechapago, while FecCuota at the end is taken from Fecha.
        sXML = sXML & " FecPagoCuota =""" & Format(fechapago, "yyyy/MM/dd") & """"
        sXML = sXML & " Capital =""" & Format(Capital, "0.00") & """"
        sXML = sXML & " Interes =""" & Format(Interes, "0.00") & """"
        sXML = sXML & " DiasMora =""" & Format(DiasMora, "0") & """"
        sXML = sXML & " ValorMora =""" & Format(Mora, "0.00") & """"
        sXML = sXML & " Seguro =""" & Format(Seguro, "0.00") & """"
        sXML = sXML & " Otros =""" & Format(Otros, "0.00") & """"
        sXML = sXML & " Total =""" & Format(dTotal, "0.00") & """"
        sXML = sXML & " VPagado =""" & Format(VPagado, "0.00") & """"
        sXML = sXML & " Pagado=""" & Pagado & """"
        sXML = sXML & " Descripcion =""" & sDescripcion & """"
        sXML = sXML & " Saldo =""" & Format(Saldo, "0.00") & """"
        sXML = sXML & " FecCuota =""" & Format(Fecha, "yyyy/MM/dd") & """"
        sXML &= " />"
        Return sXML
    End Function
End Class
