' Builds a loan summary as one XML-formatted string from the loan already loaded into this partial
' class's fields. It reads the product's PagoCuota configuration once to map concept names to
' siglas, and that mapping drives both the per-concept balance elements and the enrichment of
' installment charges. Lookups go through one FRNLorrinix instance, and the Trx variants run on
' the caller's SqlCommand. Text is appended in a fixed order: ENCABEZADO (header, people, funder,
' balances, concepts, origin), then PRESTAMOSCARGOS, the generarNodoPrstmscc output, and the
' optional captures, movements and configuration, so the result has several top-level elements
' rather than one root. Balances come from PRSTMSSALDOS and goPSaldos, and charges from
' oPrestamosCargos, so these must be filled before the call. It also sets sConceptosC as a side
' effect.
Imports System.Data.SqlClient
Imports PrisaDex

Partial Public Class PRSTSM

    ''' <summary>
    ''' bExtracto only changes how charges of type CUOTA are written. Every other element is
    ''' produced the same way in both modes.
    ''' </summary>
    Public Function GetResumenPrestamoTrx(oCmdEjecutar As SqlCommand, Optional bExtracto As Boolean = False) As String
        Dim gxResumen As New Xml.XmlDocument
        Dim Resp As String = ""
        Dim CodigoResp As String = ""
        Dim sDescripcionResp As String
        Dim xConfig As String
        Dim npRespuesta As Xml.XmlNodeList
        Dim nRespuesta As Xml.XmlNode
        Dim gxcuota As New Xml.XmlDocument
        Dim imTotalSeguros As Decimal = 0
        Dim sFiltro As String
        Dim xconfigExtracto As New Xml.XmlDocument
        Dim sVF As String = ""
        Dim xProductos As Xml.XmlDocument
        Dim xPagoCuota As New Xml.XmlDocument
        Dim oFondeadorI As PrisaDex.Fondeador
        Dim xFondeador As Xml.XmlDocument
        Dim PagoCuota As String = ""

        Dim sResp As String

        Dim patron As String
        Dim iContadorCaptura As Integer
        Dim cCaptura As String = ""
        Dim FechasP_Captura As String
        Dim xCconceptos As New Xml.XmlDocument
        Dim cPagoCuota As String

        Dim sDocumento As String

        ' Every lookup below goes through this instance, which is scoped to gsIdLorrinix. Only the
        ' Trx calls receive oCmdEjecutar.
        Dim oLorrinix = New FRNLorrinix(gsIdLorrinix)

        xProductos = New Xml.XmlDocument

        ' A product document already held in XProductoO is reused. Otherwise the document is
        ' fetched by Producto.
        If Me.XProductoO Is Nothing Then
            xProductos = oLorrinix.empresa_DProductosxFondo(Producto)

        Else
            xProductos = Me.XProductoO
        End If
        Dim nEmpresa As Xml.XmlNode
        nEmpresa = xProductos.SelectSingleNode("/RESPUESTA/row")
        ' The PagoCuota attribute holds XML text, so it must be well formed and RESPUESTA/row must
        ' exist, or this line throws before any output is built. xPagoCuota's PGCUOTA/PCUOTA
        ' entries pair a concept NOMBRE with its SIGLA, REGLA, ACTIVO and ORDEN.
        xPagoCuota.LoadXml(nEmpresa.Attributes("PagoCuota").InnerText)

        ' Field values are concatenated without escaping. The whole string goes through
        ' reemplazarCaracteresXML only at the return.
        Resp = "<ENCABEZADO>"
        Resp &= "<Site>" & UrlStorage & "/</Site>"
        Resp &= "<Condiciones>" & gsCondiciones & "</Condiciones>"
        Resp &= "<Carpeta>" & gsIdLorrinix.Trim & "</Carpeta>"
        Resp &= "<FREP>" & Format(Now, "yyyy/MM/dd HH:mmm:ss") & "</FREP>"
        Resp &= "<Producto>" & Producto & "</Producto>"
        Resp &= "<Ctivo>" & CType(Ctivo, String) & "</Ctivo>"
        Resp &= "<IdPrestamo>" & IdPrestamo & "</IdPrestamo>"

        Resp &= "<IdEstado>" & IdEstado & "</IdEstado>"
        Resp &= "<estadopago>" & EstadoPago & "</estadopago>"
        Resp &= "<EdadMora>" & EdadMora & "</EdadMora>"
        Resp &= "<DiasVencidos>" & CType(DiasVencidos, String) & "</DiasVencidos>"

        Resp &= "<Nombre>" & Nombre & "</Nombre>"
        Resp &= "<Empresa>" & gsEmpresa & "</Empresa>"

        Resp &= "<Asociado1>" & Asociado1 & "</Asociado1>"
        Resp &= "<Asociado2>" & Asociado2 & "</Asociado2>"
        Resp &= "<Asociado3>" & Asociado3 & "</Asociado3>"
        Resp &= "<TDocPagaduria>" & TDocPagaduria & "</TDocPagaduria>"
        Resp &= "<NDocPagaduria>" & NDocPagaduria & "</NDocPagaduria>"
        Resp &= "<TDocFondeador>" & TDocFondeador & "</TDocFondeador>"
        Resp &= "<NDocFondeador>" & NDocFondeador & "</NDocFondeador>"

        Resp &= "<PIncorporacion>" & CType(PIncorporacion, String) & "</PIncorporacion>"
        Resp &= "<Solicitud>" & Solicitud & "</Solicitud>"
        Resp &= "<SubEstado>" & SubEstado & "</SubEstado>"
        Resp &= "<SubEstadoPR>" & SubEstadoPR & "</SubEstadoPR>"
        Resp &= "<PGCodigo>" & PGCodigo & "</PGCodigo>"
        Resp &= "<OFCodigo>" & CType(OFCodigo, String) & "</OFCodigo>"


        Resp &= "<KAsociada>" & gsKAsociada & "</KAsociada>"
        Resp &= "<Comercial>" & Comercial & "</Comercial>"

        ' Comercial is expected as "type-number". Each part is trimmed before rejoining, so "1 -
        ' 500" is looked up as "1-500".
        If Not Comercial Is Nothing Then
            If Comercial.Contains("-") Then

                Try
                    If Not TDoc Is Nothing Then
                        Resp &= "<DATOSCOMERCIAL>"
                        ' Types 1 and 2 use the natural-person lookup. Any other type uses the
                        ' legal-person lookup with the True flag.
                        If Comercial.Split("-"c)(0).Trim.Equals("1") Or Comercial.Split("-"c)(0).Trim.Equals("2") Then


                            Resp &= InnerDatosBasicosXML(oLorrinix.empresa_get_PersonaxIDN(Comercial.Split("-"c)(0).Trim & "-" & Comercial.Split("-"c)(1).Trim, gsIdLorrinix))

                        Else

                            Resp &= InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneral(Comercial.Split("-"c)(0).Trim & "-" & Comercial.Split("-"c)(1).Trim, gsIdLorrinix), True)

                        End If
                        Resp &= "</DATOSCOMERCIAL>"
                    End If


                Catch ex As Exception
                    ' If the lookup fails, the catch still closes the element so the string stays
                    ' balanced. A failure inside InnerDatosBasicosXML can leave a partial body,
                    ' though.
                    Resp &= "</DATOSCOMERCIAL>"
                End Try
            End If
        End If

        Resp &= "<Parametros>" & Parametros & "</Parametros>"

        ' A non-blank gsPagaduria is used as is. Otherwise the name is looked up by Ctivo and
        ' IdLorrinix, and an empty PGNombre is written when the lookup returns "".
        If Not gsPagaduria Is Nothing Then
            If Not gsPagaduria.Trim = "" Then
                Resp &= "<PGNombre>" & gsPagaduria & "</PGNombre>"
            Else
                ' Buscar Nombre Pagaduría 

                If Not oLorrinix.get_NombrePagaduria(Ctivo, IdLorrinix) = "" Then
                    Resp &= "<PGNombre>" & oLorrinix.get_NombrePagaduria(Ctivo, IdLorrinix) & "</PGNombre>"
                Else
                    Resp &= "<PGNombre></PGNombre>"
                End If

            End If
        Else
            ' Buscar Nombre Pagaduría 

            If Not oLorrinix.get_NombrePagaduria(Ctivo, IdLorrinix) = "" Then
                Resp &= "<PGNombre>" & oLorrinix.get_NombrePagaduria(Ctivo, IdLorrinix) & "</PGNombre>"
            Else
                Resp &= "<PGNombre></PGNombre>"
            End If

        End If
        ' Date.MinValue marks an unset date, so the element is left out instead of writing the
        ' minimum date.
        If Not FechaCreacion.Equals(Date.MinValue) Then Resp &= "<FechaCreacion>" & CType(FechaCreacion, String) & "</FechaCreacion>"
        If Not FechaInicial.Equals(Date.MinValue) Then Resp &= "<FechaInicial>" & CType(FechaInicial, String) & "</FechaInicial>"
        If Not FechaDesembolso.Equals(Date.MinValue) Then Resp &= "<FechaDesembolso>" & CType(FechaDesembolso, String) & "</FechaDesembolso>"
        ' The due date is FechaInicial plus one month. AddMonths clamps to month end, so January
        ' 31 becomes February 28 or 29.
        If Not FechaInicial.Equals(Date.MinValue) Then Resp &= "<FechaVencimiento>" & Format(FechaInicial.AddMonths(1), "yyyy/MM/dd") & "</FechaVencimiento>"
        Resp &= "<CapitalSolicitado>" & CType(CapitalSolicitado, String) & "</CapitalSolicitado>"
        ' IntesesEfectivoAnual treats Interes as a monthly percentage compounded 12 times, (1 +
        ' Interes/100)^12 − 1. The result is a fraction, not a percentage: Interes 2 gives 1.02^12
        ' − 1 ≈ 0.2682.
        Resp &= "<Intereses>" & CType(Interes, String) & "</Intereses>"

        ' Calcular Intereses Efectivo Anual

        Resp &= "<IntesesEfectivoAnual>" & CType(((Interes / 100 + 1) ^ 12 - 1), String) & "</IntesesEfectivoAnual>"

        ' Consultar el nombre de la oficina

        Dim xResp2 As New Xml.XmlDocument
        ' OFNombre is written only when both the oficinas node and its OFNombre attribute are
        ' present.
        xResp2 = oLorrinix.oficinasxIDOficina(gsIdLorrinix, CType(Me.OFCodigo, String))

        If Not xResp2.SelectSingleNode("RESPUESTA/oficinas") Is Nothing AndAlso Not xResp2.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre") Is Nothing Then
            Resp &= "<OFNombre>" & xResp2.SelectSingleNode("RESPUESTA/oficinas").Attributes("OFNombre").Value & "</OFNombre>"
        End If

        Resp &= "<Descripcion>" & gsDescripcion & "</Descripcion>"
        Resp &= "<Plazo>" & Plazo & "</Plazo>"

        ' Validar si viene tdoc codigo comercial o documento 

        If Not TDoc Is Nothing Then
            Resp &= "<DEUDOR>"
            Try
                ' This uses the same type rule as the commercial block, but with the Trx lookups.
                ' Any exception, including a Nothing NDoc, is swallowed and leaves an empty DEUDOR
                ' element.
                If TDoc.Trim.Equals("1") Or TDoc.Trim.Equals("2") Then
                    Resp &= InnerDatosBasicosXML(oLorrinix.empresa_get_PersonaxIDNTrx(TDoc.Trim & "-" & NDoc.Trim, gsIdLorrinix, oCmdEjecutar))
                Else
                    Resp &= InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx(TDoc.Trim & "-" & NDoc.Trim, gsIdLorrinix, oCmdEjecutar), True)
                End If
            Catch ex As Exception

            End Try
            Resp &= "</DEUDOR>"
        End If
        Resp &= "<Tipo>" & IdTipoPrestamo & "</Tipo>"

        ' Unlike the dates above, Fecha is written even when FechaInicial is unset.
        Resp &= "<Fecha>" & Format(FechaInicial, "yyyy/MM/dd") & "</Fecha>"
        Resp &= "<Valor>" & CType(CapitalInicial, String) & "</Valor>"
        Resp &= "<SaldoInicial>" & CType(SaldoInicial, String) & "</SaldoInicial>"

        Resp &= "<FONDEADOR>"

        ' In VB a Nothing string equals String.Empty, so an unset NDocFondeador also skips the
        ' block and leaves FONDEADOR empty.
        If NDocFondeador <> String.Empty Then

            oFondeadorI = New PrisaDex.Fondeador
            oFondeadorI = oLorrinix.get_FondeadoreXDocumentoTrx(TDocFondeador & "-" & NDocFondeador, oCmdEjecutar)

            Resp &= "<NDOC>" & NDocFondeador & "</NDOC>"
            Resp &= "<TDOC>" & TDocFondeador & "</TDOC>"
            Resp &= "<NOMBRE>" & oFondeadorI.Nombre & "</NOMBRE>"
            ' Campos elegibles para el fondeador 
            Resp &= "<HABILES>" & CType(oFondeadorI.Habiles, String) & "</HABILES>"
            Resp &= "<TASA>" & CType(oFondeadorI.Tasa, String) & "</TASA>"
            Resp &= "<ANUALIDAD>" & oFondeadorI.DAnualidad & "</ANUALIDAD>"
            Resp &= "<XMILCONTABLE>" & CType(oFondeadorI.XMilContable, String) & "</XMILCONTABLE>"
            Resp &= "<INCLUYESEGUROS>" & CType(oFondeadorI.ISeguros, String) & "</INCLUYESEGUROS>"
            Resp &= "<DTF>" & CType(oFondeadorI.IncrementaDTF, String) & "</DTF>"
            Resp &= "<APLICAIVA>" & CType(oFondeadorI.AplicaIva, String) & "</APLICAIVA>"
            Resp &= "<CUENTAFR>" & CType(oFondeadorI.CuentaFR, String) & "</CUENTAFR>"
            Resp &= "<CUENTAFR2>" & CType(oFondeadorI.CuentaFR2, String) & "</CUENTAFR2>"
            Resp &= "<FRESERVA>" & CType(oFondeadorI.FReserva, String) & "</FRESERVA>"
            Resp &= "<FRESERVA2>" & CType(oFondeadorI.FReserva2, String) & "</FRESERVA2>"

            ' Consultar Ventas 
            xFondeador = New Xml.XmlDocument
            ' The sales document is copied whole, root included, inside FONDEADOR after the funder
            ' fields.
            xFondeador = oLorrinix.prestamo_getVentasTrx(IdPrestamo, oCmdEjecutar)

            Resp &= xFondeador.OuterXml

        End If

        Resp &= "</FONDEADOR>"

        Resp &= "<SALDOS>"

        If Not PRSTMSSALDOS Is Nothing Then
            ' Traer los valores de cada xConceptos 
            Dim oListaConceptosN As New List(Of String)


            ' Capital (K) and interest (I) are seeded here because their balances are written just
            ' below. The concept loop then skips them.
            oListaConceptosN.Add("K")
            oListaConceptosN.Add("I")
            Resp &= "<SCAI>" & CType(PRSTMSSALDOS.SCAI, String) & "</SCAI>"
            Resp &= "<SCAK>" & CType(PRSTMSSALDOS.SCAK, String) & "</SCAK>"
            Resp &= "<IMTOTAL>" & CType(PRSTMSSALDOS.IMTOTAL, String) & "</IMTOTAL>"
            Resp &= "<KPAGADO>" & CType(PRSTMSSALDOS.KPAGADO, String) & "</KPAGADO>"
            Resp &= "<IPAGADO>" & CType(PRSTMSSALDOS.IPAGADO, String) & "</IPAGADO>"

            ' Obtener los concpetoscapital
            If Not oCmdEjecutar Is Nothing Then
                ' Without a command, xCconceptos stays an empty document with no DocumentElement,
                ' so the per-concept loop below does nothing.
                xCconceptos = oLorrinix.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)
                ' The raw concepts XML is kept in the class field sConceptosC for use outside this
                ' method.
                sConceptosC = xCconceptos.OuterXml
            End If

            ' Cargar en xconceptos saldos de conceptos distintos de capital 

            If Not xCconceptos Is Nothing Then
                If Not xCconceptos.DocumentElement Is Nothing Then
                    For Each nconceptosXFondo As Xml.XmlNode In xCconceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                        ' The match on NOMBRE is exact and case-sensitive. Concepts without a
                        ' PCUOTA entry produce no balance elements.
                        If Not xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & nconceptosXFondo.Attributes("NOMBRE").Value & "']") Is Nothing Then
                            Dim nCcu As Xml.XmlNode = xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & nconceptosXFondo.Attributes("NOMBRE").Value & "']")
                            If Not oListaConceptosN.Contains(nCcu.Attributes("SIGLA").Value) Then
                                ' For a concept with sigla S, this writes SCAS from SC, SPAGADO
                                ' from PAGADO and ISTOTAL from TOTAL.
                                Resp &= "<SCA" & nCcu.Attributes("SIGLA").Value & ">" & nconceptosXFondo.Attributes("SC").Value & "</SCA" & nCcu.Attributes("SIGLA").Value & ">"
                                Resp &= "<" & nCcu.Attributes("SIGLA").Value & "PAGADO>" & nconceptosXFondo.Attributes("PAGADO").Value & "</" & nCcu.Attributes("SIGLA").Value & "PAGADO>"
                                Resp &= "<I" & nCcu.Attributes("SIGLA").Value & "TOTAL>" & nconceptosXFondo.Attributes("TOTAL").Value & "</I" & nCcu.Attributes("SIGLA").Value & "TOTAL>"

                                ' Recording the sigla means that when two concepts share one, only
                                ' the first one encountered is written.
                                oListaConceptosN.Add(nCcu.Attributes("SIGLA").Value)
                            End If

                        End If
                    Next
                End If
            End If

            Resp &= "<SCActual>" & PRSTMSSALDOS.SCActual & "</SCActual>"

            ' These values come from goPSaldos, while SCActual and CActual come from PRSTMSSALDOS.
            Resp &= "<SaldoAFavor>" & CType(goPSaldos.SaldoAFavor, String) & "</SaldoAFavor>"

            If Not goPSaldos.FechaUltimoPago.Equals(Date.MinValue) Then Resp &= "<FechaUltimoPago>" & CType(goPSaldos.FechaUltimoPago, String) & "</FechaUltimoPago>"
            Resp &= "<CPagadas>" & CType(goPSaldos.Cpagadas, String) & "</CPagadas>"
            Resp &= "<CPagadasF>" & CType(goPSaldos.CPagadasF, String) & "</CPagadasF>"
            Resp &= "<SaldoCapital>" & CType(goPSaldos.SaldoCapital, String) & "</SaldoCapital>"
            Resp &= "<Cvencidas>" & CType(goPSaldos.Cvencidas, String) & "</Cvencidas>"
            Resp &= "<CActual>" & CType(PRSTMSSALDOS.SaldoCapital, String) & "</CActual>"
        End If

        Resp &= "</SALDOS>"

        ' This runs again regardless of oCmdEjecutar. Each CONCEPTOSXFONDO node is copied verbatim
        ' into CONCEPTOS.
        xCconceptos = oLorrinix.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar)

        If Not xCconceptos Is Nothing AndAlso Not xCconceptos.DocumentElement Is Nothing Then
            Resp &= "<CONCEPTOS>"
            For Each nconceptosXFondo As Xml.XmlNode In xCconceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                Resp &= nconceptosXFondo.OuterXml
            Next
            Resp &= "</CONCEPTOS>"


        End If

        Resp &= "<VCuotaCorriente>"
        ' ValorCuotaCorriente and ValorCuotaTotal are inserted as raw text.
        Resp &= ValorCuotaCorriente
        Resp &= "</VCuotaCorriente>"
        Resp &= "<VCuotaTotal>"
        Resp &= ValorCuotaTotal
        Resp &= "</VCuotaTotal>"
        Resp &= "<TInt>"

        ' TInt stays empty when no balances are loaded.
        If Not PRSTMSSALDOS Is Nothing Then
            Resp &= PRSTMSSALDOS.InteresesCapital
        End If

        Resp &= "</TInt>"
        ' Cuatro is 0.4% of CapitalInicial: a capital of 1,000,000 gives 4000.
        Resp &= "<Cuatro>" & CType(CapitalInicial * 0.004, String) & "</Cuatro>"
        Resp &= "<DiasIncorporacion>" & CType(DiasIncorporacion, String) & "</DiasIncorporacion>"
        Resp &= "<MetodoIncorporacion>" & MetodoIncorporacion & "</MetodoIncorporacion>"
        Resp &= "<TDOC>" & TDoc & "</TDOC>"
        Resp &= "<NDOC>" & NDoc & "</NDOC>"


        ' Leer Valores de la empresa 
        Resp &= "<ORIGEN>"
        Dim xorigen As New Xml.XmlDocument
        Dim IUEmpresa As String = ""
        Dim IURepresentante As String = ""
        Dim nodoO As Xml.XmlNode
        nodoO = xorigen.SelectSingleNode("/RESPUESTA/lorrinix")
        If Not nodoO Is Nothing Then
            IUEmpresa = nodoO.Attributes("IUEmpresa").Value
            IURepresentante = nodoO.Attributes("IURepresentante").Value
        End If
        Resp &= "<Empresa>"
        Try

            ' The company is looked up as a legal person with document type 3. Failures are
            ' swallowed and leave Empresa empty.
            Resp &= InnerDatosBasicosXML(oLorrinix.empresa_getPersonaJGeneralTrx("3-" & IUEmpresa.Trim, gsIdLorrinix, oCmdEjecutar))

        Catch ex As Exception

        End Try
        Resp &= "</Empresa>"
        Resp &= "<Representante>"
        Try

            ' The representative is looked up as a natural person with type 1. It is likewise left
            ' empty on failure.
            Resp &= InnerDatosBasicosXML(oLorrinix.empresa_getPersonaNGeneralTrx("1-" & IURepresentante.Trim, gsIdLorrinix, oCmdEjecutar))

        Catch ex As Exception

        End Try
        Resp &= "</Representante>"

        Resp &= "</ORIGEN>"
        Resp &= "</ENCABEZADO>"
        xConfig = "<PRESTAMOSCARGOS>"

        ' ENCABEZADO is already closed at this point, so the charges and everything after them are
        ' its siblings.
        For Each pcargos As PrisaDex.PrestamosCargos In oPrestamosCargos
            If pcargos.FinIncluido = 1 Then
                imTotalSeguros += pcargos.Valor
            End If

            ' And evaluates both operands, so TipoCargo is trimmed even when bExtracto is False.
            ' The CUOTA test ignores case and surrounding spaces.
            If bExtracto And pcargos.TipoCargo.Trim.ToUpper() = "CUOTA" Then
                ' agregar los códigos de cada evento 
                Try
                    For Each nCcu As Xml.XmlNode In xPagoCuota.SelectNodes("PGCUOTA/PCUOTA")
                        ' A CUOTA charge produces one CARGO for each PCUOTA whose NOMBRE matches
                        ' ignoring case, or none if nothing matches. SIGLA, REGLA, ACTIVO and
                        ' ORDEN are copied upper-cased.
                        If nCcu.Attributes("NOMBRE").Value.Trim.ToUpper = pcargos.Nombre.Trim.ToUpper Then
                            xConfig &= "<CARGO TIPOCARGO='" & pcargos.TipoCargo & "' DESCRIPCION='" & pcargos.Descripcion & "'    NOMBRE='" & pcargos.Nombre & "' VALOR='" & CType(pcargos.Valor, String) & "' METODO='" & pcargos.Metodo & "' FININCLUIDO='" & CType(pcargos.FinIncluido, String) & "' CUENTA='" & pcargos.Cuenta & "' SIGLA='" & nCcu.Attributes("SIGLA").Value.Trim.ToUpper & "' REGLA='" & nCcu.Attributes("REGLA").Value.Trim.ToUpper & "' ACTIVO='" & nCcu.Attributes("ACTIVO").Value.Trim.ToUpper & "' ORDEN='" & nCcu.Attributes("ORDEN").Value.Trim.ToUpper & "'  />"
                        End If
                    Next

                Catch ex As Exception

                End Try


            Else

                ' Every non-CUOTA charge is written here, and so is every charge when bExtracto is
                ' False. This form has no PagoCuota attributes.
                xConfig &= "<CARGO TIPOCARGO='" & pcargos.TipoCargo & "' DESCRIPCION='" & pcargos.Descripcion & "' NOMBRE='" & pcargos.Nombre & "' VALOR='" & CType(pcargos.Valor, String) & "' METODO='" & pcargos.Metodo & "' FININCLUIDO='" & CType(pcargos.FinIncluido, String) & "' CUENTA='" & pcargos.Cuenta & "' />"
            End If

        Next

        xConfig += "</PRESTAMOSCARGOS>"
        Resp &= xConfig

        Resp &= generarNodoPrstmscc()

        Dim oAdicionales As Xml.XmlDocument
        oAdicionales = oLorrinix.get_AdicionalesPrestamoTrx(IdPrestamo, oCmdEjecutar)


        ' VALORESCAPTURAS appears only when at least one VCD node exists, and every VCD node is
        ' copied whole.
        If oAdicionales.SelectNodes("RESPUESTA/Prestamos/VCD").Count > 0 Then

            Resp &= "<VALORESCAPTURAS>"
            For Each nValores As Xml.XmlNode In oAdicionales.SelectNodes("RESPUESTA/Prestamos/VCD")
                Resp &= nValores.OuterXml
            Next
            Resp &= "</VALORESCAPTURAS>"

        End If

        Dim ConsumoM As Xml.XmlDocument = oLorrinix.get_MovimientosHistoricos(Ctivo, oCmdEjecutar)
        ' An ERROR node suppresses the section. A response with no GirosInfoHistorico nodes still
        ' yields an empty MOVIMIENTOS element.
        If ConsumoM.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
            Resp &= "<MOVIMIENTOS>"
            For Each ndato As Xml.XmlNode In ConsumoM.SelectNodes("RESPUESTA/GirosInfoHistorico")
                Resp &= ndato.OuterXml
            Next
            Resp &= "</MOVIMIENTOS>"
        End If
        ' SelectNodes("EXTRACTO") is evaluated from the document node, so it matches only a root
        ' element named EXTRACTO.
        xconfigExtracto.LoadXml(oLorrinix.extracto_getConfig())
        If xconfigExtracto.SelectSingleNode("RESPUESTA/ERROR") Is Nothing Then
            Resp &= "<CONFIGURACION>"
            For Each nCcu As Xml.XmlNode In xconfigExtracto.SelectNodes("EXTRACTO")
                Resp &= nCcu.OuterXml
            Next
            Resp &= "</CONFIGURACION>"
        End If

        ' generarNodoPrstmscc writes an apostrophe or a less-than sign as &apos; or &lt;, which the
        ' replacement turns into &amp;apos; and &amp;lt;, so both are put back.
        Return reemplazarCaracteresXML(Resp).Replace("&amp;apos;", "&apos;").Replace("&amp;lt;", "&lt;")


    End Function

End Class
