' Computes the amount of one named fee for the current PRSTSM record and, when asked, records it
' as a PrestamosCargos entry in oPrestamosCargos. The amount comes first from getValorAdmon. Only
' when that yields -1, or when the fee's configuration marks it FACTORK or SEGUROTD, is the fee's
' Cuota XML node evaluated by its Metodo attribute. Each Metodo branch derives the value from the
' node's Valor and the record's capital fields, from override XML files on disk, or from an
' existing charge. The insert step replaces any charge already found under the same name, and an
' unresolved fee returns 0.
Imports PrisaDex
Imports System.Xml
Imports ElraZo
Imports System.Xml.Serialization
Imports System.IO
Imports wnvhtmltopdf
Imports System.Data.SqlClient
Imports wnvpdfmerge
Imports Fachada
Imports System.Web
Imports System.Web.Services
Imports Trace
Imports WE7EncCLV
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Management

Partial Public Class PRSTSM
    ''' <summary>
    ''' Returns the value of the fee named by sTipoValor, and also writes it into oPrestamosCargos
    ''' when bInsert is True. When iCuota is not -1, it is the number of months added to
    ''' FechaInicial to pick dated factors for SEGUROTD and FACTORK, and it is also passed to
    ''' getValorAdmon. When dSaldoK is not -1, it replaces CapitalInicial as the base that a FACTORK
    ''' factor multiplies. The -1 defaults mean "not given", and -1 is also the internal "not yet
    ''' resolved" marker for the result.
    ''' </summary>
    Public Function calcularCuotaE(ByVal sTipoValor As String, ByVal bInsert As Boolean, Optional ByVal iCuota As Int32 = -1, Optional ByVal dSaldoK As Double = -1) As Double
        ' Built from gsIdKatios and used below only when gxCuotas holds no XML.
        Dim oFrnk As FRNKatios = New FRNKatios(gsIdKatios)
        Dim sValor As String
        Dim xd As XmlDocument
        Dim xn As XmlNode
        ' Must contain /RESPUESTA/row with a Cuota attribute whose value is itself an XML string
        ' of Cuotas/Cuota nodes; without it no configured Metodo is evaluated and only the
        ' getValorAdmon value (or 0) comes back.
        Dim odc As New XmlDocument
        ' ind and oFijas serve only the FACTORK branch, where ind counts qualifying SOLIDARIOS
        ' rows.
        Dim ind As Int32 = 0
        Dim oFijas As New XmlDocument
        xd = New XmlDocument
        ' gxCuotas supplies the fee XML directly when it is set; when it is empty, the product
        ' document for Producto is fetched through oFrnk instead.
        If gxCuotas = "" Then
            odc = oFrnk.empresa_DProductosxFondo(Producto)
        Else
            odc.LoadXml(gxCuotas)
        End If
        ' getValorAdmon is tried first, and any result other than -1 is returned unchanged unless
        ' the check below forces -1.
        Dim dValorCuota As Double = getValorAdmon(sTipoValor, "CUOTA", iCuota)
        If odc.SelectSingleNode("/RESPUESTA/row") IsNot Nothing AndAlso odc.SelectSingleNode("/RESPUESTA/row").Attributes("Cuota") IsNot Nothing Then
            ' The fee configuration is stored as text inside an attribute, so it must be parsed
            ' into its own document before it can be queried.
            xd.LoadXml(odc.SelectSingleNode("/RESPUESTA/row").Attributes("Cuota").Value)
            ' translate() is applied to the already upper-cased literal, not to the attribute, so
            ' only Cuota nodes whose Nombre is stored in upper case can match; for example,
            ' sTipoValor "aval" matches Nombre="AVAL" but not Nombre="Aval".
            xn = xd.SelectSingleNode("Cuotas/Cuota[@Nombre=translate('" & sTipoValor.ToUpper & "','abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")
            ' FACTORK and SEGUROTD fees discard the getValorAdmon value: their amount depends on
            ' capital, migrated charges or dated factor files, so forcing -1 sends them through
            ' the evaluation below.
            If xn IsNot Nothing AndAlso xn.Attributes("Metodo") IsNot Nothing AndAlso (xn.Attributes("Metodo").Value.Trim.ToUpper = "FACTORK" Or xn.Attributes("Metodo").Value.Trim.ToUpper = "SEGUROTD") Then
                dValorCuota = -1
            End If
        End If

        ' Configuration is evaluated only while the value is still unresolved.
        If dValorCuota = -1 Then
            Dim oDoc As New XmlDocument
            Dim oCuotas As New XmlDocument
            Dim sExcluir As String = Nothing
            ' Default used when the node has no IncluidoC attribute, giving FinIncluido 0 on
            ' inserted charges.
            Dim IncluidoC As String = "0"
            ' The charge under construction; every branch that inserts it replaces it with a fresh
            ' instance right after adding it to the list, so later assignments cannot touch the
            ' stored entry.
            Dim oCuota As New PrestamosCargos
            Dim bXMLSolicitado As Boolean = False
            If odc.SelectSingleNode("/RESPUESTA/row") IsNot Nothing Then
                If odc.SelectSingleNode("/RESPUESTA/row").Attributes("Cuota") IsNot Nothing Then
                    ' The Cuota attribute is parsed again into a separate document, and the node
                    ' taken from this one is what every branch reads.
                    oCuotas.LoadXml(odc.SelectSingleNode("/RESPUESTA/row").Attributes("Cuota").Value)
                    Dim xNode As XmlNode = oCuotas.SelectSingleNode("Cuotas/Cuota[@Nombre=translate('" & sTipoValor.ToUpper & "','abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")
                    If xNode IsNot Nothing Then
                        ' When aplicaCambioCondicionesMismoValorConcepto returns True, no Metodo
                        ' branch runs and dValorCuota keeps whatever it holds after that call, so
                        ' the final -1 check may still turn it into 0.
                        bXMLSolicitado = aplicaCambioCondicionesMismoValorConcepto(xNode, bInsert, dValorCuota)
                        If bXMLSolicitado Then
                        Else
                            If xNode.Attributes("IncluidoC") IsNot Nothing Then
                                IncluidoC = xNode.Attributes("IncluidoC").Value
                            End If
                            ' sValor rule: an Excluir attribute equal to "0" forces "0"; any other
                            ' Excluir value, or no Excluir at all, keeps Valor; a missing or empty
                            ' Valor gives "0". So Excluir="0" zeroes every amount derived from
                            ' sValor below unless a migrated charge overrides it.
                            If xNode.Attributes("Valor") IsNot Nothing AndAlso xNode.Attributes("Valor").Value <> "" Then
                                If xNode.Attributes("Excluir") IsNot Nothing Then
                                    If xNode.Attributes("Excluir").Value <> "0" Then
                                        sValor = xNode.Attributes("Valor").Value
                                    Else
                                        sValor = "0"
                                    End If
                                Else
                                    sValor = xNode.Attributes("Valor").Value
                                End If
                            Else
                                sValor = "0"
                            End If

                            ' Intervals are attached to oCuota before any branch fills it, so they
                            ' go with the charge inserted by whichever branch runs; SEGUROVEHICULO
                            ' loads them again after setting its fields.
                            If xNode.SelectSingleNode("INTERVALO") IsNot Nothing Then
                                cargarIntervalos(oCuota, xNode.SelectSingleNode("INTERVALO"))
                            End If
                            ' An unrecognised Metodo matches no Case and leaves dValorCuota at -1,
                            ' which is returned as 0.
                            Select Case xNode.Attributes("Metodo").Value.ToUpper
                                Case "SOLICITADO INICIAL APROX"
                                    If xNode.Attributes("Valor") IsNot Nothing Then
                                        ' A Valor containing "%" is a percentage of
                                        ' CapitalSolicitado; otherwise it is already a fraction.
                                        ' Example: "2%" with CapitalSolicitado 1,000,000 gives
                                        ' 1,000,000 × 0.02 = 20,000, and "0.015" gives 15,000. The
                                        ' percentage passes through Decimal before returning to
                                        ' Double.
                                        If sValor.Contains("%") Then
                                            dValorCuota = CapitalSolicitado * Convert.ToDouble(CDec(CDbl(sValor.Replace("%", "")) / 100))
                                            ' When the node carries Cambio, a non-empty
                                            ' ValorCalculado replaces the computed amount
                                            ' outright; otherwise the same formula is applied
                                            ' again, leaving the value as it was.
                                            If xNode.Attributes("Cambio") IsNot Nothing Then
                                                If xNode.Attributes("ValorCalculado") IsNot Nothing AndAlso xNode.Attributes("ValorCalculado").Value <> "" Then
                                                    dValorCuota = CDec(xNode.Attributes("ValorCalculado").Value)
                                                Else
                                                    dValorCuota = CapitalSolicitado * Convert.ToDouble(CDec(CDbl(sValor.Replace("%", "")) / 100))
                                                End If
                                            End If
                                        Else
                                            dValorCuota = CapitalSolicitado * Convert.ToDouble(CDec(sValor))
                                            If xNode.Attributes("Cambio") IsNot Nothing Then
                                                If xNode.Attributes("ValorCalculado") IsNot Nothing AndAlso xNode.Attributes("ValorCalculado").Value <> "" Then
                                                    dValorCuota = CDec(xNode.Attributes("ValorCalculado").Value)
                                                Else
                                                    dValorCuota = CapitalSolicitado * Convert.ToDouble(CDec(sValor))
                                                End If
                                            End If
                                        End If
                                        ' Insert-or-replace: a charge that buscarCargo finds under
                                        ' the upper-cased name is deleted first, then the new one
                                        ' is added. Valor holds the derived amount rounded to
                                        ' loParametros.Decimales, while ValorCargo keeps the
                                        ' configured sValor.
                                        If bInsert Then
                                            oCuota.IdPrestamo = IdPrestamo
                                            oCuota.TipoCargo = "CUOTA"
                                            oCuota.Nombre = xNode.Attributes("Nombre").Value.ToUpper
                                            oCuota.Valor = Math.Round(dValorCuota, loParametros.Decimales)
                                            oCuota.FinIncluido = CInt(IncluidoC)
                                            oCuota.Metodo = "SOLICITADO INICIAL APROX"
                                            oCuota.Cuenta = ""
                                            oCuota.ValorCargo = CDbl(sValor)
                                            If buscarCargo(oCuota.Nombre) Is Nothing Then
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            Else
                                                deleteCargo(oCuota.Nombre)
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            End If
                                        End If

                                    End If
                                ' Same percentage-or-fraction rule, but the base depends on
                                ' BufferGeneral8: "CCondiciones" uses PRSTMSSALDOS.SaldoCapital
                                ' and any other value uses CapitalInicial. A null value sends only
                                ' the fraction case to the Fijas.xml lookup; the percentage case
                                ' then uses CapitalInicial.
                                Case "CAPITAL INICIAL APROX"
                                    If xNode.Attributes("Valor") IsNot Nothing Then
                                        If sValor.Contains("%") Then
                                            If oloParametros.BufferGeneral8 IsNot Nothing AndAlso oloParametros.BufferGeneral8 = "CCondiciones" Then
                                                ' Example: SaldoCapital 800,000 with Valor "1.5%"
                                                ' gives 800,000 × 0.015 = 12,000.
                                                dValorCuota = PRSTMSSALDOS.SaldoCapital * Convert.ToDouble(CDec(CDbl(sValor.Replace("%", "")) / 100))
                                                If xNode.Attributes("Cambio") IsNot Nothing Then
                                                    If xNode.Attributes("ValorCalculado") IsNot Nothing AndAlso xNode.Attributes("ValorCalculado").Value <> "" Then
                                                        dValorCuota = CDec(xNode.Attributes("ValorCalculado").Value)
                                                    Else
                                                        dValorCuota = PRSTMSSALDOS.SaldoCapital * Convert.ToDouble(CDec(CDbl(sValor.Replace("%", "")) / 100))
                                                    End If
                                                End If
                                            Else
                                                dValorCuota = CapitalInicial * Convert.ToDouble(CDec(CDbl(sValor.Replace("%", "")) / 100))
                                                If xNode.Attributes("Cambio") IsNot Nothing Then
                                                    If xNode.Attributes("ValorCalculado") IsNot Nothing AndAlso xNode.Attributes("ValorCalculado").Value <> "" Then
                                                        dValorCuota = CDec(xNode.Attributes("ValorCalculado").Value)
                                                    Else
                                                        dValorCuota = CapitalInicial * Convert.ToDouble(CDec(CDbl(sValor.Replace("%", "")) / 100))
                                                    End If
                                                End If
                                            End If
                                        Else
                                            If oloParametros.BufferGeneral8 IsNot Nothing Then
                                                If oloParametros.BufferGeneral8 = "CCondiciones" Then
                                                    dValorCuota = PRSTMSSALDOS.SaldoCapital * Convert.ToDouble(CDec(sValor))
                                                    If xNode.Attributes("Cambio") IsNot Nothing Then
                                                        If xNode.Attributes("ValorCalculado") IsNot Nothing AndAlso xNode.Attributes("ValorCalculado").Value <> "" Then
                                                            dValorCuota = CDec(xNode.Attributes("ValorCalculado").Value)
                                                        Else
                                                            dValorCuota = PRSTMSSALDOS.SaldoCapital * Convert.ToDouble(CDec(sValor))
                                                        End If
                                                    End If
                                                Else
                                                    dValorCuota = CapitalInicial * Convert.ToDouble(CDec(sValor))
                                                    If xNode.Attributes("Cambio") IsNot Nothing Then
                                                        If xNode.Attributes("ValorCalculado") IsNot Nothing AndAlso xNode.Attributes("ValorCalculado").Value <> "" Then
                                                            dValorCuota = CDec(xNode.Attributes("ValorCalculado").Value)
                                                        Else
                                                            dValorCuota = CapitalInicial * Convert.ToDouble(CDec(sValor))
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                Dim xFijas As XmlDocument = New XmlDocument
                                                ' Fijas.xml is read from a fixed local path. When it
                                                ' lists a SOLICITUD whose ID equals Solicitud, the
                                                ' fraction applies to CapitalSolicitado, otherwise
                                                ' to CapitalInicial. Example: Valor "0.01",
                                                ' CapitalInicial 2,000,000 and no listed ID give
                                                ' 20,000.
                                                xFijas.Load("C:\Desarrollo\BD\Fijas.xml")
                                                If xFijas.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Solicitud & "']") IsNot Nothing Then
                                                    dValorCuota = CapitalSolicitado * Convert.ToDouble(CDec(sValor))
                                                Else
                                                    dValorCuota = CapitalInicial * Convert.ToDouble(CDec(sValor))
                                                End If
                                                If xNode.Attributes("Cambio") IsNot Nothing Then
                                                    If xNode.Attributes("ValorCalculado") IsNot Nothing AndAlso xNode.Attributes("ValorCalculado").Value <> "" Then
                                                        dValorCuota = CDec(xNode.Attributes("ValorCalculado").Value)
                                                    Else
                                                        ' Recomputes with the same base choice the Fijas
                                                        ' lookup made above.
                                                        dValorCuota = If(xFijas.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Solicitud & "']") IsNot Nothing, CapitalSolicitado, CapitalInicial) * Convert.ToDouble(CDec(sValor))
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Metodo is recorded as CAPITAL INICIAL APROX whichever
                                        ' base was used to compute the amount.
                                        If bInsert Then
                                            oCuota.IdPrestamo = IdPrestamo
                                            oCuota.TipoCargo = "CUOTA"
                                            oCuota.Nombre = xNode.Attributes("Nombre").Value.ToUpper
                                            oCuota.Valor = Math.Round(dValorCuota, loParametros.Decimales)
                                            oCuota.FinIncluido = CInt(IncluidoC)
                                            oCuota.Metodo = "CAPITAL INICIAL APROX"
                                            oCuota.Cuenta = ""
                                            oCuota.ValorCargo = CDbl(sValor)
                                            If buscarCargo(oCuota.Nombre) Is Nothing Then
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            Else
                                                deleteCargo(oCuota.Nombre)
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            End If
                                        End If

                                    End If

                                ' FIJO takes sValor as the amount itself with no capital base, and
                                ' stores ValorCargo as 0 instead of the configured Valor.
                                Case "FIJO"
                                    If xNode.Attributes("Valor") IsNot Nothing Then
                                        dValorCuota = CDbl(sValor)
                                        If bInsert Then
                                            oCuota.IdPrestamo = IdPrestamo
                                            oCuota.TipoCargo = "CUOTA"
                                            oCuota.Nombre = xNode.Attributes("Nombre").Value.ToUpper
                                            oCuota.Valor = Math.Round(dValorCuota, loParametros.Decimales)
                                            oCuota.FinIncluido = CInt(IncluidoC)
                                            oCuota.Metodo = "FIJO"
                                            oCuota.Cuenta = ""
                                            oCuota.ValorCargo = 0
                                            If buscarCargo(oCuota.Nombre) Is Nothing Then
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            Else
                                                deleteCargo(oCuota.Nombre)
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            End If
                                        End If

                                    End If
                                ' SEGUROTD starts from sValor as an amount; this base is the
                                ' fallback for every path of the dated lookup below.
                                Case "SEGUROTD"
                                    If xNode.Attributes("Valor") IsNot Nothing Then
                                        dValorCuota = CDbl(sValor)
                                        ' A charge returned by buscarCargoMigr under the trimmed
                                        ' upper-case Nombre replaces sValor entirely with its
                                        ' ValorCargo, even when Excluir had forced "0".
                                        If buscarCargoMigr(xNode.Attributes("Nombre").Value.Trim.ToUpper) IsNot Nothing Then
                                            sValor = buscarCargoMigr(xNode.Attributes("Nombre").Value.Trim.ToUpper).ValorCargo
                                            dValorCuota = CDbl(sValor)
                                        End If
                                        ' The dated override applies only when a specific month
                                        ' offset was requested and the XMLSeguros file named after
                                        ' IdKatios exists at the fixed path; with iCuota = -1 the
                                        ' base stands.
                                        If iCuota <> -1 Then
                                            If System.IO.File.Exists("C:\Desarrollo\BD\XMLSeguros" & IdKatios.Trim.ToUpper & ".xml") Then
                                                Try
                                                    Dim xdSeguros As XmlDocument = New XmlDocument
                                                    xdSeguros.Load("C:\Desarrollo\BD\XMLSeguros" & IdKatios.Trim.ToUpper & ".xml")
                                                    If xdSeguros IsNot Nothing AndAlso xdSeguros.OuterXml <> "" Then
                                                        ' Looks for the CREDITO entry for this Ctivo with
                                                        ' METODO SEGUROTD. If there is no entry, the
                                                        ' document is empty, or any exception occurs while
                                                        ' reading, the value falls back to sValor.
                                                        Dim oCreditoSeg As XmlNode = xdSeguros.DocumentElement.SelectSingleNode("CREDITO[@CTIVO='" & Ctivo & "' and @METODO='SEGUROTD']")
                                                        If oCreditoSeg IsNot Nothing Then
                                                            Dim bencontrado As Boolean = False
                                                            ' FACTOR nodes are scanned in document order, and
                                                            ' the first one whose window contains the target
                                                            ' date decides the result. Factors lacking either
                                                            ' date attribute, or with dates that do not parse,
                                                            ' are skipped.
                                                            For Each oCoberturas As XmlNode In oCreditoSeg.SelectNodes("FACTOR")
                                                                If oCoberturas.Attributes("FECHAINI") IsNot Nothing And oCoberturas.Attributes("FECHAFIN") IsNot Nothing Then
                                                                    Dim fechaIni As DateTime
                                                                    Dim fechaFin As DateTime
                                                                    ' The target date is FechaInicial moved forward
                                                                    ' iCuota months. It and both window ends are
                                                                    ' compared as yyyy/MM/dd strings converted back to
                                                                    ' dates, so time of day is ignored and both ends are
                                                                    ' inclusive. Example: with iCuota 3, a factor whose
                                                                    ' window runs from two to six months after
                                                                    ' FechaInicial matches.
                                                                    If DateTime.TryParse(oCoberturas.Attributes("FECHAINI").Value, fechaIni) And
                                                                DateTime.TryParse(oCoberturas.Attributes("FECHAFIN").Value, fechaFin) Then
                                                                        ' Comparar fechas
                                                                        If Date.Compare(FechaInicial.AddMonths(iCuota).ToString("yyyy/MM/dd"), fechaIni.ToString("yyyy/MM/dd")) >= 0 And Date.Compare(FechaInicial.AddMonths(iCuota).ToString("yyyy/MM/dd"), fechaFin.ToString("yyyy/MM/dd")) <= 0 Then
                                                                            Dim resultado As Double
                                                                            ' A matching factor with a non-numeric VALOR falls
                                                                            ' back to sValor but still ends the scan. A numeric
                                                                            ' VALOR also overwrites sValor, so the inserted
                                                                            ' ValorCargo equals the applied factor.
                                                                            If Not Double.TryParse(oCoberturas.Attributes("VALOR").Value, resultado) Then
                                                                                dValorCuota = CDbl(sValor)
                                                                            Else
                                                                                sValor = CDbl(oCoberturas.Attributes("VALOR").Value)
                                                                                dValorCuota = CDbl(oCoberturas.Attributes("VALOR").Value)
                                                                                bencontrado = True
                                                                            End If
                                                                            Exit For
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                            ' No window matched, so the base value is used.
                                                            If Not bencontrado Then
                                                                dValorCuota = CDbl(sValor)
                                                            End If
                                                        Else
                                                            dValorCuota = CDbl(sValor)
                                                        End If
                                                    Else
                                                        dValorCuota = CDbl(sValor)
                                                    End If
                                                Catch ex As Exception
                                                    dValorCuota = CDbl(sValor)
                                                End Try
                                            End If
                                        End If
                                        ' Stored like the other branches; ValorCargo reflects any
                                        ' factor taken from the dated file.
                                        If bInsert Then
                                            oCuota.IdPrestamo = IdPrestamo
                                            oCuota.TipoCargo = "CUOTA"
                                            oCuota.Nombre = xNode.Attributes("Nombre").Value.ToUpper
                                            oCuota.Valor = Math.Round(dValorCuota, loParametros.Decimales)
                                            oCuota.FinIncluido = CInt(IncluidoC)
                                            oCuota.Metodo = "SEGUROTD"
                                            oCuota.Cuenta = ""
                                            oCuota.ValorCargo = CDbl(sValor)
                                            If buscarCargo(oCuota.Nombre) Is Nothing Then
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            Else
                                                deleteCargo(oCuota.Nombre)
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            End If
                                        End If
                                    End If
                                ' FACTORK treats sValor, or a migrated charge's ValorCargo, as a
                                ' factor rather than an amount; it is multiplied by capital
                                ' further down.
                                Case "FACTORK"
                                    If xNode.Attributes("Valor") IsNot Nothing Then
                                        dValorCuota = CDbl(sValor)
                                        If buscarCargoMigr(xNode.Attributes("Nombre").Value.Trim.ToUpper) IsNot Nothing Then
                                            sValor = buscarCargoMigr(xNode.Attributes("Nombre").Value.Trim.ToUpper).ValorCargo
                                            dValorCuota = CDbl(sValor)
                                        End If
                                        ' The dated factor table is consulted only when a month
                                        ' offset is given, IdKatios is "FSM" and the base factor
                                        ' is positive. A missing file resets the factor to sValor,
                                        ' and lookup failures behave as in SEGUROTD.
                                        If iCuota <> -1 AndAlso IdKatios.Trim.ToUpper = "FSM" AndAlso dValorCuota > 0 Then
                                            If System.IO.File.Exists("C:\Desarrollo\BD\XMLSeguros" & IdKatios.Trim.ToUpper & ".xml") Then
                                                Try
                                                    Dim xdSeguros As XmlDocument = New XmlDocument
                                                    xdSeguros.Load("C:\Desarrollo\BD\XMLSeguros" & IdKatios.Trim.ToUpper & ".xml")
                                                    If xdSeguros IsNot Nothing AndAlso xdSeguros.OuterXml <> "" Then
                                                        Dim oCreditoSeg As XmlNode = xdSeguros.DocumentElement.SelectSingleNode("CREDITO[@CTIVO='" & Ctivo & "' and @METODO='FACTORK']")
                                                        If oCreditoSeg IsNot Nothing Then
                                                            Dim bencontrado As Boolean = False
                                                            For Each oCoberturas As XmlNode In oCreditoSeg.SelectNodes("FACTOR")
                                                                If oCoberturas.Attributes("FECHAINI") IsNot Nothing And oCoberturas.Attributes("FECHAFIN") IsNot Nothing Then
                                                                    Dim fechaIni As DateTime
                                                                    Dim fechaFin As DateTime
                                                                    If DateTime.TryParse(oCoberturas.Attributes("FECHAINI").Value, fechaIni) And
                                                                DateTime.TryParse(oCoberturas.Attributes("FECHAFIN").Value, fechaFin) Then
                                                                        ' Comparar fechas
                                                                        If Date.Compare(FechaInicial.AddMonths(iCuota).ToString("yyyy/MM/dd"), fechaIni.ToString("yyyy/MM/dd")) >= 0 And Date.Compare(FechaInicial.AddMonths(iCuota).ToString("yyyy/MM/dd"), fechaFin.ToString("yyyy/MM/dd")) <= 0 Then
                                                                            Dim resultado As Double
                                                                            ' Unlike SEGUROTD, a matching factor does not
                                                                            ' overwrite sValor, so ValorCargo keeps the base
                                                                            ' factor while Valor reflects the dated one.
                                                                            If Not Double.TryParse(oCoberturas.Attributes("VALOR").Value, resultado) Then
                                                                                dValorCuota = CDbl(sValor)
                                                                            Else
                                                                                dValorCuota = CDbl(oCoberturas.Attributes("VALOR").Value)
                                                                                bencontrado = True
                                                                            End If
                                                                            Exit For
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                            If Not bencontrado Then
                                                                dValorCuota = CDbl(sValor)
                                                            End If
                                                        Else
                                                            dValorCuota = CDbl(sValor)
                                                        End If
                                                    Else
                                                        dValorCuota = CDbl(sValor)
                                                    End If
                                                Catch ex As Exception
                                                    dValorCuota = CDbl(sValor)
                                                End Try
                                            Else
                                                dValorCuota = CDbl(sValor)
                                            End If
                                        End If
                                        ' Factor times capital, using dSaldoK when given and
                                        ' CapitalInicial otherwise. Example: factor 0.0005 and
                                        ' CapitalInicial 10,000,000 give 5,000, rounded to
                                        ' loParametros.Decimales.
                                        If dSaldoK = -1 Then
                                            dValorCuota = Math.Round(CapitalInicial * dValorCuota, loParametros.Decimales)
                                        Else
                                            dValorCuota = Math.Round(dSaldoK * dValorCuota, loParametros.Decimales)
                                        End If

                                        ' When Solidarios holds XML, the amount is multiplied by
                                        ' the number of SOLIDARIOS/Row/TipoDoc elements whose
                                        ' trimmed text contains "1" or "2"; a text such as "12"
                                        ' counts once. Example: 5,000 with two such rows gives
                                        ' 10,000, and with no such rows it gives 0.
                                        If Solidarios IsNot Nothing Then
                                            oFijas.LoadXml(Solidarios)
                                            ind = 0
                                            For Each oTipoDoc As XmlNode In oFijas.SelectNodes("SOLIDARIOS/Row/TipoDoc")
                                                If oTipoDoc.InnerText.Trim.ToUpper.Contains("1") Or oTipoDoc.InnerText.Trim.ToUpper.Contains("2") Then
                                                    ind += 1
                                                End If
                                            Next
                                            dValorCuota = Math.Round(dValorCuota * ind, loParametros.Decimales)
                                        End If

                                        If bInsert Then
                                            oCuota.IdPrestamo = IdPrestamo
                                            oCuota.TipoCargo = "CUOTA"
                                            oCuota.Nombre = xNode.Attributes("Nombre").Value.ToUpper
                                            oCuota.Valor = Math.Round(dValorCuota, loParametros.Decimales)
                                            oCuota.FinIncluido = CInt(IncluidoC)
                                            oCuota.Metodo = "FACTORK"
                                            oCuota.Cuenta = ""
                                            oCuota.ValorCargo = CDbl(sValor)
                                            If buscarCargo(oCuota.Nombre) Is Nothing Then
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            Else
                                                deleteCargo(oCuota.Nombre)
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            End If
                                        End If
                                    End If
                                ' AVAL applies only when getValorConfiguracion("AVAL") is true.
                                ' The amount is CapitalSolicitado divided by 1000, ignoring Valor;
                                ' for example, 5,000,000 gives 5,000. When the setting is false,
                                ' the value stays -1 and 0 is returned.
                                Case "AVAL"
                                    If getValorConfiguracion("AVAL") Then
                                        dValorCuota = CapitalSolicitado / 1000
                                        If bInsert Then
                                            oCuota.IdPrestamo = IdPrestamo
                                            oCuota.TipoCargo = "CUOTA"
                                            ' The charge name is fixed to "AVAL" rather than taken
                                            ' from the node.
                                            oCuota.Nombre = "AVAL"
                                            oCuota.Valor = Math.Round(dValorCuota, loParametros.Decimales)
                                            oCuota.FinIncluido = CInt(IncluidoC)
                                            oCuota.Metodo = "AVAL"
                                            oCuota.Cuenta = ""
                                            oCuota.ValorCargo = CDbl(sValor)
                                            If buscarCargo(oCuota.Nombre) Is Nothing Then
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            Else
                                                deleteCargo(oCuota.Nombre)
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            End If
                                        End If
                                    End If
                                ' SEGUROVEHICULO needs a charge named "TASA SEGURO VEHICULO"
                                ' already in oPrestamosCargos, so that charge must have been
                                ' inserted by an earlier call. Without it, or without the Valor,
                                ' CUOTAF or CUOTAI attributes, the result is 0.
                                Case "SEGUROVEHICULO"

                                    Dim oCuotaFij As PrestamosCargos = oPrestamosCargos.Find(Function(itm) itm.Nombre = "TASA SEGURO VEHICULO")
                                    If xNode.Attributes("Valor") IsNot Nothing AndAlso xNode.Attributes("CUOTAF") IsNot Nothing AndAlso xNode.Attributes("CUOTAI") IsNot Nothing AndAlso oCuotaFij IsNot Nothing Then
                                        Dim iMesesSegV As Integer = xNode.Attributes("CUOTAF").Value
                                        ' Level payment from Financial.Pmt. The rate is that
                                        ' charge's ValorCargo read as a percent per period, CUOTAF
                                        ' is the number of periods, and sValor is the present
                                        ' value. Pmt returns the payment as a negative number,
                                        ' hence the × -1. Example: ValorCargo 1, CUOTAF 12 and
                                        ' Valor 1,200,000 give about 106,618.55.
                                        dValorCuota = Math.Round(Microsoft.VisualBasic.Financial.Pmt(oCuotaFij.ValorCargo / 100, iMesesSegV, CDec(sValor), 0, DueDate.EndOfPeriod) * -1, loParametros.Decimales)
                                        ' When AJCuota is 1 to 3, a positive payment is rounded to
                                        ' a multiple of 10^AJCuota, going up only when the dropped
                                        ' digits exceed half of that unit.
                                        If dValorCuota > 0 And oloParametros.AJCuota > 0 And oloParametros.AJCuota < 4 Then
                                            ' Example with AJCuota 3: 123,456.78 formats as
                                            ' "123457", splitting into al "123" and cd "457";
                                            ' 0.457 is not above 0.5, so the result is 123,000.
                                            ' 123,789 gives 124,000, and exactly "500" rounds
                                            ' down. Padding to AJCuota+1 digits keeps al
                                            ' non-empty, so 45 with AJCuota 2 becomes "045" and
                                            ' rounds to 0.
                                            Dim sCuota As String = Format(dValorCuota, "#########").PadLeft(oloParametros.AJCuota + 1, "0"c)
                                            Dim al As String = Left(sCuota, sCuota.Length - oloParametros.AJCuota)
                                            Dim cd As String = Right(sCuota, oloParametros.AJCuota)
                                            Dim de As String = CDbl(cd) / (10 ^ oloParametros.AJCuota)
                                            If CDbl(de) > 0.5 Then
                                                dValorCuota = (CDbl(al) + 1) * (10 ^ oloParametros.AJCuota)
                                            Else
                                                dValorCuota = CDbl(al) * (10 ^ oloParametros.AJCuota)
                                            End If
                                        End If
                                        If bInsert Then
                                            oCuota.IdPrestamo = IdPrestamo
                                            oCuota.TipoCargo = "CUOTA"
                                            oCuota.Nombre = xNode.Attributes("Nombre").Value.ToUpper
                                            oCuota.Valor = Math.Round(dValorCuota, loParametros.Decimales)
                                            oCuota.FinIncluido = CInt(IncluidoC)
                                            oCuota.Metodo = "SEGUROVEHICULO"
                                            oCuota.Cuenta = ""
                                            oCuota.ValorCargo = CDbl(sValor)
                                            If xNode.SelectSingleNode("INTERVALO") IsNot Nothing Then
                                                cargarIntervalos(oCuota, xNode.SelectSingleNode("INTERVALO"))
                                            End If
                                            ' With Excluir "0", the stored charge gets zero Valor
                                            ' and ValorCargo, and the rounded amount is subtracted
                                            ' from the returned value. Because sValor was already
                                            ' forced to "0", the payment computed above is 0 in
                                            ' that case. This adjustment happens only on the
                                            ' insert path.
                                            If xNode.Attributes("Excluir") IsNot Nothing Then
                                                If xNode.Attributes("Excluir").Value = "0" Then
                                                    dValorCuota = dValorCuota - oCuota.Valor
                                                    oCuota.Valor = 0
                                                    oCuota.ValorCargo = 0
                                                End If
                                            End If
                                            If buscarCargo(oCuota.Nombre) Is Nothing Then
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            Else
                                                deleteCargo(oCuota.Nombre)
                                                oPrestamosCargos.Add(oCuota)
                                                oCuota = New PrestamosCargos
                                            End If
                                        End If
                                    End If

                            End Select
                        End If

                    End If
                End If
            End If

        End If
        ' Any path that left the -1 marker in place returns 0, so callers never receive the
        ' unresolved marker from an unmatched or skipped fee.
        If dValorCuota = -1 Then
            dValorCuota = 0
        End If
        Return dValorCuota
    End Function

End Class
