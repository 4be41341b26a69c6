' Builds an XML description of a loan and returns it parsed, also writing a copy to storage as a
' trace. TraerPlanXMLTrx concatenates one long string in a fixed order: header fields, person data
' fetched through an FRNLorrinix client, balances, fund concepts, charges, co-signers and funder,
' then sections copied from a spreadsheet note file in storage, then payments. Person lookups
' whose names end in Trx receive the caller's SqlCommand, so they share that command. Failures in
' optional sections are mostly caught, which leaves that section empty or drops it. A final string
' that is not well-formed makes LoadXml throw out of the method.
Imports System.Xml
Imports System.Data.SqlClient
Imports ElraZo
Imports PrisaDex

Partial Public Class PRSTSM


#Region "Trx"


    ''' <summary>
    ''' Returns the loan as an XmlDocument parsed from one string built here. oCmdEjecutar is handed
    ''' only to the Trx lookups; the commercial-party lookup in the header and the office lookup are
    ''' called without it.
    ''' </summary>
    Public Function TraerPlanXMLTrx(ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Dim osDPrestamo As New XmlDocument

        Dim sXMLTabla As String = ""
        Dim sRet As String = ""
        Dim msDocAdjuntos As String = ""

        Dim osLibranzas As New XmlDocument
        Dim ossLibranzasNodes As XmlNodeList
        Dim ossLibranzasNode As XmlNode

        Dim sNomDeudor As String
        Dim sValoresAdicionales As String

        Dim fNumCuota As Integer = 0

        Dim msValorArchivo As String = ""

        Dim mosVConceptosDocument As New XmlDocument
        Dim mosVConceptosNode As XmlNode

        Dim msPRestamo As String
        Dim msPRestamoListo As String = ""
        Dim xOficinas As New XmlDocument
        ' One client, bound to gsIdLorrinix, serves the person, office and concept lookups below.
        ' The same id is passed again to each call and also names the Carpeta element and the
        ' storage folder.
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)

        Dim _cuotasxpagar As String = ""

        _cuotasxpagar = _cuotasxpagar & TraerCuotasPagar(Me.FechaInicial.AddMonths(Me.Plazo)).OuterXml()

        Select Case Me.IdTipoPrestamo
            Case "PFIJA", "Cuota Fija", "CFIJA", "FIJA"
            Case "PAVAL"
            Case "PFIJASEG"
            Case "PCVTFIM", "CCVTFIM", "CVTFIM"
            Case "PCVTFIV", "CCVTFIV", "CVTFIV"
            Case "PCVTFIA", "CCVTFIA", "CVTFIA"
            Case Else
                _cuotasxpagar = "<CUOTAS><Cuota Numero=""1"" Fecha=""2009/01/01"" Capital= ""0"" Interes= ""0"" Saldo= ""0"" P=""OK""/></CUOTAS>"
        End Select

        ' Every tag below is concatenated as raw text, and later the whole string, markup
        ' included, passes through reemplazarCaracteresXML, so that function has to leave tags
        ' intact for the final LoadXml to succeed.
        msPRestamo = "<PRESTAMO><ENCABEZADO>"
        msPRestamo = msPRestamo & "<Site>" & UrlStorage & "/</Site>"
        msPRestamo = msPRestamo & "<Condiciones>" & gsCondiciones & "</Condiciones>"
        msPRestamo = msPRestamo & "<Carpeta>" & gsIdLorrinix.Trim() & "</Carpeta>"
        msPRestamo = msPRestamo & "<FREP>" & Format(Now(), "yyyy/MM/dd HH:mmm:ss") & "</FREP>"
        msPRestamo = msPRestamo & "<Producto>" & Producto & "</Producto>"
        msPRestamo = msPRestamo & "<Ctivo>" & Ctivo & "</Ctivo>"
        msPRestamo = msPRestamo & "<IdPrestamo>" & IdPrestamo & "</IdPrestamo>"
        msPRestamo = msPRestamo & "<IdEstado>" & IdEstado & "</IdEstado>"
        msPRestamo = msPRestamo & "<estadopago>" & EstadoPago & "</estadopago>"
        msPRestamo = msPRestamo & "<EdadMora>" & EdadMora & "</EdadMora>"
        msPRestamo = msPRestamo & "<DiasVencidos>" & DiasVencidos & "</DiasVencidos>"
        ' sNomDeudor is emptied here, so Nombre is always an empty element; the variable is reused
        ' further down as a holder for spreadsheet cell text.
        sNomDeudor = ""
        msPRestamo = msPRestamo & "<Nombre>" & sNomDeudor & "</Nombre>"
        msPRestamo = msPRestamo & "<Empresa>" & gsEmpresa & "</Empresa>"
        msPRestamo = msPRestamo & "<Asociado1>" & Asociado1 & "</Asociado1>"
        msPRestamo = msPRestamo & "<Asociado2>" & Asociado2 & "</Asociado2>"
        msPRestamo = msPRestamo & "<Asociado3>" & Asociado3 & "</Asociado3>"
        msPRestamo = msPRestamo & "<TDocPagaduria>" & TDocPagaduria & "</TDocPagaduria>"
        msPRestamo = msPRestamo & "<NDocPagaduria>" & NDocPagaduria & "</NDocPagaduria>"
        msPRestamo = msPRestamo & "<TDocFondeador>" & TDocFondeador & "</TDocFondeador>"
        msPRestamo = msPRestamo & "<NDocForndedador>" & NDocFondeador & "</NDocForndedador>"
        msPRestamo = msPRestamo & "<Solicitud>" & Solicitud & "</Solicitud>"
        msPRestamo = msPRestamo & "<SubEstado>" & SubEstado & "</SubEstado>"
        msPRestamo = msPRestamo & "<SubEstadoPR>" & SubEstadoPR & "</SubEstadoPR>"

        msPRestamo = msPRestamo & "<PGCodigo>" & PGCodigo & "</PGCodigo>"

        msPRestamo = msPRestamo & "<OFCodigo>" & OFCodigo & "</OFCodigo>"
        msPRestamo = msPRestamo & "<KAsociada>" & gsKAsociada & "</KAsociada>"
        msPRestamo = msPRestamo & "<Comercial>" & Comercial & "</Comercial>"
        ' Comercial is read as "type-number". Only its first two dash-separated parts, trimmed,
        ' form the lookup key, so "2 - 123 - x" becomes "2-123". The block also needs TDoc, not
        ' only Comercial, to be set.
        If Not Comercial Is Nothing AndAlso Comercial.Contains("-") Then
            Try
                If Not TDoc Is Nothing Then
                    msPRestamo = msPRestamo & "<DATOSCOMERCIAL>"
                    ' Types 1 and 2 go to the natural-person lookup with False; any other type
                    ' goes to the legal-person lookup with True.
                    If Comercial.Split("-")(0).Trim().Equals("1") Or Comercial.Split("-")(0).Trim().Equals("2") Then
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_get_PersonaxIDN(Comercial.Split("-")(0).Trim() & "-" & Comercial.Split("-")(1).Trim(), gsIdLorrinix), False)
                    Else
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneral(Comercial.Split("-")(0).Trim() & "-" & Comercial.Split("-")(1).Trim(), gsIdLorrinix), True)
                    End If
                    msPRestamo = msPRestamo & "</DATOSCOMERCIAL>"
                End If
            Catch ex As Exception
                ' The opening tag is written before the lookup, so a failed lookup still needs
                ' this closing tag; DATOSCOMERCIAL then stays empty but balanced.
                msPRestamo = msPRestamo & "</DATOSCOMERCIAL>"
            End Try
        End If

        msPRestamo = msPRestamo & "<Parametros>" & Parametros & "</Parametros>"
        msPRestamo = msPRestamo & "<PIncorporacion>" & PIncorporacion & "</PIncorporacion>"
        msPRestamo = msPRestamo & "<FechaCreacion>" & FechaCreacion & "</FechaCreacion>"
        msPRestamo = msPRestamo & "<FechaInicial>" & FechaInicial & "</FechaInicial>"
        msPRestamo = msPRestamo & "<FechaDesembolso>" & FechaDesembolso & "</FechaDesembolso>"
        msPRestamo = msPRestamo & "<CapitalSolicitado>" & CapitalSolicitado & "</CapitalSolicitado>"
        msPRestamo = msPRestamo & "<SaldoDesembolsado>" & SaldoDesembolsado & "</SaldoDesembolsado>"
        msPRestamo = msPRestamo & "<Intereses>" & Interes & "</Intereses>"
        ' Converts the monthly rate to an effective annual one, (1 + Interes/100)^12 − 1, as a
        ' fraction rather than a percentage: Interes = 2 gives 1.02^12 − 1 ≈ 0.2682.
        msPRestamo = msPRestamo & "<IntesesEfectivoAnual>" & ((Math.Pow((((Interes / 100) + 1)), 12)) - 1) & "</IntesesEfectivoAnual>"

        xOficinas = oLorrinix.oficinasxIDOficina(gsIdLorrinix, OFCodigo)

        ' OFNombre is written only when the office response has a RESPUESTA/oficinas node carrying
        ' that attribute; otherwise the element is left out, not written empty.
        If Not xOficinas.SelectSingleNode("RESPUESTA/oficinas") Is Nothing AndAlso Not xOficinas.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre") Is Nothing Then
            msPRestamo = msPRestamo & "<OFNombre>" & xOficinas.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre").Value & "</OFNombre>"
        End If
        msPRestamo = msPRestamo & "<Descripcion>" & gsDescripcion & "</Descripcion>"
        msPRestamo = msPRestamo & "<Plazo>" & Plazo & "</Plazo>"

        Try
            If Not TDoc Is Nothing Then
                msPRestamo = msPRestamo & "<DEUDOR>"
                ' TDoc "1" is looked up as a natural person, any other value as a legal person
                ' (with True passed to InnerDatosBasicosXML), keyed by the trimmed "TDoc-NDoc".
                If TDoc.Trim.Equals("1") Then
                    msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_get_PersonaxIDNTrx(TDoc.Trim & "-" & NDoc.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                Else
                    msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx(TDoc.Trim & "-" & NDoc.Trim(), gsIdLorrinix, oCmdEjecutar), True)
                End If
                msPRestamo = msPRestamo & "</DEUDOR>"
            End If
        Catch ex As Exception
            ' A Nothing NDoc or a failed lookup throws after the opening tag was written, so the
            ' catch closes DEUDOR to keep the string balanced.
            msPRestamo = msPRestamo & "</DEUDOR>"
        End Try

        msPRestamo = msPRestamo & "<Tipo>" & IdTipoPrestamo & "</Tipo>"
        msPRestamo = msPRestamo & "<Fecha>" & Format(FechaInicial, "yyyy/MM/dd") & "</Fecha>"
        msPRestamo = msPRestamo & "<Valor>" & CapitalInicial & "</Valor>"

        msPRestamo = msPRestamo & "<SALDOS>"
        ' SALDOS is always written, but its children only when PRSTMSSALDOS is set. That same
        ' check also gates the fields taken from goPSaldos, so goPSaldos is read only when
        ' PRSTMSSALDOS exists.
        If Not PRSTMSSALDOS Is Nothing Then
            msPRestamo = msPRestamo & "<SCAA>" & PRSTMSSALDOS.SCAA & "</SCAA>"
            msPRestamo = msPRestamo & "<SCAI>" & PRSTMSSALDOS.SCAI & "</SCAI>"
            msPRestamo = msPRestamo & "<SCAK>" & PRSTMSSALDOS.SCAK & "</SCAK>"
            msPRestamo = msPRestamo & "<SCAAV>" & PRSTMSSALDOS.SCAAV & "</SCAAV>"
            msPRestamo = msPRestamo & "<IMTOTAL>" & PRSTMSSALDOS.IMTOTAL & "</IMTOTAL>"
            msPRestamo = msPRestamo & "<ISTOTAL>" & PRSTMSSALDOS.ISTOTAL & "</ISTOTAL>"
            msPRestamo = msPRestamo & "<KPAGADO>" & PRSTMSSALDOS.KPAGADO & "</KPAGADO>"
            msPRestamo = msPRestamo & "<IPAGADO>" & PRSTMSSALDOS.IPAGADO & "</IPAGADO>"
            msPRestamo = msPRestamo & "<SPAGADO>" & PRSTMSSALDOS.SPAGADO & "</SPAGADO>"
            msPRestamo = msPRestamo & "<APAGADO>" & PRSTMSSALDOS.APAGADO & "</APAGADO>"
            msPRestamo = msPRestamo & "<AVPAGADO>" & PRSTMSSALDOS.AVPAGADO & "</AVPAGADO>"
            msPRestamo = msPRestamo & "<SCActual>" & PRSTMSSALDOS.SCActual & "</SCActual>"
            msPRestamo = msPRestamo & "<SaldoAFavor>" & goPSaldos.SaldoAFavor & "</SaldoAFavor>"
            msPRestamo = msPRestamo & "<FechaUltimoPago>" & goPSaldos.FechaUltimoPago & "</FechaUltimoPago>"
            msPRestamo = msPRestamo & "<SaldoCapital>" & goPSaldos.SaldoCapital & "</SaldoCapital>"
            msPRestamo = msPRestamo & "<Cvencidas>" & goPSaldos.Cvencidas & "</Cvencidas>"
            msPRestamo = msPRestamo & "<CPagadas>" & goPSaldos.Cpagadas & "</CPagadas>"
            msPRestamo = msPRestamo & "<CPagadasF>" & goPSaldos.CPagadasF & "</CPagadasF>"
            msPRestamo = msPRestamo & "<CActual>" & PRSTMSSALDOS.SaldoCapital & "</CActual>"
        End If
        msPRestamo = msPRestamo & "</SALDOS>"

        mosVConceptosDocument = oLorrinix.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)

        ' CONCEPTOS is written only when the lookup returns a document with a root element;
        ' otherwise the section is omitted entirely.
        If Not mosVConceptosDocument Is Nothing AndAlso Not mosVConceptosDocument.DocumentElement Is Nothing Then
            msPRestamo = msPRestamo & "<CONCEPTOS>"

            ' Each concept node splits the string. Everything accumulated so far is escaped and
            ' moved to msPRestamoListo, the node's own XML is appended unescaped, and msPRestamo
            ' restarts empty. With two nodes, msPRestamoListo becomes escaped(header) + node1 +
            ' node2, and "</CONCEPTOS>" begins the next piece. With no nodes nothing moves, and
            ' the empty CONCEPTOS pair stays in msPRestamo.
            For Each mosVConceptosNode In mosVConceptosDocument.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                msPRestamoListo = msPRestamoListo & reemplazarCaracteresXML(msPRestamo) & mosVConceptosNode.OuterXml
                msPRestamo = ""
            Next
            msPRestamo = msPRestamo & "</CONCEPTOS>"

        End If

        msPRestamo = msPRestamo & "<VCuotaCorriente>"
        msPRestamo = msPRestamo & ValorCuotaCorriente
        msPRestamo = msPRestamo & "</VCuotaCorriente>"
        msPRestamo = msPRestamo & "<VCuotaTotal>"
        msPRestamo = msPRestamo & ValorCuotaTotal
        msPRestamo = msPRestamo & "</VCuotaTotal>"
        ' This CPagadas comes from PRSTMSSALDOS, while the one inside SALDOS comes from goPSaldos,
        ' so the document carries two CPagadas elements at different levels.
        msPRestamo = msPRestamo & "<CPagadas>"
        If Not PRSTMSSALDOS Is Nothing Then
            msPRestamo = msPRestamo & PRSTMSSALDOS.Cpagadas
        End If

        msPRestamo = msPRestamo & "</CPagadas>"

        msPRestamo = msPRestamo & "<TInt>"
        If Not PRSTMSSALDOS Is Nothing Then
            msPRestamo = msPRestamo & PRSTMSSALDOS.InteresesCapital
        End If
        msPRestamo = msPRestamo & "</TInt>"
        ' Cuatro is 0.4% of CapitalInicial: a capital of 1,000,000 gives 4000.
        msPRestamo = msPRestamo & "<Cuatro>" & CapitalInicial * 0.004 & "</Cuatro>"
        msPRestamo = msPRestamo & "<DiasIncorporacion>" & DiasIncorporacion & "</DiasIncorporacion>"
        msPRestamo = msPRestamo & "<MetodoIncorporacion>" & MetodoIncorporacion & "</MetodoIncorporacion>"
        msPRestamo = msPRestamo & "<TDOC>" & TDoc & "</TDOC>"
        msPRestamo = msPRestamo & "<NDOC>" & NDoc & "</NDOC>"


        Dim _VAdmin As Decimal = 0
        Dim _PCargos As String = "<PRESTAMOSCARGOS>"

        For Each mPCargos As PrisaDex.PrestamosCargos In oPrestamosCargos
            ' Only charges with FinIncluido = 1 add to VAdmin, but every charge gets a CARGO
            ' element. With charges of 100 (FinIncluido 1) and 50 (FinIncluido 0), VAdmin is 100
            ' and two CARGO elements are written.
            If (mPCargos.FinIncluido = 1) Then
                _VAdmin += mPCargos.Valor
            End If

            ' Attribute values here are delimited by single quotes, so an apostrophe in Nombre is
            ' written as &apos; to keep it from ending the NOMBRE value early.
            _PCargos = _PCargos & "<CARGO TIPOCARGO='" & mPCargos.TipoCargo & "' NOMBRE='" & Replace(mPCargos.Nombre, "'", "&apos;") & "' VALOR='" & mPCargos.Valor & "' METODO='" & mPCargos.Metodo & "' FININCLUIDO='" & mPCargos.FinIncluido & "' CUENTA='" & mPCargos.Cuenta & "' />"
        Next
        _PCargos = _PCargos & "</PRESTAMOSCARGOS>"

        msPRestamo = msPRestamo & "<VAdmin>" & _VAdmin & "</VAdmin>"
        msPRestamo = msPRestamo & _PCargos


        ' OFCodigo is written a second time, so the header holds two OFCodigo elements with the
        ' same value.
        msPRestamo = msPRestamo & "<OFCodigo>" & OFCodigo & "</OFCodigo>"


        msPRestamo = msPRestamo & "<ORIGEN>"
        Dim xmlEmpresa As XmlDocument = New XmlDocument()
        Dim as_emp As String = ""
        Dim as_repre As String = ""
        Dim nodeEmpresa As XmlNode = xmlEmpresa.SelectSingleNode("/RESPUESTA/lorrinix")
        If Not nodeEmpresa Is Nothing Then
            as_emp = nodeEmpresa.Attributes("IUEmpresa").Value
            as_repre = nodeEmpresa.Attributes("IURepresentante").Value
        End If

        msPRestamo = msPRestamo & "<Empresa>"
        ' Company and representative are looked up with the fixed type prefixes "3-" and "1-".
        ' Each lookup has its own empty catch, so a failure leaves that element empty while its
        ' tags stay balanced.
        Try
            msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx("3-" & as_emp.Trim, gsIdLorrinix, oCmdEjecutar), False)
        Catch ex As Exception
        End Try
        msPRestamo = msPRestamo & "</Empresa>"
        msPRestamo = msPRestamo & "<Representante>"
        Try
            msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaNGeneralTrx("1-" & as_repre.Trim, gsIdLorrinix, oCmdEjecutar), False)
        Catch ex As Exception
        End Try
        msPRestamo = msPRestamo & "</Representante>"
        msPRestamo = msPRestamo & "</ORIGEN>"

        ' Snapshot taken before the Solidarios block. Any exception inside the block restores this
        ' text, which drops SOLIDARIOS, COMERCIAL, UACTIVO and FONDEADOR together so no half-open
        ' tag survives. All four sections are also written only when Solidarios is non-empty.
        Dim msPRestamoPrevio As String = msPRestamo
        Try
            If Not Solidarios = "" Then
                osLibranzas.LoadXml(Solidarios)
                If Not osLibranzas Is Nothing Then
                    ossLibranzasNodes = osLibranzas.SelectNodes("/SOLIDARIOS/Row")
                    msPRestamo = msPRestamo & "<SOLIDARIOS>"
                    For Each ossLibranzasNode In ossLibranzasNodes
                        msPRestamo = msPRestamo & "<Row>"
                        ' Each Row needs TipoDoc, Documento and Tipo children; a missing one makes
                        ' SelectSingleNode return Nothing and the member access throw, rolling
                        ' back the whole block. TipoDoc "1" is a natural person, anything else a
                        ' legal one.
                        If ossLibranzasNode.SelectSingleNode("TipoDoc").InnerText.Equals("1") Then
                            msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_get_PersonaxIDNTrx(ossLibranzasNode.SelectSingleNode("TipoDoc").InnerText.Trim & "-" & ossLibranzasNode.SelectSingleNode("Documento").InnerText.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                        Else
                            msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx(ossLibranzasNode.SelectSingleNode("TipoDoc").InnerText.Trim & "-" & ossLibranzasNode.SelectSingleNode("Documento").InnerText.Trim(), gsIdLorrinix, oCmdEjecutar), True)
                        End If
                        msPRestamo = msPRestamo & "<Tipo>" & ossLibranzasNode.SelectSingleNode("Tipo").InnerText.Trim() & "</Tipo>"
                        msPRestamo = msPRestamo & "</Row>"
                    Next
                    msPRestamo = msPRestamo & "</SOLIDARIOS>"
                End If
                msPRestamo = msPRestamo & "<COMERCIAL>"
                ' "" and "-" are skipped. Unlike the header block, the full trimmed Comercial is
                ' the key here, and only type "1" counts as natural, so type "2" goes to the
                ' legal-person lookup.
                If Not Comercial = "" AndAlso Not Comercial = "-" Then
                    If Comercial.Split("-").GetValue(0).Equals("1") Then
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaNGeneralTrx(Comercial.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                    Else
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx(Comercial.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                    End If
                End If
                msPRestamo = msPRestamo & "</COMERCIAL>"
                msPRestamo = msPRestamo & "<UACTIVO>"
                If Not sTDUsuarioActivo Is Nothing Then
                    If sTDUsuarioActivo.Equals("1") Then
                        ' sNDUsuarioActivo must be set whenever sTDUsuarioActivo is; a Nothing
                        ' number throws on Trim and triggers the rollback.
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaNGeneralTrx(sTDUsuarioActivo.Trim() & "-" & sNDUsuarioActivo.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                    Else
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx(sTDUsuarioActivo.Trim() & "-" & sNDUsuarioActivo.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                    End If
                End If
                msPRestamo = msPRestamo & "</UACTIVO>"
                msPRestamo = msPRestamo & "<FONDEADOR>"
                msPRestamo = msPRestamo & "<EMPRESA>"
                Dim msInnerFondeador As String
                Dim Presentante As XmlDocument = New XmlDocument
                ' Both funder fields must be non-empty. VB string comparison treats Nothing like
                ' "", so a missing value skips the lookup instead of throwing.
                If gsTDocFondeador <> "" And gsNDocFondeador <> "" Then
                    If gsTDocFondeador.Equals("1") Then
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_getPersonaNGeneralTrx(gsTDocFondeador.Trim() & "-" & gsNDocFondeador.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                    Else
                        msInnerFondeador = InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx(gsTDocFondeador.Trim() & "-" & gsNDocFondeador.Trim(), gsIdLorrinix, oCmdEjecutar), True)
                        msPRestamo = msPRestamo & msInnerFondeador
                    End If
                End If
                msPRestamo = msPRestamo & "</EMPRESA>"

                ' msInnerFondeador is assigned only in the legal-person branch. When it stays
                ' Nothing, VB compares it as "", so the test is False and the representative
                ' lookup runs only for a legal-person funder.
                If msInnerFondeador <> String.Empty Then
                    ' The fragment is wrapped in a PNatural root because it may hold several
                    ' sibling elements; if it is not well-formed, LoadXml throws and the block
                    ' rolls back. NDocRL is expected whenever TDocRL is non-empty.
                    Presentante.LoadXml("<PNatural>" & msInnerFondeador & "</PNatural>")
                    If Not Presentante.DocumentElement.SelectSingleNode("TDocRL") Is Nothing AndAlso Presentante.DocumentElement.SelectSingleNode("TDocRL").InnerText <> String.Empty Then
                        msPRestamo = msPRestamo & "<REPRESENTANTE>"
                        msPRestamo = msPRestamo & InnerDatosBasicosXML(oLorrinix.empresa_get_PersonaxIDNTrx(Presentante.DocumentElement.SelectSingleNode("TDocRL").InnerText.Trim() & "-" & Presentante.DocumentElement.SelectSingleNode("NDocRL").InnerText.Trim(), gsIdLorrinix, oCmdEjecutar), False)
                        msPRestamo = msPRestamo & "</REPRESENTANTE>"
                    End If
                End If
                msPRestamo = msPRestamo & "</FONDEADOR>"

            End If
        Catch ex As Exception
            msPRestamo = msPRestamoPrevio
        End Try
        msPRestamo = msPRestamo & "</ENCABEZADO>"

        Dim sRutaxStorage As String = String.Empty
        ' Path of the spreadsheet note file inside storage, under the folder given by
        ' gsIdLorrinix.
        Dim sxRuta As String = "Notas\" + gsIdLorrinix.Trim() + "\" + sNomDeudor.Trim() + ".Xml"

        ' The spreadsheet is read only when storage reports the file exists. If getXML then
        ' returns Nothing, none of ADICIONALES, CALCULOS, TITULOS or PRESENTACION is written,
        ' whereas a missing file still yields a PRESENTACION section.
        If (aoStorage.existe(sxRuta, sRutaxStorage)) Then
            osLibranzas = aoStorage.getXML(sxRuta, sRutaxStorage)
            If Not osLibranzas Is Nothing Then
                ' The workbook elements live in the SpreadsheetML namespace, so each XPath below
                ' needs the ss prefix mapped through this manager.
                Dim nsmX As XmlNamespaceManager = New XmlNamespaceManager(osLibranzas.NameTable)
                nsmX.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")

                ossLibranzasNodes = osLibranzas.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Adicionales']/ss:Table/ss:Row", nsmX)
                msPRestamo = msPRestamo & "<ADICIONALES>"
                ' A row's first cell text is the name and its second the value. A cell with no
                ' child makes InnerText throw, which is caught and keeps whatever was read before.
                ' Rows named CAMPO or empty open a new numbered ADICIONAL group and close the
                ' previous one. Rows CAMPO, A, B, CAMPO, C give Indice 1 holding A and B and
                ' Indice 2 holding C; data rows before the first CAMPO sit directly under
                ' ADICIONALES.
                For Each ossLibranzasNode In ossLibranzasNodes
                    sNomDeudor = ""
                    sValoresAdicionales = ""
                    Try
                        If Not ossLibranzasNode.ChildNodes(0) Is Nothing Then
                            sNomDeudor = ossLibranzasNode.ChildNodes(0).ChildNodes(0).InnerText
                        End If
                        If Not ossLibranzasNode.ChildNodes(1) Is Nothing Then
                            sValoresAdicionales = ossLibranzasNode.ChildNodes(1).ChildNodes(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    If (sNomDeudor = "CAMPO" Or sNomDeudor = "") Then
                        If (fNumCuota > 0) Then
                            msPRestamo = msPRestamo & "</ADICIONAL>"
                        End If

                        fNumCuota = fNumCuota + 1
                        msPRestamo = msPRestamo & "<ADICIONAL" & " Indice=" & Chr(34) & fNumCuota & Chr(34) & ">"
                    Else
                        msPRestamo = msPRestamo & "<row Descripcion=" & Chr(34) & sNomDeudor & Chr(34) & " Valor=" & Chr(34) & sValoresAdicionales & Chr(34) & " />"
                    End If
                Next
                ' Closes the last open group; fNumCuota counts the groups opened and is positive
                ' only when at least one was.
                If (ossLibranzasNodes.Count > 0) And (fNumCuota > 0) Then
                    msPRestamo = msPRestamo & "</ADICIONAL>"
                End If
                msPRestamo = msPRestamo & "</ADICIONALES>"

                Dim fNumFila As Integer
                fNumFila = 0
                Dim fNum1 As Integer

                'Calculos
                ossLibranzasNodes = osLibranzas.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Calculos']/ss:Table/ss:Row", nsmX)

                If ossLibranzasNodes.Count > 0 Then
                    msPRestamo = msPRestamo & "<CALCULOS>"
                    ' Cells are numbered by position as C1, C2 and so on. The row is appended only
                    ' after all its cells are read, so a cell with no child drops the whole row
                    ' rather than writing part of it.
                    For Each ossLibranzasNode In ossLibranzasNodes
                        Try
                            Dim sLinea = "<Row "
                            For fNum1 = 0 To ossLibranzasNode.ChildNodes.Count - 1
                                sLinea = sLinea & " C" & (fNum1 + 1) & "=""" & ossLibranzasNode.ChildNodes(fNum1).ChildNodes(0).InnerText & """ "
                            Next
                            sLinea = sLinea & " />"
                            msPRestamo = msPRestamo & sLinea
                        Catch ex As Exception
                        End Try

                    Next
                    msPRestamo = msPRestamo & "</CALCULOS>"
                End If


                'Titulos
                ossLibranzasNodes = osLibranzas.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row", nsmX)

                If ossLibranzasNodes.Count > 0 Then
                    msPRestamo = msPRestamo & "<TITULOS>"
                    ' The first row's cell count sets the width; shorter rows are padded with
                    ' empty C attributes up to it, and longer rows are not cut.
                    Dim fNumColumnas As Integer = ossLibranzasNodes(0).ChildNodes.Count
                    Dim fNum2 As Integer
                    For Each ossLibranzasNode In ossLibranzasNodes
                        Try

                            Dim sLinea = "<Row "
                            fNum2 = 0
                            For fNum1 = 0 To ossLibranzasNode.ChildNodes.Count - 1
                                ' ss:Index gives the 1-based column of a cell that follows skipped
                                ' ones, and empty attributes fill the gap. With a plain first cell
                                ' and then a cell with ss:Index 4, fNum2 is 1 after the first
                                ' cell, C2 and C3 are filled empty, and the value goes to C4.
                                ' GetNamedItem matches the qualified name, so the file must use
                                ' the ss prefix literally.
                                If Not ossLibranzasNode.ChildNodes(fNum1).Attributes.GetNamedItem("ss:Index") Is Nothing Then
                                    For fNum As Integer = fNum2 To (ossLibranzasNode.ChildNodes(fNum1).Attributes.GetNamedItem("ss:Index").Value - 2)
                                        sLinea = sLinea & " C" & (fNum2 + 1) & "=""" & """ "
                                        fNum2 = fNum2 + 1
                                    Next
                                    ' Unlike CALCULOS, a cell without a child writes an empty
                                    ' attribute here instead of failing the row.
                                    If Not ossLibranzasNode.ChildNodes(fNum1).ChildNodes(0) Is Nothing Then
                                        sLinea = sLinea & " C" & (fNum2 + 1) & "=""" & ossLibranzasNode.ChildNodes(fNum1).ChildNodes(0).InnerText & """ "
                                    Else
                                        sLinea = sLinea & " C" & (fNum2 + 1) & "=""" & """ "
                                    End If
                                Else
                                    If Not ossLibranzasNode.ChildNodes(fNum1).ChildNodes(0) Is Nothing Then
                                        sLinea = sLinea & " C" & (fNum2 + 1) & "=""" & ossLibranzasNode.ChildNodes(fNum1).ChildNodes(0).InnerText & """ "
                                    Else
                                        sLinea = sLinea & " C" & (fNum2 + 1) & "=""" & """ "
                                    End If
                                End If
                                fNum2 = fNum2 + 1
                            Next
                            For fNum As Integer = fNum2 To (fNumColumnas - 1)
                                sLinea = sLinea & " C" & (fNum + 1) & "=""" & """ "
                            Next

                            sLinea = sLinea & " />"
                            msPRestamo = msPRestamo & sLinea
                        Catch ex As Exception
                        End Try

                    Next
                    msPRestamo = msPRestamo & "</TITULOS>"
                End If

                'Datos de Presentacion
                ossLibranzasNodes = osLibranzas.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table/ss:Row", nsmX)
                msPRestamo = msPRestamo & "<PRESENTACION>"
                For Each ossLibranzasNode In ossLibranzasNodes
                    sNomDeudor = ""
                    sValoresAdicionales = ""
                    Try
                        If Not ossLibranzasNode.ChildNodes(0) Is Nothing Then
                            sNomDeudor = ossLibranzasNode.ChildNodes(0).ChildNodes(0).InnerText
                        End If
                        If Not ossLibranzasNode.ChildNodes(1) Is Nothing Then
                            sValoresAdicionales = ossLibranzasNode.ChildNodes(1).ChildNodes(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try
                    ' In PRESENTACION, CAMPO and empty rows are skipped rather than opening
                    ' groups; only name/value rows are written.
                    If sNomDeudor = "CAMPO" Or sNomDeudor = "" Then
                    Else
                        msPRestamo = msPRestamo & "<row Descripcion=" & Chr(34) & sNomDeudor & Chr(34) & " Valor=" & Chr(34) & sValoresAdicionales & Chr(34) & " />"
                    End If
                Next
                ' Observ1 and Observ2 become extra rows named PObservacion1 and PObservacion2 when
                ' nodeEmpresa carries them; the same rows are written in the branch for a missing
                ' file.
                If Not nodeEmpresa Is Nothing Then
                    If Not nodeEmpresa.Attributes("Observ1") Is Nothing Then
                        msPRestamo = msPRestamo & "<row Descripcion=" & Chr(34) & "PObservacion1" & Chr(34) & " Valor=" & Chr(34) & Trim(nodeEmpresa.Attributes("Observ1").InnerText) & Chr(34) & " />"
                    End If
                    If Not nodeEmpresa.Attributes("Observ2") Is Nothing Then
                        msPRestamo = msPRestamo & "<row Descripcion=" & Chr(34) & "PObservacion2" & Chr(34) & " Valor=" & Chr(34) & Trim(nodeEmpresa.Attributes("Observ2").InnerText) & Chr(34) & " />"
                    End If

                End If
                msPRestamo = msPRestamo & "</PRESENTACION>"
            End If
        Else
            msPRestamo = msPRestamo & "<PRESENTACION>"
            If Not nodeEmpresa Is Nothing Then
                If Not nodeEmpresa.Attributes("Observ1") Is Nothing Then
                    msPRestamo = msPRestamo & "<row Descripcion=" & Chr(34) & "PObservacion1" & Chr(34) & " Valor=" & Chr(34) & Trim(nodeEmpresa.Attributes("Observ1").InnerText) & Chr(34) & " />"
                End If
                If Not nodeEmpresa.Attributes("Observ2") Is Nothing Then
                    msPRestamo = msPRestamo & "<row Descripcion=" & Chr(34) & "PObservacion2" & Chr(34) & " Valor=" & Chr(34) & Trim(nodeEmpresa.Attributes("Observ2").InnerText) & Chr(34) & " />"
                End If
            End If
            msPRestamo = msPRestamo & "</PRESENTACION>"
        End If

        Try
            ' The whole right-hand side is evaluated before the assignment. If gxPagos or its root
            ' is Nothing, the exception leaves msPRestamo unchanged and no Pagos element is
            ' written.
            msPRestamo = msPRestamo & "<Pagos>" & gxPagos.DocumentElement.InnerXml() & "</Pagos>"
        Catch ex As Exception
        End Try

        msPRestamo = msPRestamo & "</PRESTAMO>"
        ' The string is built by plain concatenation, so values reach the parser as they are
        ' except for what reemplazarCaracteresXML changes; the concepts, already escaped, are kept
        ' as they are. An apostrophe in a charge name is written as &apos;, which the replacement
        ' turns into &amp;apos;, so it is put back. LoadXml throws on text that is not
        ' well-formed, and then no trace is written.
        osDPrestamo.LoadXml((msPRestamoListo & reemplazarCaracteresXML(msPRestamo)).Replace("&amp;apos;", "&apos;"))
        ' The parsed document is written to a fixed trace path in storage before being returned.
        aoStorage.putXML(osDPrestamo, "Trace\CLAGPrestTraerPlan.xml", msValorArchivo)

        Return osDPrestamo

    End Function

#End Region

End Class
