' Computes a loan's administrative charges on PRSTSM and stores each one as a PrestamosCargos
' entry in oPrestamosCargos. The charge list comes from the gxAdministrativos XML string when it
' is set, otherwise from the product configuration that FRNLorrinix returns. In both cases it is
' read as Adm nodes inside the Administrativos attribute of the first /RESPUESTA/row. Each Adm's
' Metodo picks a formula over CapitalSolicitado, CapitalInicial, Interes, Plazo, DiasIncorporacion
' or FRNLorrinix commission lookups. Charges marked IncluidoC="1" grow CapitalInicial when not
' modifying, so the order of the Adm nodes decides which capital later charges see.
Imports System.Xml

Imports PrisaDex



Partial Public Class PRSTSM

    ''' <summary>
    ''' When bModificar is False, CapitalInicial restarts from CapitalSolicitado and grows with
    ''' every included charge. When it is True, CapitalInicial keeps its current value and only the
    ''' charge entries are rebuilt. Charges are handled in document order. Each finished entry is
    ''' appended, but if buscarCargo already finds one with the same Nombre, deleteCargo is called
    ''' with that name first.
    ''' </summary>
    Private Sub calcularAdminitrativos(ByVal bModificar As Boolean)
        ' oFRNK supplies the calculation-formula setting, the product configuration and the
        ' commission lookups that the branches below use.
        Dim oFRNK As New FRNLorrinix(gsIdLorrinix)
        Dim oDocCargos As New Xml.XmlDocument()
        Dim oDocCuota As New Xml.XmlDocument()
        Dim oDocAdmin As New Xml.XmlDocument()
        Dim oDocAdmins As New Xml.XmlDocument()
        Dim oNodoAdmin As Xml.XmlNode
        Dim oCargo As New PrestamosCargos
        Dim sFormula As String

        Dim sValorCargo As String
        Dim oNCuota As Xml.XmlNode

        Dim dValorAdmin As Double
        ' sFormula matters only for INTINICIALES when Fijas.xml has no fixed value for the loan.
        ' "LINEAL" and any unrecognised value use the linear formula, and "FINANCIERO" uses
        ' compound growth.
        sFormula = oFRNK.getConfiguracionCalculoFinanciero

        ' A non-empty gxAdministrativos takes precedence over the product configuration. If the
        ' document that results has no RESPUESTA/row element, or that row has no Administrativos
        ' attribute, no charge is computed.
        If gxAdministrativos <> "" Then
            oDocCargos.LoadXml(gxAdministrativos)
        Else
            ' oDocCargos is replaced by the document the call returns, not filled in place.
            oDocCargos = oFRNK.empresa_DProductosxFondo(Producto)
        End If

        ' CapitalInicial is the base that included charges accumulate onto. Resetting it to
        ' CapitalSolicitado on a new calculation keeps a repeated call from adding the same
        ' charges on top of an already grown capital.
        If Not bModificar Then Me.CapitalInicial = Me.CapitalSolicitado

        Dim dCDato As Decimal = Me.CapitalSolicitado
        If oDocCargos.SelectSingleNode("/RESPUESTA/row") IsNot Nothing Then
            If oDocCargos.SelectSingleNode("/RESPUESTA/row").Attributes("Administrativos") IsNot Nothing Then
                ' The Administrativos attribute holds a nested XML document whose /Adms/Adm
                ' elements are the charges to compute, in order.
                oDocAdmins.LoadXml(oDocCargos.SelectSingleNode("/RESPUESTA/row").Attributes("Administrativos").Value)
                Dim sFormulaCargo As String = Nothing
                ' sFIncluido defaults to "0" and is set back to "0" after every charge, so only an
                ' Adm that itself carries IncluidoC="1" adds its amount to CapitalInicial.
                Dim sFIncluido As String = "0" ' ? uno es incluido []
                Dim dInteresDia As Decimal = 0
                Dim iSolidarios As Integer = 0
                Dim oDocSegInicial As New Xml.XmlDocument()
                ' dFinic, dValorDec, dPCC, dPCV, dCVen and dValorInteres are never reset inside
                ' the loop. A charge whose own input is missing therefore reuses the value an
                ' earlier charge in the same list left behind.
                Dim dFinic As Decimal = 0
                Dim dValorDec As Decimal = 0
                Dim dPCC As Double = 0 'porciento comision comercial
                Dim dPCV As Double = 0 'porciento comision vitrina
                Dim dCVen As Double = 0 ' comision por vendedor
                Dim bAsumir As Boolean = False
                Dim dValorInteres, dValorSeguros, dSeguroD, dInt, dInteresF, dInteresV, dInteresS As Double

                For Each ocargos As Xml.XmlNode In oDocAdmins.SelectNodes("/Adms/Adm")
                    ' bAsumir marks a charge with no usable Valor. The commission branches then
                    ' take the rate from a lookup and treat it as a percentage.
                    bAsumir = False
                    If ocargos.Attributes("IncluidoC") IsNot Nothing Then
                        sFIncluido = ocargos.Attributes("IncluidoC").Value
                    End If
                    ' A non-empty Valor becomes sValorCargo unless Excluir="0", which forces "0".
                    ' An Excluir with any other value keeps Valor. A missing or empty Valor gives
                    ' "0" and sets bAsumir.
                    If (ocargos.Attributes("Valor") IsNot Nothing) AndAlso Not (ocargos.Attributes("Valor").Value = "") Then
                        If ocargos.Attributes("Excluir") IsNot Nothing Then
                            If ocargos.Attributes("Excluir").Value <> "0" Then 'si esta excluido
                                sValorCargo = ocargos.Attributes("Valor").Value
                            Else
                                sValorCargo = "0"
                            End If
                        Else
                            sValorCargo = ocargos.Attributes("Valor").Value
                        End If

                    Else
                        ' Buscar el valor por condiciones particulares

                        bAsumir = True
                        sValorCargo = "0"
                    End If

                    'CARGOS ADMINISTRATIVOS

                    Select Case ocargos.Attributes("Metodo").Value.ToUpper
                        ' Metodo is compared upper-cased, so "intinical" matches too. INTINICAL
                        ' reads Valor as a day count only when it is numeric and below 2000.
                        ' Otherwise dFinic keeps its earlier value, which is 0 on the first
                        ' charge.
                        Case "INTINICAL"
                            If ocargos.Attributes("Valor") IsNot Nothing AndAlso IsNumeric(ocargos.Attributes("Valor").Value) AndAlso ocargos.Attributes("Valor").Value < 2000 Then
                                dFinic = ocargos.Attributes("Valor").Value
                            End If


                            ' The daily interest is CapitalInicial times the monthly rate, divided
                            ' by 30. For example, CapitalInicial 1,000,000 at Interes 2 gives
                            ' 666.67 a day, and with Valor 15 the charge is 10,000.
                            dInteresDia = CapitalInicial * (Me.Interes / 100) / 30

                            dValorInteres = dInteresDia * dFinic
                            dValorInteres = Math.Round(dValorInteres, loParametros.Decimales)
                            ' Because CapitalInicial is used as the base above, an included
                            ' INTINICAL is affected by every included charge that comes before it
                            ' in the list.
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = CapitalInicial + dValorInteres

                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "INTINICAL"

                            oCargo.Valor = Math.Round(dValorInteres, loParametros.Decimales)

                            oCargo.FinIncluido = sFIncluido
                            oCargo.Metodo = "INTINICAL"
                            oCargo.Cuenta = ""
                            ' ValorCargo keeps the day count that was used, while Valor holds the
                            ' rounded amount.
                            oCargo.ValorCargo = dFinic
                        Case "SEGUROVA" 'vigente anual
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "SEGUROVA"
                            ' SEGUROVA's premium per period is CapitalSolicitado × 6 / 1000 / 12.
                            ' It is passed negated so that PV over Plazo periods at Interes/100
                            ' comes out positive. For example, CapitalSolicitado 1,200,000 gives a
                            ' premium of 600 per period.
                            dValorSeguros = PV(Me.Interes / 100, Plazo, (-1 * (CapitalSolicitado * 6 / 1000 / 12)), 0, DueDate.EndOfPeriod)
                            dValorSeguros = Math.Round(dValorSeguros, loParametros.Decimales)

                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = CapitalInicial + dValorSeguros
                            End If
                            oCargo.Valor = Math.Round(dValorSeguros, loParametros.Decimales)
                            oCargo.FinIncluido = sFIncluido ' ? uno es incluido []
                            oCargo.Metodo = "SEGUROVA"
                            oCargo.Cuenta = ""
                            oCargo.ValorCargo = 0
                        Case "CCOMERCIAL" 'Comision comercial
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "CCOMERCIAL"

                            'Se agregó validación del comercial debido a que se están guardando préstamos con un nombre de comercial con long. 0

                            If Comercial IsNot Nothing AndAlso Not Comercial = String.Empty AndAlso Comercial.Contains("-") Then
                                ' Comercial must look like "a-b". Its first two parts go to
                                ' cargarComisionComercial, and if there is no "-" dPCC keeps its
                                ' earlier value.
                                dPCC = oFRNK.cargarComisionComercial(Comercial.Split("-").GetValue(0), Comercial.Split("-").GetValue(1))
                            End If
                            ' With bAsumir, the looked-up rate is a percentage and is divided by
                            ' 100. Otherwise sValorCargo is a fraction that replaces the looked-up
                            ' rate. On 1,000,000, a lookup of 2 and a Valor of "0.02" both give
                            ' 20,000.
                            If bAsumir Then
                                dValorInteres = CapitalSolicitado * (dPCC / 100)
                                oCargo.ValorCargo = dPCC / 100
                            Else
                                ' sValorCargo must be numeric here, because it is converted to
                                ' Double before the comparison.
                                If Not (dPCC = CDbl(sValorCargo)) Then
                                    dPCC = sValorCargo
                                End If
                                dValorInteres = CapitalSolicitado * dPCC
                                oCargo.ValorCargo = dPCC
                            End If

                            dValorInteres = Math.Round(dValorInteres, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = CapitalInicial + dValorInteres
                            End If

                            oCargo.Valor = Math.Round(dValorInteres, loParametros.Decimales)
                            oCargo.FinIncluido = sFIncluido ' ? uno es incluido []
                            oCargo.Metodo = "CCOMERCIAL"
                            oCargo.Cuenta = ""
                        Case "CVITRINA" 'Comision Vitrina
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "CVITRINA"
                            If Me.Adicionales.InnerXml <> "" Then
                                If Me.Adicionales.DocumentElement.SelectSingleNode("ADICIONALES/GRUPO[@ID='Asociados']") IsNot Nothing Then
                                    ' The associate code comes from the ASC item with codigo 0001
                                    ' in the Asociados group of Adicionales. "SELECCIONE", "0" or
                                    ' an empty value mean no associate was chosen, and dPCV is
                                    ' left unchanged.
                                    Dim scodeasoc As String = Me.Adicionales.DocumentElement.SelectSingleNode("ADICIONALES/GRUPO[@ID='Asociados']/ADCN[@TIPO='ASC' and @codigo='0001']").Attributes.GetNamedItem("Valor").Value

                                    If scodeasoc <> "SELECCIONE" AndAlso scodeasoc <> "0" AndAlso scodeasoc <> String.Empty Then
                                        dPCV = oFRNK.cargarComisionVitrina(scodeasoc.Split("-").GetValue(0), scodeasoc.Split("-").GetValue(1))
                                    End If
                                End If

                            End If
                            ' Same rate rule as CCOMERCIAL: a looked-up percentage when bAsumir is
                            ' set, otherwise the Valor fraction applied to CapitalSolicitado.
                            If bAsumir Then
                                dValorInteres = CapitalSolicitado * (dPCV / 100)
                                oCargo.ValorCargo = dPCV / 100
                            Else
                                If Not (dPCV = CDbl(sValorCargo)) Then
                                    dPCV = sValorCargo
                                End If
                                dValorInteres = CapitalSolicitado * dPCV
                                oCargo.ValorCargo = dPCV
                            End If
                            dValorInteres = Math.Round(dValorInteres, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = CapitalInicial + dValorInteres
                            End If

                            oCargo.Valor = Math.Round(dValorInteres, loParametros.Decimales)
                            oCargo.FinIncluido = sFIncluido
                            oCargo.Metodo = "CVITRINA"
                            oCargo.Cuenta = ""
                        Case "CVENDEDOR"
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "CVENDEDOR"
                            If Me.Adicionales.InnerXml <> "" Then
                                If Me.Adicionales.DocumentElement.SelectSingleNode("ADICIONALES/GRUPO[@ID='Asociados']") IsNot Nothing Then
                                    ' The seller code is the item with codigo 9 and TIPO TPR or
                                    ' TXT in the Asociados group. Its "a-b" parts are passed to
                                    ' cargarComisionVendedor.
                                    Dim scodeasoc As String = Me.Adicionales.DocumentElement.SelectSingleNode("ADICIONALES/GRUPO[@ID='Asociados']/ADCN[@TIPO='TPR' and @codigo='9' or @TIPO='TXT' and @codigo='9']").Attributes.GetNamedItem("Valor").Value

                                    If scodeasoc <> "SELECCIONE" AndAlso scodeasoc <> "0" AndAlso scodeasoc <> String.Empty Then
                                        dCVen = oFRNK.cargarComisionVendedor(scodeasoc.Split("-").GetValue(0), scodeasoc.Split("-").GetValue(1))
                                    End If
                                End If

                            End If
                            ' Same rate rule as CCOMERCIAL, using dCVen.
                            If bAsumir Then
                                dValorInteres = CapitalSolicitado * (dCVen / 100)
                                oCargo.ValorCargo = dCVen / 100
                            Else
                                If Not (dCVen = CDbl(sValorCargo)) Then
                                    dCVen = sValorCargo
                                End If
                                dValorInteres = CapitalSolicitado * dCVen
                                oCargo.ValorCargo = dCVen
                            End If
                            dValorInteres = Math.Round(dValorInteres, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = CapitalInicial + dValorInteres
                            End If

                            oCargo.Valor = Math.Round(dValorInteres, loParametros.Decimales)
                            oCargo.FinIncluido = sFIncluido
                            oCargo.Metodo = "CVENDEDOR"
                            oCargo.Cuenta = ""
                        Case "SEGINICIAL"
                            ' SEGINICIAL uses dFinic as a day count, under the same numeric and
                            ' below-2000 rule as INTINICAL.
                            If ocargos.Attributes("Valor") IsNot Nothing AndAlso IsNumeric(ocargos.Attributes("Valor").Value) AndAlso ocargos.Attributes("Valor").Value < 2000 Then
                                dFinic = ocargos.Attributes("Valor").Value
                            End If

                            Dim oDocume As Xml.XmlDocument
                            ' The FACTORK factor is always read from the product configuration
                            ' through oFRNK, even when the charges themselves came from
                            ' gxAdministrativos. If it is missing, dValorDec keeps its earlier
                            ' value.
                            oDocume = oFRNK.empresa_DProductosxFondo(Producto)
                            If oDocume.SelectSingleNode("/RESPUESTA/row") IsNot Nothing Then
                                If oDocume.SelectSingleNode("/RESPUESTA/row").Attributes("Cuota") IsNot Nothing Then
                                    oDocCuota.LoadXml(oDocume.SelectSingleNode("/RESPUESTA/row").Attributes("Cuota").Value)

                                    oNCuota = oDocCuota.SelectSingleNode("Cuotas/Cuota[@Metodo='FACTORK']")

                                    If oNCuota IsNot Nothing AndAlso oNCuota.Attributes("Valor") IsNot Nothing AndAlso IsNumeric(oNCuota.Attributes("Valor").Value) Then
                                        dValorDec = oNCuota.Attributes("Valor").Value
                                    End If

                                End If

                            End If


                            ' For example, CapitalInicial 1,000,000 with a factor of 0.03 over 15
                            ' days gives 1,000,000 × 0.03 / 30 × 15 = 15,000.
                            dSeguroD = (Math.Round(((CapitalInicial * dValorDec / 30) * dFinic), loParametros.Decimales))

                            ' When Solidarios is set, the premium is multiplied by the number of
                            ' rows whose TipoDoc contains "1" or "2". Two such rows turn 15,000
                            ' into 30,000, and no such rows make the charge 0.
                            If Solidarios IsNot Nothing Then
                                oDocSegInicial.LoadXml(Solidarios)
                                iSolidarios = 0
                                For Each oNodoSol As Xml.XmlNode In oDocSegInicial.SelectNodes("SOLIDARIOS/Row/TipoDoc")
                                    If oNodoSol.InnerText.Trim.ToUpper.Contains("1") Or oNodoSol.InnerText.Trim.ToUpper.Contains("2") Then
                                        iSolidarios = iSolidarios + 1
                                    End If
                                Next
                                dSeguroD = Math.Round((dSeguroD * iSolidarios), loParametros.Decimales)

                            End If
                            dSeguroD = Math.Round(dSeguroD, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = Me.CapitalInicial + dSeguroD
                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "SEGINICIAL"

                            oCargo.Valor = Math.Round(dSeguroD, loParametros.Decimales)
                            oCargo.FinIncluido = sFIncluido '? uno es incluido []
                            oCargo.Metodo = "SEGINICIAL"
                            oCargo.Cuenta = ""
                            ' ValorCargo receives the raw Valor attribute, which can differ from
                            ' the dFinic actually used when Valor was 2000 or more.
                            If ocargos.Attributes("Valor") IsNot Nothing Then oCargo.ValorCargo = ocargos.Attributes("Valor").Value
                        Case "INTINICIALES" 'Se modificó a petición 18-05-2007
                            Dim oDocCargosFijos As New Xml.XmlDocument
                            ' A SOLICITUD entry in Fijas.xml whose ID equals Solicitud supplies a
                            ' fixed interest VALOR that replaces the formulas. The file is read
                            ' only if it exists.
                            If System.IO.File.Exists("C:\Desarrollo\BD\Fijas.xml") Then oDocCargosFijos.Load("C:\Desarrollo\BD\Fijas.xml")
                            If ocargos.Attributes("Valor") IsNot Nothing AndAlso IsNumeric(ocargos.Attributes("Valor").Value) AndAlso ocargos.Attributes("Valor").Value < 2000 Then
                                ' DiasIncorporacion is a member, so the days set here also feed
                                ' INTINICIALESACU, SEGUROINICIAL and SEGUROINICIALACU when they
                                ' come later in the list.
                                DiasIncorporacion = ocargos.Attributes("Valor").Value
                            End If
                            If oDocCargosFijos.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Me.Solicitud & "']") IsNot Nothing Then
                                dInt = oDocCargosFijos.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Me.Solicitud & "']").Attributes("VALOR").InnerText
                            Else
                                Select Case sFormula.Trim().ToUpper()
                                    Case "LINEAL"
                                        ' For example, 1,000,000 at Interes 2 over 15 days gives
                                        ' 1,000,000 × 0.02 × 15 / 30 = 10,000.
                                        dInt = ((CapitalSolicitado * (Me.Interes / 100)) * DiasIncorporacion) / 30
                                    Case "FINANCIERO"
                                        ' The monthly gdInteres becomes an effective annual rate;
                                        ' 2 gives 1.02^12 − 1 ≈ 0.2682. CapitalSolicitado is then
                                        ' compounded for DiasIncorporacion/360 years, and
                                        ' gdCapitalSolicitado is subtracted.
                                        Dim revEf As Double = ((1 + (gdInteres / 100)) ^ 12) - 1
                                        dInt = FV(revEf, DiasIncorporacion / 360, 0, -CapitalSolicitado, DueDate.EndOfPeriod) - gdCapitalSolicitado
                                    Case Else
                                        dInt = ((CapitalSolicitado * (Me.Interes / 100)) * DiasIncorporacion) / 30
                                End Select

                            End If


                            ' This rounded dInt is what goes into CapitalInicial, even if the
                            ' stored Valor is replaced below.
                            dInt = Math.Round(dInt, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = Me.CapitalInicial + dInt
                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "INTINICIALES"

                            oCargo.Valor = dInt
                            ' Under "CCondiciones", Valor is taken from the INTINICIALES entry in
                            ' PrestamosCargosA, and the last match wins. CapitalInicial has
                            ' already grown by the computed dInt at this point.
                            If oloParametros.BufferGeneral8 = "CCondiciones" Then
                                For Each cCondiciones As PrestamosCargos In PrestamosCargosA
                                    If cCondiciones.Nombre = "INTINICIALES" Then
                                        oCargo.Valor = cCondiciones.Valor
                                    End If
                                Next
                            End If

                            oCargo.FinIncluido = sFIncluido '? uno es incluido []
                            oCargo.Metodo = "INTINICIALES"
                            oCargo.Cuenta = ""
                            ' ValorCargo records the day count.
                            oCargo.ValorCargo = DiasIncorporacion 'Valor Cargo
                        Case "INTINICIALESACU"
                            ' INTINICIALESACU has no Valor of its own. It uses DiasIncorporacion
                            ' as last set, and its base is CapitalInicial, so included charges
                            ' processed earlier raise it.
                            dInteresF = (CapitalInicial * (Me.Interes / 100)) * DiasIncorporacion / 30

                            dInteresF = Math.Round(dInteresF, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = CapitalInicial + dInteresF

                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = "INTINICIALESACU"

                            oCargo.Valor = Math.Round(dInteresF, loParametros.Decimales)

                            oCargo.FinIncluido = sFIncluido '? uno es incluido []
                            oCargo.Metodo = "INTINICIALESACU"
                            oCargo.Cuenta = ""
                            oCargo.ValorCargo = 0
                        Case "DIFTASAVT"
                            Dim Valor As Double
                            ' Pmt returns a negative payment for a positive loan amount, so it is
                            ' negated to get the payment per period.
                            Valor = Pmt(Me.Interes / 100, Me.Plazo, Me.CapitalSolicitado) * -1
                            ' The total is payment × Plazo × Valor% × 1.16. CInt first rounds
                            ' sValorCargo to a whole number, so "2.5" becomes 2. For example, a
                            ' payment of 100,000 over Plazo 12 with Valor "5" gives 69,600.
                            dInteresV = (Valor * Me.Plazo * (CInt(sValorCargo) / 100) * 1.16)
                            dInteresV = Math.Round(dInteresV, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = Me.CapitalInicial + dInteresV

                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")

                            ' The name comes from the Adm's Nombre attribute, so several entries
                            ' with this Metodo stay apart when buscarCargo looks them up by name.
                            oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                            oCargo.Valor = (dInteresV)
                            oCargo.FinIncluido = (sFIncluido)
                            oCargo.Metodo = ("DIFTASAVT")
                            oCargo.Cuenta = ("")
                            oCargo.ValorCargo = sValorCargo
                        Case "FIJO"
                            ' FIJO takes sValorCargo as the amount itself. Excluir="0" makes that
                            ' amount 0.
                            dInteresV = sValorCargo

                            dInteresV = Math.Round(dInteresV, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = (CapitalInicial + dInteresV)
                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                            oCargo.Valor = (dInteresV)
                            oCargo.FinIncluido = (sFIncluido)
                            oCargo.Metodo = ("FIJO")
                            oCargo.Cuenta = ("")
                            oCargo.ValorCargo = 0
                        Case "SEGUROINICIAL"
                            If ocargos.Attributes("Valor") IsNot Nothing Then


                                ' A value with "%" is divided by 100; otherwise it is already a
                                ' fraction. The base is PRSTMSSALDOS.SaldoCapital under
                                ' "CCondiciones" and CapitalInicial under any other
                                ' BufferGeneral8. Only the non-"%" case with BufferGeneral8
                                ' Nothing picks CapitalSolicitado, and only when Fijas.xml lists
                                ' the Solicitud.
                                If sValorCargo.Contains("%") Then
                                    If oloParametros.BufferGeneral8 IsNot Nothing Then
                                        If oloParametros.BufferGeneral8 = "CCondiciones" Then
                                            dInteresS = (PRSTMSSALDOS.SaldoCapital * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)))
                                        Else
                                            dInteresS = (CapitalInicial * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)))

                                        End If
                                    Else
                                        dInteresS = (CapitalInicial * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)))

                                    End If
                                Else

                                    If oloParametros.BufferGeneral8 IsNot Nothing Then
                                        If oloParametros.BufferGeneral8 = "CCondiciones" Then
                                            dInteresS = PRSTMSSALDOS.SaldoCapital * CDbl(CDec(sValorCargo))
                                        Else
                                            dInteresS = CapitalInicial * CDbl(CDec(sValorCargo))

                                        End If
                                    Else
                                        Dim oDocCargosFSeguro As New Xml.XmlDocument()
                                        ' Fijas.xml is loaded here without the existence check
                                        ' used for INTINICIALES.
                                        oDocCargosFSeguro.Load("C:\Desarrollo\BD\Fijas.xml")
                                        If oDocCargosFSeguro.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Me.Solicitud & "']") IsNot Nothing Then
                                            dInteresS = CapitalSolicitado * CDbl(CDec(sValorCargo))
                                        Else
                                            dInteresS = CapitalInicial * CDbl(CDec(sValorCargo))
                                        End If

                                    End If
                                End If

                                oCargo.IdPrestamo = (Me.IdPrestamo)
                                oCargo.TipoCargo = ("ADMIN")
                                oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                                oCargo.FinIncluido = sFIncluido ' ? uno es incluido []
                                oCargo.Metodo = "SEGUROINICIAL"
                                oCargo.Cuenta = ""
                                oCargo.ValorCargo = sValorCargo
                                ' The rate is treated as monthly and prorated by
                                ' DiasIncorporacion/30. For example, "1.5%" on 1,000,000 with 20
                                ' days gives 15,000 / 30 × 20 = 10,000.
                                Dim oDec As Decimal = (CDec(dInteresS) / 30)
                                dInteresS = oDec
                                dInteresS = (dInteresS * DiasIncorporacion)
                                oCargo.Valor = Math.Round(dInteresS, loParametros.Decimales)

                                dInteresS = Math.Round(dInteresS, loParametros.Decimales)
                                If sFIncluido = "1" AndAlso Not bModificar Then
                                    Me.CapitalInicial = CapitalInicial + dInteresS
                                End If
                            End If
                        Case "SEGUROINICIALACU"
                            If ocargos.Attributes("Valor") IsNot Nothing Then
                                ' SEGUROINICIALACU computes base × rate × days/30 × (1 + rate).
                                ' The base is chosen as in SEGUROINICIAL, minus the Fijas.xml
                                ' case. For example, "1%" on 1,000,000 for 30 days gives 10,000 ×
                                ' 1.01 = 10,100.
                                If sValorCargo.Contains("%") Then
                                    Dim dPorcentaje As Double = CDbl(CDec((sValorCargo.Replace("%", "")) / 100))
                                    If oloParametros.BufferGeneral8 IsNot Nothing Then
                                        If oloParametros.BufferGeneral8 = "CCondiciones" Then
                                            dInteresS = (PRSTMSSALDOS.SaldoCapital * dPorcentaje * (DiasIncorporacion / 30) * (1 + dPorcentaje))
                                        Else
                                            dInteresS = (CapitalInicial * dPorcentaje * (DiasIncorporacion / 30) * (1 + dPorcentaje))
                                        End If
                                    Else
                                        dInteresS = (CapitalInicial * dPorcentaje * (DiasIncorporacion / 30) * (1 + dPorcentaje))
                                    End If
                                Else
                                    If oloParametros.BufferGeneral8 IsNot Nothing Then
                                        If oloParametros.BufferGeneral8 = "CCondiciones" Then
                                            ' In the branches without "%", 1 + sValorCargo depends
                                            ' on VB converting the string to a number.
                                            dInteresS = (PRSTMSSALDOS.SaldoCapital * CDbl(CDec(sValorCargo)) * (DiasIncorporacion / 30) * (1 + sValorCargo))
                                        Else
                                            dInteresS = (CapitalInicial * CDbl(CDec(sValorCargo)) * (DiasIncorporacion / 30) * (1 + sValorCargo))
                                        End If
                                    Else
                                        dInteresS = (CapitalInicial * CDbl(CDec(sValorCargo)) * (DiasIncorporacion / 30) * (1 + sValorCargo))

                                    End If
                                End If

                                dInteresS = Math.Round(dInteresS, loParametros.Decimales)
                                If sFIncluido = "1" AndAlso Not bModificar Then
                                    Me.CapitalInicial = CapitalInicial + dInteresS
                                End If
                                oCargo.IdPrestamo = (Me.IdPrestamo)
                                oCargo.TipoCargo = ("ADMIN")
                                oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                                oCargo.Valor = (dInteresS)
                                oCargo.FinIncluido = (sFIncluido)
                                oCargo.Metodo = ("SEGUROINICIALACU")
                                oCargo.Cuenta = ("")
                                ' ValorCargo stores the rate with the percent sign removed.
                                oCargo.ValorCargo = sValorCargo.Replace("%", "")
                            End If
                        Case "SEGUROSOLICITADO"
                            If ocargos.Attributes("Valor") IsNot Nothing Then
                                'Se cambió a solicitud del cliente 13-07-2007
                                If sValorCargo.Contains("%") Then
                                    ' SEGUROSOLICITADO charges the rate on CapitalSolicitado once
                                    ' per period over Plazo. For example, "0.5%" on 1,000,000 with
                                    ' Plazo 12 gives 5,000 × 12 = 60,000.
                                    dInteresS = ((CapitalSolicitado * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)) * Plazo))
                                Else
                                    dInteresS = ((CapitalSolicitado * CDbl(CDec(sValorCargo))) * Plazo)
                                End If
                                dInteresS = Math.Round(dInteresS, loParametros.Decimales)
                                If sFIncluido = "1" AndAlso Not bModificar Then
                                    Me.CapitalInicial = CapitalInicial + dInteresS
                                End If
                                oCargo.IdPrestamo = (Me.IdPrestamo)
                                oCargo.TipoCargo = ("ADMIN")
                                oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                                oCargo.Valor = (dInteresS)
                                oCargo.FinIncluido = (sFIncluido)
                                oCargo.Metodo = ("SEGUROSOLICITADO")
                                oCargo.Cuenta = ("")
                                oCargo.ValorCargo = sValorCargo
                            End If
                        Case "CANTICIPADAS"
                            If ocargos.Attributes("Valor") IsNot Nothing Then
                                ' CANTICIPADAS is a fixed amount. Without Valor, dInteresS stays
                                ' at the 0 left by the reset at the end of the previous charge.
                                dInteresS = (CDec(sValorCargo))
                            End If
                            dInteresS = Math.Round(dInteresS, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                Me.CapitalInicial = CapitalInicial + dInteresS
                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                            oCargo.Valor = (dInteresS)
                            oCargo.FinIncluido = (sFIncluido)
                            oCargo.Metodo = ("CANTICIPADAS")
                            oCargo.Cuenta = ("")
                            oCargo.ValorCargo = sValorCargo
                        Case "COMISION"
                            Dim dComision As Double
                            dComision = 0
                            'Se carga la comision del fondo
                            dComision = sValorCargo
                            ' The commission starts as sValorCargo. It is replaced by
                            ' cargarComisionConcesionario when an associate is chosen in the
                            ' ASC/0001 item of the Generales group, and set back to sValorCargo
                            ' when the Adm has a Mod attribute and Valor is not negative.
                            If Adicionales.InnerXml <> "" AndAlso Adicionales.DocumentElement.SelectSingleNode("ADICIONALES/GRUPO[@ID='Generales']") IsNot Nothing Then
                                Dim scodeasoc As String = Adicionales.DocumentElement.SelectSingleNode("ADICIONALES/GRUPO[@ID='Generales']/ADCN[@TIPO='ASC' and @codigo='0001']").Attributes.GetNamedItem("Valor").Value
                                If scodeasoc <> "SELECCIONE" AndAlso scodeasoc <> "0" AndAlso scodeasoc <> String.Empty Then
                                    'busco la comision del asociado
                                    dComision = oFRNK.cargarComisionConcesionario(scodeasoc.Split("-").GetValue(0), scodeasoc.Split("-").GetValue(1))
                                End If
                            End If
                            'No puede ser menor a cero, a menos que sea modificacion del cargo.
                            If ocargos.Attributes("Valor") IsNot Nothing AndAlso sValorCargo >= 0 And ocargos.Attributes("Mod") IsNot Nothing Then
                                dComision = sValorCargo
                            End If

                            ' When included, the rate dComision itself, not the computed amount,
                            ' is added to CapitalInicial. This happens before Valor is computed,
                            ' so Valor is based on the grown capital.
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                CapitalInicial += dComision
                            End If

                            ' dComision is an amount per million of CapitalInicial. For example,
                            ' CapitalInicial 2,000,000 with dComision 3,000 gives 6,000.
                            oCargo.Valor = Math.Round(((CapitalInicial / 1000000) * dComision), loParametros.Decimales)
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                            oCargo.FinIncluido = (sFIncluido)
                            oCargo.Metodo = ("COMISION")
                            oCargo.Cuenta = ("")
                            oCargo.ValorCargo = dComision
                        Case "4XMIL"
                            ' 4XMIL is 4 per thousand of CapitalSolicitado; 1,000,000 gives 4,000.
                            ' Inclusion here also requires Excluir to be absent or different from
                            ' "0".
                            dInteresS = (CapitalSolicitado * 4 / 1000)
                            dInteresS = Math.Round(dInteresS, loParametros.Decimales)
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                If ocargos.Attributes("Excluir") IsNot Nothing Then
                                    If ocargos.Attributes("Excluir").Value <> "0" Then
                                        Me.CapitalInicial = CapitalInicial + dInteresS
                                    End If
                                Else
                                    CapitalInicial = CapitalInicial + dInteresS
                                End If
                            End If
                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            oCargo.Nombre = ("4XMIL")
                            oCargo.Valor = (dInteresS)
                            oCargo.FinIncluido = (sFIncluido)
                            oCargo.Metodo = ("4XMIL")
                            oCargo.Cuenta = ("")
                            ' ValorCargo records the fixed rate, not the Valor attribute.
                            oCargo.ValorCargo = 0.004
                        Case "DIFTASAFZ"
                            'Es la diferencia de interés que se gana el Katíos al servir de fiador, siempre se paga por adelantado
                            'Su valor se calcula, determinando la diferencia de intereses sobre el capital financiado a pagarse en la 
                            'vigencia del crédito. Se calcula como:((Va-Vb) X P), donde Va= valor del crédito con intereses del fondo-
                            'Vb= valor del crédito aprobado por el fondo, P= Plazo en cuotas.
                            If ocargos.Attributes("Valor") IsNot Nothing Then
                                ' dValorAdmin is zeroed only when Valor exists. Without Valor it
                                ' keeps an earlier result, and the ValorCargo line below reads
                                ' Valor regardless.
                                Dim Cuota As Double : dValorAdmin = 0
                                Dim RevV As Double
                                'Primero verifica si el cargo es un porcentaje
                                If ocargos.Attributes("Valor").Value.Contains("%") Then
                                    RevV = CDbl(CDec((ocargos.Attributes("Valor").Value.Replace("%", "")) / 100))
                                    Cuota = Pmt(RevV, Me.Plazo, (CapitalSolicitado * -1), 0, DueDate.EndOfPeriod)
                                    ' Both branches treat Valor as a percentage. The payment at
                                    ' the Valor rate is discounted at Interes/100, and
                                    ' CapitalSolicitado is subtracted. Valor "2%" with Interes 2
                                    ' gives exactly CapitalSolicitado back, so the charge is 0,
                                    ' and a higher Valor rate makes it positive.
                                    dValorAdmin = PV(Me.Interes / 100, Me.Plazo, Cuota, 0, DueDate.EndOfPeriod) * -1 - CapitalSolicitado
                                Else
                                    RevV = CDbl(CDec(ocargos.Attributes("Valor").Value) / 100)
                                    Cuota = Pmt(RevV, Me.Plazo, (CapitalSolicitado * -1), 0, DueDate.EndOfPeriod)
                                    dValorAdmin = PV(Me.Interes / 100, Me.Plazo, Cuota, 0, DueDate.EndOfPeriod) * -1 - CapitalSolicitado
                                End If
                            End If

                            oCargo.IdPrestamo = (Me.IdPrestamo)
                            oCargo.TipoCargo = ("ADMIN")
                            ' The entry is always named FIANZA, so a second DIFTASAFZ charge
                            ' replaces the first through the name check at the end of the loop.
                            oCargo.Nombre = ("FIANZA")
                            oCargo.Valor = Math.Round(dValorAdmin, loParametros.Decimales)

                            oCargo.FinIncluido = (sFIncluido)
                            oCargo.Metodo = ("DIFTASAFZ")
                            oCargo.Cuenta = ("")
                            oCargo.ValorCargo = CDec(ocargos.Attributes("Valor").Value.Replace("%", ""))


                            'Si esta marcado se suma al capital inicial
                            If sFIncluido = "1" AndAlso Not bModificar Then
                                ' CapitalInicial grows by the unrounded dValorAdmin, while Valor
                                ' holds the rounded figure.
                                Me.CapitalInicial += dValorAdmin
                            End If
                        Case "DTOCC"
                            ' DTOCC computes nothing unless the Adm has a Regla attribute, a
                            ' ";"-separated list of NIT_Entidad values.
                            If ocargos.Attributes("Valor") IsNot Nothing Then
                                Dim oDocCargosFijos As New Xml.XmlDocument
                                oDocCargosFijos.Load("C:\Desarrollo\BD\Fijas.xml")
                                Dim dValorTercero As Double = 0
                                Dim dCapitalInicialCC As Double = Me.CapitalInicial
                                If ocargos.Attributes("Regla") IsNot Nothing Then
                                    Dim ReglaEntidades = ocargos.Attributes("Regla").InnerText.Trim().Split(";")
                                    For Each nEntidades As String In ReglaEntidades
                                        ' For each NIT listed, the Valor_Obligacion of the
                                        ' matching EST02 DATA row in gxAdicionales is added up.
                                        ' NITs with no row add nothing.
                                        If gxAdicionales.SelectSingleNode("//ADICIONALES/ESTRUCTURA [@ID='02']/EST02/DATA [@NIT_Entidad='" & nEntidades & "']/@Valor_Obligacion") IsNot Nothing Then
                                            dValorTercero += gxAdicionales.SelectSingleNode("//ADICIONALES/ESTRUCTURA [@ID='02']/EST02/DATA [@NIT_Entidad='" & nEntidades & "']/@Valor_Obligacion").InnerText.Trim()
                                        End If
                                    Next
                                    ' The charge applies the rate to CapitalInicial minus those
                                    ' obligations, rounded to whole units. For example, 5,000,000
                                    ' minus 2,000,000 at "1%" gives 30,000.
                                    dCapitalInicialCC = dCapitalInicialCC - dValorTercero
                                    If oDocCargosFijos.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Me.Solicitud & "']") IsNot Nothing Then
                                        If sValorCargo.Contains("%") Then
                                            dInteresS = (Math.Round(dCapitalInicialCC * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)), 0))
                                        Else
                                            dInteresS = (Math.Round(dCapitalInicialCC * CDbl(CDec(sValorCargo)), 0))
                                        End If
                                    Else
                                        If sValorCargo.Contains("%") Then
                                            dInteresS = (Math.Round(dCapitalInicialCC * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)), 0))
                                        Else
                                            dInteresS = (Math.Round(dCapitalInicialCC * CDbl(CDec(sValorCargo)), 0))
                                        End If

                                    End If
                                    ' Since the value is already whole, rounding to Decimales does
                                    ' not change it.
                                    dInteresS = Math.Round(dInteresS, loParametros.Decimales)
                                    If sFIncluido = "1" AndAlso Not bModificar Then
                                        Me.CapitalInicial = CapitalInicial + dInteresS
                                    End If
                                    oCargo.IdPrestamo = (Me.IdPrestamo)
                                    oCargo.TipoCargo = ("ADMIN")
                                    oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                                    oCargo.Valor = (dInteresS)
                                    oCargo.FinIncluido = (sFIncluido)
                                    oCargo.Metodo = ("DTOCC")
                                    oCargo.Cuenta = ("")
                                    oCargo.ValorCargo = sValorCargo
                                    ' Regla is kept on the entry along with the rate.
                                    oCargo.Regla = ocargos.Attributes("Regla").InnerText.Trim()
                                End If

                            End If

                        Case "PORCCAPITALINICIAL"
                            If ocargos.Attributes("Valor") IsNot Nothing Then
                                Dim oDocCargosFijos As New Xml.XmlDocument
                                oDocCargosFijos.Load("C:\Desarrollo\BD\Fijas.xml")
                                ' PORCCAPITALINICIAL applies the rate to CapitalInicial as grown
                                ' so far and rounds to whole units. For example, "2%" on 1,000,000
                                ' gives 20,000.
                                If oDocCargosFijos.SelectSingleNode("FIJAS/SOLICITUD[@ID='" & Me.Solicitud & "']") IsNot Nothing Then
                                    If sValorCargo.Contains("%") Then
                                        dInteresS = (Math.Round(CapitalInicial * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)), 0))
                                    Else
                                        dInteresS = (Math.Round(CapitalInicial * CDbl(CDec(sValorCargo)), 0))
                                    End If
                                Else
                                    If sValorCargo.Contains("%") Then
                                        dInteresS = (Math.Round(CapitalInicial * CDbl(CDec((sValorCargo.Replace("%", "")) / 100)), 0))
                                    Else
                                        dInteresS = (Math.Round(CapitalInicial * CDbl(CDec(sValorCargo)), 0))
                                    End If

                                End If
                                dInteresS = Math.Round(dInteresS, loParametros.Decimales)
                                If sFIncluido = "1" AndAlso Not bModificar Then
                                    Me.CapitalInicial = CapitalInicial + dInteresS
                                End If
                                oCargo.IdPrestamo = (Me.IdPrestamo)
                                oCargo.TipoCargo = ("ADMIN")
                                oCargo.Nombre = ocargos.Attributes("Nombre").Value.ToUpper
                                oCargo.Valor = (dInteresS)
                                oCargo.FinIncluido = (sFIncluido)
                                oCargo.Metodo = ("PORCCAPITALINICIAL")
                                oCargo.Cuenta = ("")
                                oCargo.ValorCargo = sValorCargo

                            End If
                        ' An unrecognised Metodo leaves the fresh oCargo unfilled, and it still
                        ' reaches the add step below.
                        Case Else
                            'Otros metodos no especificados
                    End Select

                    ' These resets keep one charge's interest amount and inclusion flag from
                    ' leaking into the next.
                    dInteresS = 0
                    sFIncluido = "0"
                    ' Excluir="0" zeroes the stored Valor and ValorCargo after the calculation,
                    ' but any amount already added to CapitalInicial above stays.
                    If ocargos.Attributes("Excluir") IsNot Nothing AndAlso ocargos.Attributes("Excluir").Value = "0" Then
                        oCargo.ValorCargo = 0
                        oCargo.Valor = 0
                    End If
                    ' Entries are matched by Nombre. A new PrestamosCargos is created after every
                    ' add, so the next iteration never changes an object that is already stored.
                    If buscarCargo(oCargo.Nombre) Is Nothing Then
                        oPrestamosCargos.Add(oCargo)
                        oCargo = New PrestamosCargos()
                    Else
                        deleteCargo(oCargo.Nombre)
                        oPrestamosCargos.Add(oCargo)
                        oCargo = New PrestamosCargos()
                    End If

                Next
            End If
        End If
    End Sub
End Class
