' Assembles one loan's full record as an XmlDocument by joining XML text. The record holds a
' header (ENCABEZADO) with the loan's fields, balances, concepts and charges, and the people
' involved, each fetched through a FRNKatios instance and rendered by InnerDatosBasicosXML. After
' the header come additional fields, sale data, the value at the last payment date, sheets read
' from a spreadsheet document in storage, and scheduled payments. Text is built in two buffers:
' pending text goes through reemplazarCaracteresXML, while fragments copied from other documents
' are appended verbatim, so when the buffer is flushed decides what gets escaped. Loaded
' additionals, sale data and the sale project are kept in class fields, so later calls reuse them.
Imports PrisaDex
Imports ElraZo
Imports System.Net.Mail
Imports System.Xml

Imports System.Math
Imports System.Data.SqlClient

Imports System.Xml.Serialization


Partial Public Class PRSTSM


#Region "Padre"

#Region "XML"
    Public Function TraerPlanXML(Optional ByVal isTraerCuotasPagar As Boolean = False) As XmlDocument

        Dim oXML As New XmlDocument

        Dim sCond As String
        Dim Cuotas As String
        Dim xPagos As String = ""

        Dim sIdPrestamo As String

        ' Descripcion is forced to a non-null string because it is written into Nombre and later
        ' trimmed to build the storage path of the presentation document, where Trim on Nothing
        ' would throw.
        If Descripcion Is Nothing Then Descripcion = ""

        Select Case IdTipoPrestamo
            Case "PFIJA", "Cuota Fija", "CFIJA", "FIJA", "PAVAL", "PFIJASEG", _
                "PCVTFIM", "CCVTFIM", "CVTFIM", "PCVTFIV", "CCVTFIV", "CVTFIV", "PCVTFIA", "CCVTFIA", "CVTFIA"


            Case Else
                Cuotas = "<CUOTAS><Cuota Numero=""1"" Fecha=""2009/01/01"" Capital= ""0"" Interes= ""0"" Saldo= ""0"" P=""OK""/></CUOTAS>"
        End Select

        ' sCont holds text still to be escaped; sContListo holds finished text. Whenever a
        ' verbatim fragment from another document is added, the pending sCont is escaped into
        ' sContListo first and then cleared, so the fragment itself is never escaped twice.
        Dim sCont As String = ""
        Dim sContListo As String = ""
        Dim sContCargos As String = ""

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''             ADICIONAL            '''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim spageIndice As Integer = 0
        Dim sCPagina As Integer
        Dim sQPagina As New XmlDocument
        Dim sWTemp As String = ""

        Dim sRdr As XmlNode

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''             ADICIONAL            '''''''''''''''''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim sFond As New XmlDocument
        Dim sConsul As String
        ' The single lookup object is bound to gsIdKatios and serves every person, office,
        ' concept, configuration, additional and sale query below.
        Dim oKatios As New FRNKatios(gsIdKatios)
        Dim oConceptos As New XmlDocument

        sCont = "<PRESTAMO>" & _
                "<ENCABEZADO>"

        ' The storage URL is written with a trailing slash appended.
        sCont = sCont & "<Site>" & UrlStorage & "/</Site>"
        sCont = sCont & "<Condiciones>" & gsCondiciones & "</Condiciones>"
        sCont = sCont & "<Carpeta>" & gsIdKatios.Trim & "</Carpeta>"
        sCont = sCont & "<FREP>" & Format(Now(), "yyyy/MM/dd HH:mmm:ss") & "</FREP>"


        sCont = sCont & "<Producto>" & Producto & "</Producto>"
        sCont = sCont & "<Ctivo>" & Ctivo & "</Ctivo>"
        sCont = sCont & "<IdPrestamo>" & IdPrestamo & "</IdPrestamo>"
        sCont = sCont & "<IdEstado>" & IdEstado & "</IdEstado>"
        sCont = sCont & "<estadopago>" & EstadoPago & "</estadopago>"

        sCont = sCont & "<DiasVencidos>" & DiasVencidos & "</DiasVencidos>"
        sCont = sCont & "<Nombre>" & Descripcion & "</Nombre>"

        sCont = sCont & "<EdadMora>" & EdadMora & "</EdadMora>"

        sCont = sCont & "<Empresa>" & gsEmpresa & "</Empresa>"
        sCont = sCont & "<Asociado1>" & Asociado1 & "</Asociado1>"
        sCont = sCont & "<Asociado2>" & Asociado2 & "</Asociado2>"
        sCont = sCont & "<Asociado3>" & Asociado3 & "</Asociado3>"
        sCont = sCont & "<TDocPagaduria>" & TDocPagaduria & "</TDocPagaduria>"
        sCont = sCont & "<NDocPagaduria>" & NDocPagaduria & "</NDocPagaduria>"
        ' INICIO PAGADURIA
        Dim oPagaduria As New XmlDocument
        Dim sPagaduria As String = ""
        sCont = sCont & "<Pagaduria>" & sPagaduria & "</Pagaduria>"
        ' FIN PAGADURIA
        sCont = sCont & "<TDocFondeador>" & TDocFondeador & "</TDocFondeador>"
        sCont = sCont & "<NDocFondeador>" & NDocFondeador & "</NDocFondeador>"

        sCont = sCont & "<Solicitud>" & Solicitud & "</Solicitud>"
        sCont = sCont & "<PIncorporacion>" & PIncorporacion & "</PIncorporacion>"
        sCont = sCont & "<SubEstado>" & SubEstado & "</SubEstado>"
        sCont = sCont & "<SubEstadoPR>" & SubEstadoPR & "</SubEstadoPR>"
        sCont = sCont & "<PGCodigo>" & PGCodigo & "</PGCodigo>"
        sCont = sCont & "<OFCodigo>" & OFCodigo & "</OFCodigo>"
        sCont = sCont & "<KAsociada>" & gsKAsociada & "</KAsociada>"


        sCont = sCont & "<Comercial>" & Comercial & "</Comercial>"
        ' Comercial is read as "type-document". Only the first two pieces of the split are used,
        ' trimmed and rejoined into the lookup key. The whole block runs only when TDoc is also
        ' set.
        If Not Comercial Is Nothing AndAlso Comercial.Contains("-") Then
            Try
                If Not TDoc Is Nothing Then

                    sCont = sCont & "<DATOSCOMERCIAL>"
                    ' Types "1" and "2" are looked up as persons by identification and rendered
                    ' with False; any other type goes through the legal-entity lookup and is
                    ' rendered with True. For example, " 2 - 555 " becomes the key "2-555".
                    If Comercial.Split("-")(0).Trim.Equals("1") Or Comercial.Split("-")(0).Trim.Equals("2") Then
                        sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_get_PersonaxIDN(Comercial.Split("-")(0).Trim & "-" & Comercial.Split("-")(1).Trim, gsIdKatios), False)
                    Else
                        sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaJGeneral(Comercial.Split("-")(0).Trim & "-" & Comercial.Split("-")(1).Trim, gsIdKatios), True)
                    End If
                    sCont = sCont & "</DATOSCOMERCIAL>"
                End If
            Catch ex As Exception
                ' On a failed lookup the closing tag is still written, so whatever opening text
                ' was already appended gets a matching end.
                sCont = sCont & "</DATOSCOMERCIAL>"
            End Try
        End If
        sCont = sCont & "<IdCuentaOrden>" & IdCuentaOrden & "</IdCuentaOrden>"

        sCont = sCont & "<TAmortizacion>" & TipoAmortizacion & "</TAmortizacion>"
        sCont = sCont & "<SaldoDesembolsado>" & SaldoDesembolsado & "</SaldoDesembolsado>"

        ' Both company document fields are written only when both are non-blank. If either one is
        ' blank, both properties are reset to empty strings as a side effect. When either is
        ' Nothing, nothing is written or changed.
        If Not TDocEmpresa Is Nothing AndAlso Not NDocEmpresa Is Nothing Then
            If Not TDocEmpresa.Trim.Equals(String.Empty) AndAlso Not NDocEmpresa.Trim.Equals(String.Empty) Then
                sCont = sCont & "<TDocEmpresa>" & TDocEmpresa & "</TDocEmpresa>"
                sCont = sCont & "<NDocEmpresa>" & NDocEmpresa & "</NDocEmpresa>"
            Else
                TDocEmpresa = String.Empty
                NDocEmpresa = String.Empty
            End If
        End If


        ' Inserta el nombre de la Pagaduria del prestamo

        Dim xMinimas As New XmlDocument
        Dim bMinimo As Boolean = False

        ' PGNombre resolution order: gsPagaduria when it is non-blank. Otherwise the name is
        ' looked up by Ctivo and IdKatios; that lookup runs twice when it returns a value.
        ' Otherwise the element is empty. When gsPagaduria is Nothing, no lookup is made at all.
        If Not gsPagaduria Is Nothing Then
            If Not gsPagaduria.Trim = "" Then
                sCont = sCont & "<PGNombre>" & gsPagaduria & "</PGNombre>"
            ElseIf Not oKatios.get_NombrePagaduria(Ctivo, IdKatios) = "" Then
                sCont = sCont & "<PGNombre>" & oKatios.get_NombrePagaduria(Ctivo, IdKatios) & "</PGNombre>"
            Else
                sCont = sCont & "<PGNombre></PGNombre>"
            End If
        Else
            sCont = sCont & "<PGNombre></PGNombre>"
        End If

        '******* METODOLOGIA DE PAGO**********
        If Not giMetodologiaPagoFond = -1 Then
            sCont = sCont & "<MetodologiaPagoFond>" & giMetodologiaPagoFond & "</MetodologiaPagoFond>"
        Else
            sCont = sCont & "<MetodologiaPagoFond>-1</MetodologiaPagoFond>"
        End If

        ' A Nothing collection account still yields an empty element, so the tag is always
        ' present.
        If Not gsCuentaRecaudoFond Is Nothing Then
            sCont = sCont & "<CuentaRecaudoFond>" & gsCuentaRecaudoFond & "</CuentaRecaudoFond>"
        Else
            sCont = sCont & "<CuentaRecaudoFond></CuentaRecaudoFond>"
        End If
        '*******FIN METODOLOGIA DE PAGO*****

        sCont = sCont & "<Parametros>" & Parametros & "</Parametros>"

        ' Each date is written only when it was set, meaning it differs from Date.MinValue. Its
        ' text comes from the default Date-to-string conversion, so the format follows the current
        ' culture.
        If Not FechaCreacion.Equals(Date.MinValue) Then
            sCont = sCont & "<FechaCreacion>" & FechaCreacion & "</FechaCreacion>"
        End If
        If Not FechaInicial.Equals(Date.MinValue) Then
            sCont = sCont & "<FechaInicial>" & FechaInicial & "</FechaInicial>"
        End If
        If Not FechaDesembolso.Equals(Date.MinValue) Then
            sCont = sCont & "<FechaDesembolso>" & FechaDesembolso & "</FechaDesembolso>"
        End If
        sCont = sCont & "<CapitalSolicitado>" & CapitalSolicitado & "</CapitalSolicitado>"

        If Not goPSaldos Is Nothing Then
            ' The nominal value counts only the installments still unpaid. For example, a total
            ' installment of 100, Plazo 12 and 4 paid give 100*(12-4) = 800; with CapitalInicial
            ' 700, InteresesT is 100. Without goPSaldos, all 12 installments count, giving 1200
            ' and 500.
            sCont = sCont & "<VNominal>" & ValorCuotaTotal * (Plazo - goPSaldos.Cpagadas) & "</VNominal>"
            sCont = sCont & "<InteresesT>" & (ValorCuotaTotal * (Plazo - goPSaldos.Cpagadas)) - CapitalInicial & "</InteresesT>"
        Else
            sCont = sCont & "<VNominal>" & ValorCuotaTotal * Plazo & "</VNominal>"
            sCont = sCont & "<InteresesT>" & (ValorCuotaTotal * Plazo) - CapitalInicial & "</InteresesT>"
        End If

        sCont = sCont & "<Intereses>" & Interes & "</Intereses>"
        ' This compounds the monthly rate over twelve periods and returns a fraction, not a
        ' percentage. For example, Interes 1 gives 1.01^12 - 1 ≈ 0.1268.
        sCont = sCont & "<IntesesEfectivoAnual>" & ((1 + Interes / 100) ^ 12 - 1) & "</IntesesEfectivoAnual>"

        Dim aXML As New XmlDocument

        ' The office name is added only when the response has a RESPUESTA/oficinas node carrying
        ' an OFNombre attribute; otherwise the element is left out.
        aXML = oKatios.oficinasxIDOficina(gsIdKatios, OFCodigo)
        If Not aXML.SelectSingleNode("RESPUESTA/oficinas") Is Nothing AndAlso Not aXML.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre") Is Nothing Then
            sCont = sCont & "<OFNombre>" & aXML.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre").Value & "</OFNombre>"
        End If


        sCont = sCont & "<Descripcion>" & gsDescripcion & "</Descripcion>"
        sCont = sCont & "<Plazo>" & Plazo & "</Plazo>"
        sCont = sCont & "<IdProyectoVenta>" & gdIdProyectoVenta & "</IdProyectoVenta>"

        ' DEUDOR follows the same type rule as the commercial block, with the key built as
        ' "TDoc-NDoc" from trimmed values. When TDoc is Nothing, no DEUDOR element is written.
        Try
            If Not TDoc Is Nothing Then
                sCont = sCont & "<DEUDOR>"
                If TDoc.Trim.Equals("1") Or TDoc.Trim.Equals("2") Then
                    sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_get_PersonaxIDN(TDoc.Trim & "-" & NDoc.Trim, gsIdKatios), False)
                Else
                    sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaJGeneral(TDoc.Trim & "-" & NDoc.Trim, gsIdKatios), True)
                End If
                sCont = sCont & "</DEUDOR>"
            End If
        Catch ex As Exception
            sCont = sCont & "</DEUDOR>"
        End Try


        sCont = sCont & "<Tipo>" & IdTipoPrestamo & "</Tipo>"
        ' Unlike the dates above, Fecha is always written in yyyy/MM/dd form, even when
        ' FechaInicial was never set.
        sCont = sCont & "<Fecha>" & Format(FechaInicial, "yyyy/MM/dd") & "</Fecha>"
        sCont = sCont & "<Valor>" & CapitalInicial & "</Valor>"

        sCont = sCont & "<SALDOS>"


        ' The balances block reads from two objects: PRSTMSSALDOS for the accumulated figures and
        ' CActual, and goPSaldos for the balance in favor, last payment, capital balance and
        ' installment counters. When PRSTMSSALDOS is Nothing, SALDOS is written empty.
        If Not PRSTMSSALDOS Is Nothing Then
            sCont = sCont & "<SCAA>" & PRSTMSSALDOS.SCAA & "</SCAA>"
            sCont = sCont & "<SCAI>" & PRSTMSSALDOS.SCAI & "</SCAI>"
            sCont = sCont & "<SCAK>" & PRSTMSSALDOS.SCAK & "</SCAK>"
            sCont = sCont & "<SCAS>" & PRSTMSSALDOS.SCAS & "</SCAS>"
            sCont = sCont & "<SCAAV>" & PRSTMSSALDOS.SCAAV & "</SCAAV>"
            sCont = sCont & "<IMTOTAL>" & PRSTMSSALDOS.IMTOTAL & "</IMTOTAL>"
            sCont = sCont & "<ISTOTAL>" & PRSTMSSALDOS.ISTOTAL & "</ISTOTAL>"
            sCont = sCont & "<KPAGADO>" & PRSTMSSALDOS.KPAGADO & "</KPAGADO>"
            sCont = sCont & "<IPAGADO>" & PRSTMSSALDOS.IPAGADO & "</IPAGADO>"
            sCont = sCont & "<SPAGADO>" & PRSTMSSALDOS.SPAGADO & "</SPAGADO>"
            sCont = sCont & "<APAGADO>" & PRSTMSSALDOS.APAGADO & "</APAGADO>"
            sCont = sCont & "<AVPAGADO>" & PRSTMSSALDOS.AVPAGADO & "</AVPAGADO>"
            sCont = sCont & "<SCActual>" & PRSTMSSALDOS.SCActual & "</SCActual>"

            sCont = sCont & "<SaldoAFavor>" & goPSaldos.SaldoAFavor & "</SaldoAFavor>"
            ' The last payment date is omitted while it still holds Date.MinValue.
            If Not goPSaldos.FechaUltimoPago.Equals(Date.MinValue) Then
                sCont = sCont & "<FechaUltimoPago>" & goPSaldos.FechaUltimoPago & "</FechaUltimoPago>"
            End If
            sCont = sCont & "<SaldoCapital>" & goPSaldos.SaldoCapital & "</SaldoCapital>"
            sCont = sCont & "<Cvencidas>" & goPSaldos.Cvencidas & "</Cvencidas>"
            sCont = sCont & "<Cpagadas>" & goPSaldos.Cpagadas & "</Cpagadas>"
            sCont = sCont & "<Ccausadas>" & goPSaldos.Ccausadas & "</Ccausadas>"
            sCont = sCont & "<CActual>" & PRSTMSSALDOS.SaldoCapital & "</CActual>"


            sCont = sCont & "<SaldoTitulos>" & PRSTMSSALDOS.SaldoTitulos & "</SaldoTitulos>"
            sCont = sCont & "<CPagadasF>" & PRSTMSSALDOS.CPagadasF & "</CPagadasF>"
            sCont = sCont & "<SKFondeador>" & PRSTMSSALDOS.SKFondeador & "</SKFondeador>"

        End If
        sCont = sCont & "</SALDOS>"

        ' The loan's concepts are fetched with a Nothing second argument. The CONCEPTOS element is
        ' produced only when the response has a root element.
        oConceptos = oKatios.get_VConceptosPrestamo(IdPrestamo, Nothing)
        If Not oConceptos Is Nothing AndAlso Not oConceptos.DocumentElement Is Nothing Then
            sCont = sCont & "<CONCEPTOS>"

            ' This is the first flush point. On the first node, all header text so far, including
            ' the opening CONCEPTOS tag, is escaped into sContListo and the node follows verbatim.
            ' Later nodes find sCont empty and are appended directly. With no matching nodes, the
            ' tags stay in sCont and yield an empty CONCEPTOS.
            For Each sRdr In oConceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                sContListo = sContListo & reemplazarCaracteresXML(sCont) & sRdr.OuterXml
                sCont = ""
            Next
            sCont = sCont & "</CONCEPTOS>"

        End If

        sCont = sCont & "<VCuotaCorriente>"
        sCont = sCont & ValorCuotaCorriente
        sCont = sCont & "</VCuotaCorriente>"

        sCont = sCont & "<VCuotaTotal>"
        sCont = sCont & ValorCuotaTotal
        sCont = sCont & "</VCuotaTotal>"

        sCont = sCont & "<TInt>"
        ' TInt is empty when PRSTMSSALDOS is Nothing, but the tag is still written.
        If Not PRSTMSSALDOS Is Nothing Then
            sCont = sCont & PRSTMSSALDOS.InteresesCapital
        End If
        sCont = sCont & "</TInt>"
        ' Cuatro is CapitalInicial times 0.004. For example, 1,000,000 gives 4000.
        sCont = sCont & "<Cuatro>" & CapitalInicial * 0.004 & "</Cuatro>"

        sCont = sCont & "<DiasIncorporacion>" & DiasIncorporacion & "</DiasIncorporacion>"
        sCont = sCont & "<MetodoIncorporacion>" & MetodoIncorporacion & "</MetodoIncorporacion>"

        sCont = sCont & "<TDOC>" & TDoc & "</TDOC>"
        sCont = sCont & "<NDOC>" & NDoc & "</NDOC>"


        Dim kValor As Decimal = 0
        Dim sCContPRESTAMOSCC As String = "<PRESTAMOSCARGOS>"


        ' When the loan's own charge list is empty, the alternate list is used instead by
        ' assigning it to oPrestamosCargos, which changes that field for later use.
        If oPrestamosCargos.Count = 0 AndAlso lPrestamosCargosA.Count > 0 Then
            oPrestamosCargos = lPrestamosCargosA
        End If

        ' VAdmin sums Valor only over charges whose FinIncluido is 1. For example, charges of 50
        ' (1), 30 (0) and 20 (1) give 70.
        For Each ocargo As PrisaDex.PrestamosCargos In oPrestamosCargos
            If ocargo.FinIncluido = 1 Then
                kValor = kValor + ocargo.Valor
            End If
            ' A missing Regla is set to an empty string on the charge object itself before it is
            ' written.
            If ocargo.Regla Is Nothing Then
                ocargo.Regla = String.Empty
            End If
            ' CARGO uses single-quoted attributes, so apostrophes in Nombre, Descripcion and Regla
            ' become &apos;, which is restored after the final escaping. The other values are
            ' written as they are.
            sCContPRESTAMOSCC = sCContPRESTAMOSCC & "<CARGO TIPOCARGO='" & ocargo.TipoCargo & "' NOMBRE='" & Replace(ocargo.Nombre, "'", "&apos;") & "' VALOR='" & ocargo.Valor & "' METODO='" & ocargo.Metodo & "' FININCLUIDO='" & ocargo.FinIncluido & "' CUENTA='" & ocargo.Cuenta & "' VALORCARGO='" & ocargo.ValorCargo & "' Descripcion='" & Replace(ocargo.Descripcion, "'", "&apos;") & "'  REGLA='" & Replace(ocargo.Regla, "'", "&apos;") & "' >"
            ' Se adiciona lógica en el caso que cargo sea tipo intervalo (detalle)
            sCContPRESTAMOSCC = sCContPRESTAMOSCC & getXMLPrstmsIntervalo(ocargo)
            sCContPRESTAMOSCC = sCContPRESTAMOSCC & " </CARGO>"
        Next
        sCContPRESTAMOSCC = sCContPRESTAMOSCC & "</PRESTAMOSCARGOS>"

        sCont = sCont & "<VAdmin>" & kValor & "</VAdmin>"

        sCont = sCont & sCContPRESTAMOSCC

        ' The node returned by generarNodoPrstmscc is appended as-is into the pending text, so it
        ' is escaped along with everything else in sCont.
        sCont = sCont & generarNodoPrstmscc()

        sCont = sCont & "<OFCodigo>" & OFCodigo & "</OFCodigo>"

        sCont = sCont & "<ORIGEN>"
        Dim oConfig As New XmlDocument
        Dim sIUEmpresa As String = ""
        Dim sIURepresentante As String = ""
        Dim oXMLNodo As XmlNode
        ' The configuration node read here is kept in oXMLNodo. It supplies the company and
        ' representative identifiers now, and the Observ1/Observ2 observations later in
        ' PRESENTACION.
        oConfig = oKatios.empresa_Configuracionv2()
        oXMLNodo = oConfig.SelectSingleNode("/RESPUESTA/katios")
        If Not oXMLNodo Is Nothing Then
            sIUEmpresa = oXMLNodo.Attributes("IUEmpresa").Value
            sIURepresentante = oXMLNodo.Attributes("IURepresentante").Value
        End If
        sCont = sCont & "<Empresa>"
        Try
            ' The issuing company is looked up as a legal entity with type prefix "3-", and the
            ' representative below with "1-". A failure leaves the enclosing element empty.
            sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaJGeneral("3-" & sIUEmpresa.Trim(), gsIdKatios), True)
        Catch ex As Exception
        End Try
        sCont = sCont & "</Empresa>"
        sCont = sCont & "<Representante>"
        Try
            sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaNGeneral("1-" & sIURepresentante.Trim(), gsIdKatios), False)
        Catch ex As Exception
        End Try
        sCont = sCont & "</Representante>"
        sCont = sCont & "</ORIGEN>"

        'Inicio Solid. COMER. Usuario, Fondeador, SubPrestamo
        Dim iLargoSolid As Integer = sCont.Length
        Try
            ' SOLIDARIOS, COMERCIAL, UACTIVO and FONDEADOR are produced only when Solidarios
            ' is non-empty. An exception anywhere in this block drops all of it.
            If Solidarios <> "" Then
                Dim xSoli As New XmlDocument
                xSoli.XmlResolver = Nothing
                ' The resolver is cleared so that loading the Solidarios text cannot fetch
                ' external resources.
                xSoli.LoadXml(Solidarios)
                If Not xSoli Is Nothing Then
                    Dim lsSol As XmlNodeList
                    Dim nSol As XmlNode
                    lsSol = xSoli.SelectNodes("/SOLIDARIOS/Row")
                    sCont = sCont & "<SOLIDARIOS>"
                    For Each nSol In lsSol
                        sCont = sCont & "<Row>"
                        ' Only TipoDoc "1" is treated as a natural person here. Every other type
                        ' goes through the legal-entity lookup. A Row missing TipoDoc, Documento,
                        ' Tipo, CiuDocumento or Edad throws and triggers the rollback of the whole
                        ' block.
                        If nSol.SelectSingleNode("TipoDoc").InnerText.Equals("1") Then
                            sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_get_PersonaxIDN(nSol.SelectSingleNode("TipoDoc").InnerText.Trim & "-" & nSol.SelectSingleNode("Documento").InnerText.Trim, gsIdKatios), False)
                        Else
                            sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaJGeneral(nSol.SelectSingleNode("TipoDoc").InnerText.Trim & "-" & nSol.SelectSingleNode("Documento").InnerText.Trim, gsIdKatios), True)
                        End If
                        sCont = sCont & "<Tipo>" & nSol.SelectSingleNode("Tipo").InnerText.Trim & "</Tipo>"
                        sCont = sCont & "<CiuDocumento>" & nSol.SelectSingleNode("CiuDocumento").InnerText & "</CiuDocumento>"
                        sCont = sCont & "<Edad>" & nSol.SelectSingleNode("Edad").InnerText & "</Edad>"
                        sCont = sCont & "</Row>"
                    Next
                    sCont = sCont & "</SOLIDARIOS>"
                End If

                sCont = sCont & "<COMERCIAL>"
                ' Here the whole Comercial text is trimmed and used as the key without splitting.
                ' Type "1" uses the natural-person general lookup, and both branches render with
                ' False.
                If Not Comercial = "" AndAlso Not Comercial = "-" Then
                    If Comercial.Split("-").GetValue(0).Equals("1") Then
                        sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaNGeneral(Comercial.Trim, gsIdKatios), False)
                    Else
                        sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaJGeneral(Comercial.Trim, gsIdKatios), False)
                    End If
                End If
                sCont = sCont & "</COMERCIAL>"

                'SE TOMA EL USUARIO ACTIVO DEL ANALISTA O GERENTE
                sCont = sCont & "<UACTIVO>"
                ' Errors in the active-user lookup are caught locally, so they leave UACTIVO empty
                ' without rolling back the rest of the block.
                Try
                    If Not sTDUsuarioActivo Is Nothing Then
                        If sTDUsuarioActivo.Equals("1") Then
                            sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaNGeneral(sTDUsuarioActivo.Trim & "-" & sNDUsuarioActivo.Trim, gsIdKatios), False)
                        Else
                            sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaJGeneral(sTDUsuarioActivo.Trim & "-" & sNDUsuarioActivo.Trim, gsIdKatios), False)
                        End If
                    End If
                Catch ex As Exception
                End Try
                sCont = sCont & "</UACTIVO>"

                sCont = sCont & "<FONDEADOR>"

                sCont = sCont & "<EMPRESA>"
                Dim sDIFond As String
                Dim oFond As New XmlDocument
                ' Fondeador type "1" is rendered directly. For other types the rendered text is
                ' also kept in sDIFond so that a legal representative can be read from it
                ' afterwards.
                If Not gsTDocFondeador = "" And Not gsNDocFondeador = "" Then
                    If gsTDocFondeador.Equals("1") Then
                        sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_getPersonaNGeneral(gsTDocFondeador.Trim & "-" & gsNDocFondeador.Trim, gsIdKatios), False)
                    Else
                        sDIFond = InnerDatosBasicosXML(oKatios.empresa_getPersonaJGeneral(gsTDocFondeador.Trim & "-" & gsNDocFondeador.Trim, gsIdKatios), True)
                        sCont = sCont & sDIFond
                    End If
                End If
                sCont = sCont & "</EMPRESA>"
                ' When sDIFond was never assigned, it is Nothing, and Visual Basic string
                ' comparison treats Nothing as equal to String.Empty, so this step is skipped. The
                ' fragment is wrapped in a PNatural root so that it parses as one document.
                If Not sDIFond = String.Empty Then
                    oFond.LoadXml("<PNatural>" & sDIFond & "</PNatural>")
                    ' The representative is added only when TDocRL exists and is non-empty. It is
                    ' looked up by "TDocRL-NDocRL" as a person by identification.
                    If Not oFond.DocumentElement.SelectSingleNode("TDocRL") Is Nothing AndAlso Not oFond.DocumentElement.SelectSingleNode("TDocRL").InnerText = String.Empty Then
                        sCont = sCont & "<REPRESENTANTE>"
                        sCont = sCont & InnerDatosBasicosXML(oKatios.empresa_get_PersonaxIDN(oFond.DocumentElement.SelectSingleNode("TDocRL").InnerText.Trim & "-" & oFond.DocumentElement.SelectSingleNode("NDocRL").InnerText.Trim, gsIdKatios), False)
                        sCont = sCont & "</REPRESENTANTE>"
                    End If
                End If
                sCont = sCont & "</FONDEADOR>"
            End If
        Catch ex As Exception
            sCont = sCont.Substring(0, iLargoSolid)
        End Try


        sCont = sCont & "</ENCABEZADO>"


        Try
            ' Additionals are fetched only when gxAdicionales is still empty, and the result is
            ' stored back into that field, so later calls reuse it. Both branches then render it
            ' the same way.
            If gxAdicionales.OuterXml <> "" Then
                If Not gxAdicionales.SelectSingleNode("RESPUESTA/Prestamos") Is Nothing Then
                    Dim gCadenAdicionales As New XmlDocument
                    Dim sxlmAdicionales As New XmlDocument
                    Dim sxlmRespuesta As XmlNode
                    gCadenAdicionales.LoadXml("<ADICIONALESGRUPO/>")
                    'Pasa los adicionales de la consulta del storage al XML
                    oKatios.armarXMLAdicionales(gxAdicionales, "Prestamos", sxlmAdicionales, sxlmRespuesta)
                    gCadenAdicionales.DocumentElement.AppendChild(gCadenAdicionales.ImportNode(sxlmAdicionales.DocumentElement, True))
                    sCont = sCont & gCadenAdicionales.OuterXml
                    sCont = sCont & sxlmRespuesta.OuterXml
                End If
            Else
                gxAdicionales = oKatios.get_AdicionalesPrestamo(IdPrestamo)
                If Not gxAdicionales.SelectSingleNode("RESPUESTA/Prestamos") Is Nothing Then
                    Dim gCadenAdicionales As New XmlDocument
                    Dim sxlmAdicionales As New XmlDocument
                    Dim sxlmRespuesta As XmlNode
                    gCadenAdicionales.LoadXml("<ADICIONALESGRUPO/>")
                    'Pasa los adicionales de la consulta del storage al XML
                    oKatios.armarXMLAdicionales(gxAdicionales, "Prestamos", sxlmAdicionales, sxlmRespuesta)
                    gCadenAdicionales.DocumentElement.AppendChild(gCadenAdicionales.ImportNode(sxlmAdicionales.DocumentElement, True))
                    sCont = sCont & gCadenAdicionales.OuterXml
                    sCont = sCont & sxlmRespuesta.OuterXml
                End If
            End If
        Catch ex As Exception
        End Try


        'Inicio: Valor Fecha Pago
        If Not FUPago = #12:00:00 AM# Then
            sCont = sCont & "<FUPago>" & FUPago & "</FUPago>"
        End If
        ' Sale data is only considered for loans with a non-zero IdCuentaOrden. It reuses gxVenta
        ' when loaded, otherwise it loads gxVenta, after first resolving the sale project once
        ' into sProyectoProyectoVentaActivo.
        If Not IdCuentaOrden = 0 Then
            If Not gxVenta.OuterXml = "" Then
                If Not gxVenta.SelectSingleNode("RESPUESTA/VXF") Is Nothing Then
                    ' Second flush point: pending text is escaped into sContListo, and the VXF
                    ' node is appended verbatim.
                    sContListo = sContListo & reemplazarCaracteresXML(sCont) & gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
                    sCont = ""
                End If
            Else
                If sProyectoProyectoVentaActivo Is Nothing Then
                    sProyectoProyectoVentaActivo = oKatios.get_getProyectoVenta(IdCuentaOrden, "")
                End If
                gxVenta = oKatios.get_VentaPrestamo(IdPrestamo, sProyectoProyectoVentaActivo)
                If Not gxVenta.SelectSingleNode("RESPUESTA/VXF") Is Nothing Then
                    sContListo = sContListo & reemplazarCaracteresXML(sCont) & gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
                    sCont = ""
                End If
            End If

            'OJO aca se debe buscar la Tasa de Captación
            If Not FUPago = #12:00:00 AM# Then
                Try
                    ' The funding rate comes from getDTFTasaUltimoAjuste, keyed by the last
                    ' payment date, the loan, the order account and the VXF node's TDocF and NDoc.
                    ' When the result is not numeric, the VXF node's TActual attribute is used
                    ' instead.
                    Dim sDtfTasa As String = oKatios.getDTFTasaUltimoAjuste(FUPago, IdPrestamo, IdCuentaOrden, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)
                    Dim dbTasaCaptacion As Decimal
                    If IsNumeric(sDtfTasa) Then 'Valida si el retorno de la funcion es númerico
                        dbTasaCaptacion = CDec(sDtfTasa)
                    Else
                        If Not gxVenta.SelectSingleNode("RESPUESTA/VXF") Is Nothing Then
                            dbTasaCaptacion = CDec(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TActual").Value)
                        End If
                    End If


                    Dim kdia As Integer
                    ' valorAldia computes the amount from gdFUpago, the chosen rate and the sale
                    ' project, with kdia passed in as well. Any failure along this path, including
                    ' a missing VXF node, simply omits ValorFuPago.
                    Dim dFUPago As Decimal = valorAldia(gdFUpago, dbTasaCaptacion, kdia, sProyectoProyectoVentaActivo)
                    sCont = sCont & "<ValorFuPago>" & dFUPago & "</ValorFuPago>"
                Catch ex As Exception

                End Try
            End If
        End If
        'FIN: Valor Fecha Pago

        'PRESENTACION

        Dim sextension As String = String.Empty
        Dim xml As New XmlDocument

        'Selecciona el documento de Condiciones 
        Dim sNombre As String = "Notas\" & gsIdKatios.Trim & "\" & Descripcion.Trim() & ".Xml"

        If aoStorage.existe(sNombre, sextension) Then
            xml = aoStorage.getXML(sNombre, sextension)
            If Not xml Is Nothing Then
                Dim sNsmgr As XmlNamespaceManager = New XmlNamespaceManager(xml.NameTable)
                ' The file is read as an XML spreadsheet, so every XPath step needs the
                ' spreadsheet namespace under the ss prefix.
                sNsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                ' *** INICIO TITULOS  ***************************
                'Carga los títulos de la hoja Adicionales
                Dim lsRows As XmlNodeList
                Dim nRow As XmlNode
                Dim sCampo As String = ""
                Dim sValor As String = ""
                ' In the Adicionales sheet, the first cell of a row is the field and the second is
                ' its value. XmlNodeList returns Nothing for a missing index, and a cell with no
                ' content throws and is caught, so both cases leave empty strings.
                lsRows = xml.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Adicionales']/ss:Table/ss:Row", sNsmgr)
                sCont = sCont & "<ADICIONALES>"
                For Each nRow In lsRows
                    sCampo = ""
                    sValor = ""
                    Try
                        If Not nRow.ChildNodes(0) Is Nothing Then
                            sCampo = nRow.ChildNodes(0).ChildNodes(0).InnerText
                        End If
                        If Not nRow.ChildNodes(1) Is Nothing Then
                            sValor = nRow.ChildNodes(1).ChildNodes(0).InnerText
                        End If

                    Catch ex As Exception
                    End Try
                    ' A row whose field is "CAMPO" or empty closes the previous group and opens a
                    ' new one with a 1-based Indice. For example, rows CAMPO, A/1, B/2, empty, C/3
                    ' give group 1 with A and B, and group 2 with C. Data rows before the first
                    ' header land directly under ADICIONALES.
                    If sCampo = "CAMPO" Or sCampo = "" Then
                        If spageIndice > 0 Then
                            sCont = sCont & "</ADICIONAL>"
                        End If
                        spageIndice = spageIndice + 1
                        sCont = sCont & "<ADICIONAL Indice=""" & spageIndice & """>"
                    Else
                        sCont = sCont & "<row Descripcion=""" & sCampo & """ Valor=""" & sValor & """ />"
                    End If
                Next
                ' The last group is closed only if at least one group was opened.
                If lsRows.Count > 0 And spageIndice > 0 Then
                    sCont = sCont & "</ADICIONAL>"
                End If
                sCont = sCont & "</ADICIONALES>"

                ' *** FIN TITULOS  ********************************


                'Carga los datos de Cabecera que vienen de Katios en la Hoja Adicionales
                sCPagina = 0
                ' The Adicionales property is emitted as is when its root is already
                ' ADICIONALESGRUPO (checked case-insensitively), wrapped in that element
                ' otherwise, and replaced by an empty group when it has no content.
                If Adicionales.OuterXml = "" Then
                    sCont = sCont & "<ADICIONALESGRUPO><ADICIONALES/></ADICIONALESGRUPO>"
                Else
                    If Adicionales.DocumentElement.Name.ToUpper.Equals("ADICIONALESGRUPO") Then
                        sCont = sCont & Adicionales.OuterXml
                    Else
                        sCont = sCont & "<ADICIONALESGRUPO>" & Adicionales.OuterXml & "</ADICIONALESGRUPO>"
                    End If
                End If
                '*** Lee la hoja de trabajo Calculos
                lsRows = xml.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Calculos']/ss:Table/ss:Row", sNsmgr)
                If lsRows.Count > 0 Then
                    sCont = sCont & "<CALCULOS>"
                    For Each nRow In lsRows
                        Try
                            sWTemp = "<Row "
                            ' Each Calculos cell becomes C1, C2 and so on in document order.
                            ' Columns skipped through ss:Index are not padded here. If any cell
                            ' has no content, the exception drops the whole row, because sWTemp is
                            ' only appended after the loop finishes.
                            For i As Integer = 0 To nRow.ChildNodes.Count - 1
                                sWTemp = sWTemp & " C" & (i + 1) & "=""" & nRow.ChildNodes(i).ChildNodes(0).InnerText & """ "
                            Next
                            sWTemp = sWTemp & " />"
                            sCont = sCont & sWTemp
                        Catch ex As Exception
                        End Try
                    Next
                    sCont = sCont & "</CALCULOS>"
                End If
                '*** Lee la hoja de trabajo Titulos
                lsRows = xml.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row", sNsmgr)
                If lsRows.Count > 0 Then
                    sCont = sCont & "<TITULOS>"
                    ' The first Titulos row sets the column count. Every row is padded to that
                    ' width, and gaps marked by ss:Index, which is 1-based and matched by its
                    ' literal "ss:" prefix, are filled with blanks. For example, with 4 titles, a
                    ' row holding A and then a cell at ss:Index 3 gives C1=A, C2="", C3=value and
                    ' C4="".
                    Dim FilaUT As Integer = lsRows(0).ChildNodes.Count    'Numero Ultima Columna de Titulos
                    For Each nRow In lsRows
                        Try
                            sWTemp = "<Row "
                            Dim iUCol As Integer = 0  'Ultima Columnas escrita
                            For i As Integer = 0 To nRow.ChildNodes.Count - 1
                                If Not nRow.ChildNodes(i).Attributes.GetNamedItem("ss:Index") Is Nothing Then

                                    ' This loop writes blanks from the next unwritten column up to
                                    ' the one just before the indexed column, advancing iUCol so
                                    ' that the cell lands at its indexed position.
                                    For iE As Integer = iUCol To nRow.ChildNodes(i).Attributes.GetNamedItem("ss:Index").Value - 2
                                        sWTemp = sWTemp & " C" & (iUCol + 1) & "=""" & """ "
                                        iUCol = iUCol + 1
                                    Next
                                    If Not nRow.ChildNodes(i).ChildNodes(0) Is Nothing Then
                                        sWTemp = sWTemp & " C" & (iUCol + 1) & "=""" & nRow.ChildNodes(i).ChildNodes(0).InnerText & """ "
                                    Else
                                        sWTemp = sWTemp & " C" & (iUCol + 1) & "=""" & """ "
                                    End If

                                Else
                                    If Not nRow.ChildNodes(i).ChildNodes(0) Is Nothing Then
                                        sWTemp = sWTemp & " C" & (iUCol + 1) & "=""" & nRow.ChildNodes(i).ChildNodes(0).InnerText & """ "
                                    Else
                                        sWTemp = sWTemp & " C" & (iUCol + 1) & "=""" & """ "
                                    End If
                                End If
                                iUCol = iUCol + 1
                            Next

                            'Ajusta la Ultima Columnas escrita al ultimo titulo
                            For iE As Integer = iUCol To FilaUT - 1
                                sWTemp = sWTemp & " C" & (iE + 1) & "=""" & """ "
                            Next iE

                            sWTemp = sWTemp & " />"
                            sCont = sCont & sWTemp
                        Catch ex As Exception
                        End Try
                    Next
                    sCont = sCont & "</TITULOS>"
                End If

                ''''LECTURA PRESENTACION'''''
                lsRows = xml.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table/ss:Row", sNsmgr)
                sCont = sCont & "<PRESENTACION>"
                ' Presentacion rows are read like Adicionales, but header and empty rows are
                ' simply skipped instead of starting groups.
                For Each nRow In lsRows
                    sCampo = ""
                    sValor = ""
                    Try
                        If Not nRow.ChildNodes(0) Is Nothing Then
                            sCampo = nRow.ChildNodes(0).ChildNodes(0).InnerText
                        End If
                        If Not nRow.ChildNodes(1) Is Nothing Then
                            sValor = nRow.ChildNodes(1).ChildNodes(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try
                    If sCampo = "CAMPO" Or sCampo = "" Then
                    Else
                        sCont = sCont & "<row Descripcion=""" & sCampo & """ Valor=""" & sValor & """ />"
                    End If
                Next
                'Se puso if porque daba error pero no impide que se siga generando el siguiente nodo del XML
                If Not oXMLNodo Is Nothing Then
                    If Not oXMLNodo.Attributes("Observ1") Is Nothing Then
                        sCont = sCont & "<row Descripcion=""PObservacion1"" Valor=""" & Trim(oXMLNodo.Attributes("Observ1").InnerText) & """ />"
                    End If
                    If Not oXMLNodo.Attributes("Observ2") Is Nothing Then
                        sCont = sCont & "<row Descripcion=""PObservacion2"" Valor=""" & Trim(oXMLNodo.Attributes("Observ2").InnerText) & """ />"
                    End If
                End If
                sCont = sCont & "</PRESENTACION>"

            End If

        Else

            'Carga los datos de Cabecera que vienen de Katios en la Hoja Adicionales
            If Adicionales.OuterXml = "" Then
                sCont = sCont & "<ADICIONALESGRUPO><ADICIONALES/></ADICIONALESGRUPO>"
            Else
                If Adicionales.DocumentElement.Name.ToUpper.Equals("ADICIONALESGRUPO") Then
                    sCont = sCont & Adicionales.OuterXml
                Else
                    sCont = sCont & "<ADICIONALESGRUPO>" & Adicionales.OuterXml & "</ADICIONALESGRUPO>"
                End If
            End If
            sCont = sCont & "<PRESENTACION>"
            If Not oXMLNodo Is Nothing Then
                If Not oXMLNodo.Attributes("Observ1") Is Nothing Then
                    sCont = sCont & "<row Descripcion=""PObservacion1"" Valor=""" & Trim(oXMLNodo.Attributes("Observ1").InnerText) & """ />"
                End If
                If Not oXMLNodo.Attributes("Observ2") Is Nothing Then
                    sCont = sCont & "<row Descripcion=""PObservacion2"" Valor=""" & Trim(oXMLNodo.Attributes("Observ2").InnerText) & """ />"
                End If
            End If
            sCont = sCont & "</PRESENTACION>"

        End If

        'PAGOS: Adicionales de los pagos programados
        Try
            ' The whole expression is evaluated before the assignment, so when gxPagos has no root
            ' element the exception is thrown first and no Pagos text is appended.
            sCont = sCont & "<Pagos>" & gxPagos.DocumentElement.InnerXml & "</Pagos>"
        Catch ex As Exception

        End Try

        sCont = sCont & "</PRESTAMO>"

        ' The text goes through reemplazarCaracteresXML before parsing; the concepts and the sale,
        ' already escaped, are kept as they are. Values concatenated above are not escaped
        ' individually; an apostrophe in a charge's single-quoted attributes is written as &apos;,
        ' and a less-than sign in a cost-center value as &lt;, which the replacement turns into
        ' &amp;apos; and &amp;lt;, so both are put back.
        oXML.LoadXml((sContListo & reemplazarCaracteresXML(sCont)).Replace("&amp;apos;", "&apos;").Replace("&amp;lt;", "&lt;"))

        ' The returned document is new on every call, but gxAdicionales, gxVenta,
        ' sProyectoProyectoVentaActivo, oPrestamosCargos and the company document fields may have
        ' been changed along the way.
        Return oXML

    End Function

#End Region

#End Region


End Class
