' Builds a PRSTSM loan from an XML document and loads its administrative charges. The constructor
' parses the XML, reads the loan id and company document fields, and fetches the additionals and
' venta XML through a FRNLorrinix instance. If a stored loan is found and no modification is
' requested, it copies that loan; otherwise it fills itself with CompletarDatos. Either path may
' take figures from the VXF node of the venta XML, computes the instalment with Pmt under the
' configured rounding mode, and may round it to a multiple of 10, 100 or 1000 and back-solve
' Interes with Rate. It then sets ValorCuotaTotal through getDPagosCuota, and
' cargarImpuestosAlPrestamo runs at the end whether or not XML was given.
Imports System.Xml
Imports PrisaDex
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Partial Public Class PRSTSM


#Region "Contructor"

    ''' <summary>
    ''' Crear Objeto PRESTAMOS
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal isIdkatios As String, sTDUsuarioActivo As String, sNDUsuarioActivo As String, ByVal sUrlStorage As String, _
                   ByVal xDoc As String, ByVal oMod As Boolean, Optional ByVal bIncopr As Boolean = True, Optional ByVal sCuotas As String = "", _
                   Optional ByVal sAdministrativos As String = "", Optional ByVal sDias As String = "", Optional ByVal iloParametros As Parametros = Nothing, _
                   Optional ByVal bValoresVenta As Boolean = False, Optional ByVal sIdProYVentaIn As String = "")
        ' culture() runs before any XML text below is converted with CDbl, CInt or CDec.
        culture()
        Dim e, i, Parte2 As String

        Dim vr1 As Double

        Dim iDec As String
        Dim oDoc As New XmlDocument()
        Dim sAjusteCuota As String = String.Empty

        Dim sIdPrestamo As String

        ' Caller-supplied parameters replace the default set. A non-empty ModPrestamo string is
        ' converted to Boolean and overrides the oMod argument, so it decides which branch runs
        ' below; text that is neither True/False nor numeric raises InvalidCastException.
        If iloParametros IsNot Nothing Then
            oloParametros = iloParametros
            If Not oloParametros.ModPrestamo Is Nothing AndAlso Not oloParametros.ModPrestamo.Equals(String.Empty) Then
                oMod = oloParametros.ModPrestamo
            End If
        Else
            ' Without parameters Decimales is 0, so the REDONDEO mode below rounds instalments to
            ' whole units.
            oloParametros = New Parametros()
            oloParametros.Decimales = 0
        End If
        Me.sTDUsuarioActivo = sTDUsuarioActivo
        Me.sNDUsuarioActivo = sNDUsuarioActivo
        Me.sUrlStorage = sUrlStorage

        ' These strings steer later steps: a non-empty gxDias triggers calcularIncorporacion in
        ' the copy path, gxCuotas selects the flag passed to getDPagosCuota, and a non-empty
        ' gxAdministrativos makes cargarAdministrativos() return False.
        iAprox = 0
        gxCuotas = sCuotas
        gxAdministrativos = sAdministrativos
        gxDias = sDias

        ' With an empty xDoc nothing is loaded or calculated here, and the constructor goes
        ' straight to cargarImpuestosAlPrestamo.
        If Not xDoc = "" Then
            ' gsIdLorrinix must be set here because both cargarAdministrativos overloads build
            ' their FRNLorrinix from it.
            gsIdLorrinix = isIdkatios
            With New FRNLorrinix(isIdkatios)
                ' The adjustment setting is read once and picks the rounding of every Pmt result
                ' below. REDONDEO (trimmed, case-insensitive) rounds to Decimales places, while
                ' PISO and any other value, empty included, floor to a whole number.
                sAjusteCuota = .getConfiguracionAjusteValor()

                sIdPrestamo = ""

                Dim oPres As PRSTSM

                Dim xCopyDoc As New XmlDocument()
                ' LoadXml throws XmlException on malformed text, so a non-empty xDoc must be
                ' well-formed. The header paths below are absolute and expect a PRESTAMO root.
                xCopyDoc.LoadXml(xDoc)
                ' Missing header nodes are tolerated: sIdPrestamo stays empty, and TDocEmpresa and
                ' NDocEmpresa keep their previous values.
                If Not xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo") Is Nothing Then
                    sIdPrestamo = xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo").InnerText
                End If
                If Not xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocEmpresa") Is Nothing Then
                    TDocEmpresa = xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/TDocEmpresa").InnerText
                End If
                If Not xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocEmpresa") Is Nothing Then
                    NDocEmpresa = xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/NDocEmpresa").InnerText
                End If

                ' The stored loan is fetched only when an IdPrestamo is present. Otherwise oPres
                ' stays Nothing and the CompletarDatos branch below runs whatever oMod says.
                If Not sIdPrestamo = "" Then
                    oPres = .get_OPrestamo(sIdPrestamo, "1")
                    If Not oPres Is Nothing Then
                        oPres.cargarAdministrativos()
                    End If
                    ' Inline additionals take precedence, but only when ADICIONALES has child
                    ' nodes. An empty or absent element falls back to the stored additionals for
                    ' this loan id.
                    If xCopyDoc.DocumentElement.SelectSingleNode("ADICIONALESGRUPO") IsNot Nothing AndAlso xCopyDoc.DocumentElement.SelectSingleNode("ADICIONALESGRUPO/ADICIONALES") IsNot Nothing AndAlso xCopyDoc.DocumentElement.SelectSingleNode("ADICIONALESGRUPO/ADICIONALES").HasChildNodes Then
                        gxAdicionales.LoadXml(xCopyDoc.DocumentElement.SelectSingleNode("ADICIONALESGRUPO").OuterXml)
                    Else
                        gxAdicionales = .get_AdicionalesPrestamo(sIdPrestamo)
                    End If
                    ' gxADDinamicos receives just the ADICIONALES element, and it is loaded
                    ' whenever that element exists, even if it has no children.
                    If Not xCopyDoc.SelectSingleNode("/PRESTAMO/ADICIONALESGRUPO/ADICIONALES") Is Nothing Then
                        gxADDinamicos.LoadXml(xCopyDoc.SelectSingleNode("/PRESTAMO/ADICIONALESGRUPO/ADICIONALES").OuterXml)
                    End If
                    ' The venta XML is fetched here only when IdCuentaOrden is already set on this
                    ' instance. The project id found is kept in sProyectoProyectoVentaActivo for
                    ' the lookup.
                    If Not IdCuentaOrden Is Nothing Then
                        sProyectoProyectoVentaActivo = .get_getProyectoVenta(IdCuentaOrden, "")
                        gxVenta = .get_VentaPrestamo(sIdPrestamo, sProyectoProyectoVentaActivo)
                    End If
                End If
                ' This repeats the inline load outside the id check, so a document without
                ' IdPrestamo still gets its additionals; with an id, the same content may be
                ' loaded twice.
                If xCopyDoc.DocumentElement.SelectSingleNode("ADICIONALESGRUPO/ADICIONALES") IsNot Nothing AndAlso xCopyDoc.DocumentElement.SelectSingleNode("ADICIONALESGRUPO/ADICIONALES").HasChildNodes Then
                    gxAdicionales.LoadXml(xCopyDoc.DocumentElement.SelectSingleNode("ADICIONALESGRUPO").OuterXml)
                End If
                ' Copy path: a stored loan is taken over and its figures recalculated. A new loan,
                ' or a modification with oMod True, goes to CompletarDatos instead.
                If Not oPres Is Nothing AndAlso oMod = False Then
                    CopiarPrestamo(oPres)


                    ' With bValoresVenta, each attribute present on the VXF node overwrites the
                    ' matching value on both oPres and this instance, and absent attributes leave
                    ' values as they were. A non-blank sIdProYVentaIn replaces the project id
                    ' before the fetch.
                    If bValoresVenta = True Then
                        gxVenta = New XmlDocument()
                        If Not sIdProYVentaIn.Trim().Equals(String.Empty) Then
                            oPres.IdProyectoVenta = sIdProYVentaIn
                            oPres.sProyectoProyectoVentaActivo = sIdProYVentaIn
                        End If
                        gxVenta = .get_VentaPrestamo(oPres.IdPrestamo, oPres.IdProyectoVenta)
                        If Not gxVenta.SelectSingleNode("//VXF") Is Nothing Then
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial") Is Nothing Then
                                oPres.CapitalInicial = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial").Value)
                                CapitalInicial = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado") Is Nothing Then
                                oPres.CapitalSolicitado = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado").Value)
                                CapitalSolicitado = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo") Is Nothing Then
                                oPres.Plazo = CInt(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo").Value)
                                Plazo = CInt(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente") Is Nothing Then
                                oPres.ValorCuotaCorriente = CDec(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente").Value)
                                ValorCuotaCorriente = CDec(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos") Is Nothing Then
                                ' OtrosCargos is read after ValorCuotaCorriente, so the total
                                ' builds on the venta instalment when both are present; for
                                ' example 94 plus 6 gives 100. These values are parsed with the
                                ' current culture, and non-numeric text throws.
                                oPres.ValorCuotaTotal = oPres.ValorCuotaCorriente + CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos").Value)
                                ValorCuotaTotal = ValorCuotaCorriente + CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes") Is Nothing Then
                                oPres.Interes = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes").Value)
                                Interes = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes").Value)
                            End If
                        End If
                    End If

                    ' PRSTMSSALDOS must exist before the CCondiciones formulas read Cpagadas and
                    ' SaldoCapital.
                    If PRSTMSSALDOS Is Nothing Then
                        PRSTMSSALDOS = New PrestamosSdos()
                    End If

                    ' Incorporation and administrative charges are recalculated here only when
                    ' their inputs were passed to the constructor.
                    If Not gxDias = "" Then
                        calcularIncorporacion()
                    End If
                    If Not sAdministrativos = "" Then
                        calcularAdminitrativos(False)
                    End If
                    ' Under CCondiciones the rate comes from the Intereses node, and the
                    ' instalment amortises SaldoCapital over the unpaid instalments; for example
                    ' Plazo 12 with 4 paid gives 8 periods. Otherwise CapitalInicial is spread
                    ' over the whole Plazo.
                    If Not oloParametros.BufferGeneral8 Is Nothing Then
                        If oloParametros.BufferGeneral8 = "CCondiciones" Then
                            If Not xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses") Is Nothing Then
                                Interes = CDbl(xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses").InnerText)
                            End If
                            Dim sTipoRedondeo As String = sAjusteCuota.Trim().ToUpper()
                            If sTipoRedondeo = "REDONDEO" Then
                                ' Interes is a percentage, hence the division by 100. Pmt returns
                                ' a negative payment for a positive principal, so the sign is
                                ' flipped.
                                ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                            ElseIf sTipoRedondeo = "PISO" Then
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod) * -1)
                            Else
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod) * -1)
                            End If
                        Else
                            Dim sTipoRedondeo As String = sAjusteCuota.Trim().ToUpper()
                            If sTipoRedondeo = "REDONDEO" Then
                                ' Example: Interes 2, Plazo 12 and CapitalInicial 1000 give a Pmt
                                ' of about -94.56. Flipped and rounded with Decimales 0 this is
                                ' 95, while PISO or any other mode gives 94.
                                ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                            ElseIf sTipoRedondeo = "PISO" Then
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                            Else
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                            End If
                        End If
                    Else
                        Dim sTipoRedondeo As String = sAjusteCuota.Trim().ToUpper()
                        If sTipoRedondeo = "REDONDEO" Then
                            ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                        ElseIf sTipoRedondeo = "PISO" Then
                            ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                        Else
                            ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                        End If
                    End If

                    ' The recalculated instalment is kept only under CCondiciones; for other
                    ' BufferGeneral8 values the copied loan's instalment and total are restored.
                    ' Without BufferGeneral8, the copied values are restored unless the estado is
                    ' CREADO, in which case the new Pmt result stands.
                    If Not oloParametros.BufferGeneral8 Is Nothing Then
                        If Not oloParametros.BufferGeneral8.Trim() = "CCondiciones" Then
                            ValorCuotaCorriente = oPres.ValorCuotaCorriente
                            ValorCuotaTotal = oPres.ValorCuotaTotal
                        End If
                    Else
                        If Not gsIdEstado.Trim().ToUpper().Equals("CREADO") Then
                            ValorCuotaCorriente = oPres.ValorCuotaCorriente
                            ValorCuotaTotal = oPres.ValorCuotaTotal
                        End If
                    End If


                    ' Only AJCuota values 1 to 3 take effect, making the instalment a multiple of
                    ' 10, 100 or 1000. This runs even when the copied instalment was restored
                    ' above.
                    If oloParametros.AJCuota > 0 And oloParametros.AJCuota < 4 Then
                        ' The "#########" format drops decimals and group separators. Shorter
                        ' values are padded with leading zeros to more than AJCuota digits.
                        e = Format(ValorCuotaCorriente, "#########").PadLeft(oloParametros.AJCuota + 1, "0"c)
                        ' Parte2 holds the leading digits and i the last AJCuota digits. With
                        ' AJCuota 2, 12367 splits into 123 and 67; 0.67 is above 0.5, so the
                        ' result is 12400, whereas 12345 gives 12300. A remainder of exactly half
                        ' rounds down because the test is strictly greater.
                        Parte2 = Left(e, e.Length - oloParametros.AJCuota)
                        i = Right(e, oloParametros.AJCuota)

                        iDec = CStr(CDbl(i) / (10 ^ oloParametros.AJCuota))
                        If CDbl(iDec) > 0.5 Then
                            ValorCuotaCorriente = (CDbl(Parte2) + 1) * (10 ^ oloParametros.AJCuota)
                        Else
                            ValorCuotaCorriente = (CDbl(Parte2)) * (10 ^ oloParametros.AJCuota)
                        End If

                        ' The interest rate is back-solved so that the adjusted instalment
                        ' pays off the base it was computed on: under "CCondiciones" the
                        ' SaldoCapital over the unpaid instalments, otherwise CapitalInicial
                        ' over the full Plazo. Rate starts from a 0.1 guess. It is stored as a
                        ' percentage with 6 decimals. Zero interest skips Rate and stays 0.
                        If Interes > 0 Then
                            If Not oloParametros.BufferGeneral8 Is Nothing AndAlso oloParametros.BufferGeneral8 = "CCondiciones" Then
                                vr1 = CDbl(Rate(Plazo - PRSTMSSALDOS.Cpagadas, ValorCuotaCorriente * (-1), PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod, 0.1))
                            Else
                                vr1 = CDbl(Rate(Plazo, ValorCuotaCorriente * (-1), CapitalInicial, 0, DueDate.EndOfPeriod, 0.1))
                            End If
                        Else
                            vr1 = 0
                        End If
                        Interes = Math.Round(vr1 * 100, 6)

                    End If

                    ' The total is rebuilt here as the final instalment plus the per-instalment
                    ' charges from getDPagosCuota, replacing any total restored or read from the
                    ' venta XML. The flag is True only when cuotas XML was passed in.
                    If Not gxCuotas = "" Then
                        ValorCuotaTotal = ValorCuotaCorriente + getDPagosCuota(True, -1, -1)
                    Else
                        ValorCuotaTotal = ValorCuotaCorriente + getDPagosCuota(False, -1, -1)
                    End If

                Else
                    ' CompletarDatos fills this instance from the XML, so from here on the figures
                    ' come from the document rather than from a stored loan.
                    CompletarDatos(xCopyDoc)

                    If bValoresVenta = True Then
                        gxVenta = New XmlDocument()
                        ' Unlike the copy path, the lookup uses this instance's IdProyectoVenta as
                        ' it stands after CompletarDatos, with no sIdProYVentaIn override. oPres
                        ' may be Nothing here, so each write to it is guarded.
                        gxVenta = .get_VentaPrestamo(sIdPrestamo, IdProyectoVenta)
                        If Not gxVenta.SelectSingleNode("//VXF") Is Nothing Then
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial") Is Nothing Then
                                If oPres IsNot Nothing Then
                                    oPres.CapitalInicial = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial").Value)
                                End If
                                CapitalInicial = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalInicial").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado") Is Nothing Then
                                If oPres IsNot Nothing Then
                                    oPres.CapitalSolicitado = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado").Value)
                                End If
                                CapitalSolicitado = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("CapitalSolicitado").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo") Is Nothing Then
                                If oPres IsNot Nothing Then
                                    oPres.Plazo = CInt(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo").Value)
                                End If
                                Plazo = CInt(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Plazo").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente") Is Nothing Then
                                If oPres IsNot Nothing Then
                                    oPres.ValorCuotaCorriente = CDec(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente").Value)
                                End If
                                ValorCuotaCorriente = CDec(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("ValorCuotaCorriente").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos") Is Nothing Then
                                If oPres IsNot Nothing Then
                                    oPres.ValorCuotaTotal = oPres.ValorCuotaCorriente + CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos").Value)
                                End If
                                ValorCuotaTotal = ValorCuotaCorriente + CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("OtrosCargos").Value)
                            End If
                            If Not gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes") Is Nothing Then
                                If oPres IsNot Nothing Then
                                    oPres.Interes = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes").Value)
                                End If
                                Interes = CDbl(gxVenta.SelectSingleNode("//VXF").Attributes.GetNamedItem("Interes").Value)
                            End If
                        End If
                    End If

                    ' Incorporation is recalculated only when the caller allows it (bIncopr,
                    ' default True) and bCambiaValorCuota is set.
                    If bIncopr = True And bCambiaValorCuota = True Then
                        calcularIncorporacion()
                    End If
                    ' A conditions change loads only the stored charges. Otherwise charges are
                    ' recalculated when cargarAdministrativos finds none or when administrative
                    ' XML was passed in, because it returns False in both cases.
                    If bCambioCondiciones = True Then
                        cargarOnlyAdministrativos()
                    ElseIf cargarAdministrativos() = False Then
                        calcularAdminitrativos(False)
                    End If
                    If PRSTMSSALDOS Is Nothing Then
                        PRSTMSSALDOS = New PrestamosSdos()
                    End If
                    ' Without bCambiaValorCuota, the instalment from the document or venta XML is
                    ' kept; the branches and rounding modes match the copy path.
                    If bCambiaValorCuota = True Then
                        If Not oloParametros.BufferGeneral8 Is Nothing Then
                            If oloParametros.BufferGeneral8 = "CCondiciones" Then
                                If Not xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses") Is Nothing Then
                                    Interes = CDbl(xCopyDoc.SelectSingleNode("/PRESTAMO/ENCABEZADO/Intereses").InnerText)
                                End If
                                Dim sTipoRedondeo As String = sAjusteCuota.Trim().ToUpper()
                                If sTipoRedondeo = "REDONDEO" Then
                                    ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                                ElseIf sTipoRedondeo = "PISO" Then
                                    ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod) * -1)
                                Else
                                    ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod) * -1)
                                End If
                            Else
                                Dim sTipoRedondeo As String = sAjusteCuota.Trim().ToUpper()
                                If sTipoRedondeo = "REDONDEO" Then
                                    ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                                ElseIf sTipoRedondeo = "PISO" Then
                                    ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                                Else
                                    ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                                End If
                            End If
                        Else

                            Dim sTipoRedondeo As String = sAjusteCuota.Trim().ToUpper()
                            If sTipoRedondeo = "REDONDEO" Then
                                ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1, oloParametros.Decimales)
                            ElseIf sTipoRedondeo = "PISO" Then
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                            Else
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial, 0, DueDate.EndOfPeriod) * -1)
                            End If

                        End If
                    End If


                    ' In this path the AJCuota adjustment applies whether or not the instalment
                    ' was recalculated above.
                    If oloParametros.AJCuota > 0 And oloParametros.AJCuota < 4 Then
                        e = Format(ValorCuotaCorriente, "#########").PadLeft(oloParametros.AJCuota + 1, "0"c)
                        Parte2 = Left(e, e.Length - oloParametros.AJCuota)
                        i = Right(e, oloParametros.AJCuota)

                        iDec = CStr(CDbl(i) / (10 ^ oloParametros.AJCuota))
                        If CDbl(iDec) > 0.5 Then
                            ValorCuotaCorriente = (CDbl(Parte2) + 1) * (10 ^ oloParametros.AJCuota)
                        Else
                            ValorCuotaCorriente = (CDbl(Parte2)) * (10 ^ oloParametros.AJCuota)
                        End If

                        If Interes > 0 Then
                            ' The remaining-balance base is used only when the instalment was
                            ' recalculated under CCondiciones. Otherwise Rate is solved against
                            ' CapitalInicial over the full Plazo, even under CCondiciones.
                            If bCambiaValorCuota AndAlso Not oloParametros.BufferGeneral8 Is Nothing AndAlso oloParametros.BufferGeneral8 = "CCondiciones" Then
                                vr1 = CDbl(Rate(Plazo - PRSTMSSALDOS.Cpagadas, ValorCuotaCorriente * (-1), PRSTMSSALDOS.SaldoCapital, 0, DueDate.EndOfPeriod, 0.1))
                            Else
                                vr1 = CDbl(Rate(Plazo, ValorCuotaCorriente * (-1), CapitalInicial, 0, DueDate.EndOfPeriod, 0.1))
                            End If
                        Else
                            vr1 = 0
                        End If
                        Interes = Math.Round(vr1 * 100, 6)

                    End If

                    ' As in the copy path, the total is built from the final instalment after any
                    ' AJCuota adjustment.
                    If Not gxCuotas = "" Then
                        ValorCuotaTotal = ValorCuotaCorriente + getDPagosCuota(True, -1, -1)
                    Else
                        ValorCuotaTotal = ValorCuotaCorriente + getDPagosCuota(False, -1, -1)
                    End If

                End If

            End With
        End If
        'Cargamos automaticamente el impuesto al prestamo
        cargarImpuestosAlPrestamo()


    End Sub

#End Region


    ''' <summary>
    ''' Overload that runs through the caller's command and reports errors in lError. Charges for
    ''' IdPrestamo are appended to lPrestamosCargosA without clearing it, so repeated calls add them
    ''' again. It returns True when at least one charge was found and False for an empty list, and
    ''' unlike the parameterless overload it ignores gxAdministrativos.
    ''' </summary>
    Public Function cargarAdministrativos(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long) As Boolean
        Dim lPrestamosCargos As New List(Of PrestamosCargos)
        ' bHayCP turns True on the first charge and stays True, which amounts to testing for a
        ' non-empty list.
        Dim bHayCP As Boolean = False
        Dim oFachadaFRNLorrinix As New FRNLorrinix(gsIdLorrinix)
        lPrestamosCargos = oFachadaFRNLorrinix.get_PrestamosCargos(IdPrestamo, oCmdEjecutar, lError, Me)
        For Each oPCAR As PrestamosCargos In lPrestamosCargos
            If bHayCP = False Then
                bHayCP = True
            End If
            lPrestamosCargosA.Add(oPCAR)
        Next
        Return bHayCP
    End Function
    ''' <summary>
    ''' Parameterless overload used by the constructor. It opens its own FRNLorrinix from
    ''' gsIdLorrinix and appends charges the same way, again without clearing the list.
    ''' </summary>
    Public Function cargarAdministrativos() As Boolean
        Dim lPrestamosCargos As New List(Of PrestamosCargos)
        Dim bHayCP As Boolean = False
        With New FRNLorrinix(gsIdLorrinix)
            lPrestamosCargos = .get_PrestamosCargos(IdPrestamo, Me)
            For Each oPCAR As PrestamosCargos In lPrestamosCargos
                If bHayCP = False Then
                    bHayCP = True
                End If
                lPrestamosCargosA.Add(oPCAR)
            Next
        End With
        ' Passed-in administrative XML forces False even when charges were loaded into
        ' lPrestamosCargosA, so the constructor then recalculates them with
        ' calcularAdminitrativos.
        If Not gxAdministrativos = "" Then
            Return False
        End If
        Return bHayCP
    End Function
End Class
