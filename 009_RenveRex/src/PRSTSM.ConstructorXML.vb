' Builds a loan object from an XML document in one of two ways: when the header carries an
' IdPrestamo that resolves to a stored loan and no modification is requested, the stored loan is
' copied; otherwise the fields are filled from the XML itself. Both paths then compute the
' ordinary installment with Pmt, using a rounding mode read from configuration. They can also
' round that installment to a multiple of 10, 100 or 1000 and back-solve the interest rate with
' Rate. Finally the extra charges are added to get the total installment. Shared state lives in
' oloParametros, PRSTMSSALDOS and the gx fields, and taxes are loaded last on every path.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Xml
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM



    ''' <summary>
    ''' lError is passed by reference straight to get_OPrestamo. bIncopr only matters when the loan
    ''' is built from the XML. sCuotas only changes the total in the copy path.
    ''' </summary>
    Sub New(ByVal isIdkatios As String, ByVal sTDUsuarioActivo As String, ByVal sNDUsuarioActivo As String, ByVal sUrlStorage As String, ByVal xDoc As String, ByVal oMod As Boolean, ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, Optional ByVal bIncopr As Boolean = True, Optional ByVal sCuotas As String = "", Optional ByVal sAdministrativos As String = "", Optional ByVal sDias As String = "", Optional ByVal iloParametros As Parametros = Nothing)

        culture()
        Dim sCadenaG = ""
        Dim sEnteroG As String, sDecimalG As String
        Dim sAjusteCuota As String = String.Empty
        Dim dInteresCfunctions As Double

        ' A supplied Parametros can override oMod. With Option Strict Off, the ModPrestamo string
        ' is converted implicitly to Boolean, so it must hold text such as "True" or "False".
        If Not iloParametros Is Nothing Then
            Me.oloParametros = iloParametros
            If Not oloParametros.ModPrestamo Is Nothing AndAlso Not oloParametros.ModPrestamo.Equals(String.Empty) Then
                oMod = oloParametros.ModPrestamo
            End If
        Else
            ' Default parameters use zero decimals, so the REDONDEO mode below rounds the
            ' installment to whole units.
            Me.oloParametros = New Parametros
            oloParametros.Decimales = 0
        End If

        Me.sTDUsuarioActivo = sTDUsuarioActivo
        Me.sNDUsuarioActivo = sNDUsuarioActivo
        Me.sUrlStorage = sUrlStorage

        iAprox = 0
        ' These raw strings are kept on the instance. For example, a non-empty gxDias triggers
        ' calcularIncorporacion in the copy path.
        gxCuotas = sCuotas
        gxAdministrativos = sAdministrativos
        gxDias = sDias
        ' With an empty xDoc nothing is loaded or calculated, and only the taxes at the end are
        ' applied.
        If xDoc <> "" Then
            ' Cargando el prestamo desde la izquierda
            gsIdKatios = isIdkatios
            Dim lofrnKatios As New FRNKatios(isIdkatios)

            ' The rounding mode is read before the XML is parsed, because both branches use it.
            sAjusteCuota = lofrnKatios.getConfiguracionAjusteValor()

            Dim oPRSTMS As PRSTSM
            Dim sIdPrestamo As String = ""
            Dim oDocP As XmlDocument = New XmlDocument()
            oDocP.LoadXml(xDoc)
            ' A missing IdPrestamo node leaves the id empty, so no lookup happens, oPRSTMS stays
            ' Nothing and the XML branch runs.
            If Not oDocP.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo") Is Nothing Then
                sIdPrestamo = oDocP.SelectSingleNode("/PRESTAMO/ENCABEZADO/IdPrestamo").InnerText
            End If
            If sIdPrestamo <> "" Then
                oPRSTMS = lofrnKatios.get_OPrestamo(sIdPrestamo, oCmdEjecutar, lError, "1")
            End If
            ' The copy path runs only when a stored loan was found and oMod is False. A found loan
            ' with oMod True still goes through CompletarDatos.
            If oPRSTMS IsNot Nothing AndAlso Not oMod Then
                CopiarPrestamo(oPRSTMS)
                ' PRSTMSSALDOS must exist before the CCondiciones formulas read Cpagadas and
                ' SaldoCapital.
                If PRSTMSSALDOS Is Nothing Then PRSTMSSALDOS = New PrestamosSdos
                If gxDias <> "" Then calcularIncorporacion()
                If sAdministrativos <> "" Then calcularAdminitrativos(False)
                If Not oloParametros.BufferGeneral8 Is Nothing Then
                    ' CCondiciones prices only what is left of the loan: the remaining term and
                    ' the outstanding balance. Example: Interes 2, Plazo 12, Cpagadas 4,
                    ' SaldoCapital 8000 gives Pmt(0.02, 8, 8000) of about -1092.08, which is
                    ' negated and floored to 1092.
                    If (oloParametros.BufferGeneral8 = "CCondiciones") Then
                        ' Any value other than REDONDEO, including an empty setting, falls through
                        ' to Math.Floor, exactly like PISO.
                        Select Case sAjusteCuota.Trim.ToUpper
                            Case "REDONDEO"
                                ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital) * -1, oloParametros.Decimales)
                            Case "PISO"
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital) * -1)
                            Case Else
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital) * -1)
                        End Select
                    Else
                        Select Case sAjusteCuota.Trim.ToUpper
                            Case "REDONDEO"
                                ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial) * -1, oloParametros.Decimales)
                            Case "PISO"
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                            Case Else
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                        End Select
                    End If
                Else
                    Select Case sAjusteCuota.Trim.ToUpper
                        Case "REDONDEO"
                            ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial) * -1, oloParametros.Decimales)
                        Case "PISO"
                            ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                        Case Else
                            ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                    End Select
                End If
                ' In this path the installment and total finally come from the stored loan.
                ValorCuotaCorriente = oPRSTMS.ValorCuotaCorriente
                ValorCuotaTotal = oPRSTMS.ValorCuotaTotal
                '---------- CUOTA COMUN ------------------
                If oloParametros.AJCuota > 0 And oloParametros.AJCuota < 4 Then
                    ' AJCuota from 1 to 3 rounds the installment to a multiple of 10^AJCuota.
                    ' PadLeft keeps the integer part from being empty: 7 with AJCuota 2 becomes
                    ' "007", giving integer "0" and remainder 0.07.
                    sCadenaG = Format(ValorCuotaCorriente, "#########").PadLeft(oloParametros.AJCuota + 1, "0"c)
                    sEnteroG = Left(sCadenaG, sCadenaG.Length - oloParametros.AJCuota)
                    sDecimalG = Microsoft.VisualBasic.Right(sCadenaG, oloParametros.AJCuota)
                    sDecimalG = sDecimalG / (10 ^ (oloParametros.AJCuota))
                    ' Example with AJCuota 2: 1092 splits into "10" and 0.92, which rounds up to
                    ' 1100. 1049 gives 0.49 and drops to 1000. A remainder of exactly 0.5 rounds
                    ' down.
                    If sDecimalG > 0.5 Then
                        ValorCuotaCorriente = (sEnteroG + 1) * (10 ^ (oloParametros.AJCuota))
                    Else
                        ValorCuotaCorriente = sEnteroG * (10 ^ (oloParametros.AJCuota))
                    End If
                    If Interes > 0 Then
                        ' Rate back-solves the periodic rate that matches the rounded installment.
                        ' Interes is then stored as a percentage rounded to six decimals.
                        dInteresCfunctions = Rate(Plazo, ((ValorCuotaCorriente) * (-1)), CapitalInicial)
                    Else
                        dInteresCfunctions = 0
                    End If
                    Interes = Math.Round((dInteresCfunctions * 100), 6)
                End If
                '---------- FIN --------------------------
                'carga circunstancial del seguro administrativo
                If gxCuotas <> "" Then
                    ' The first argument to getDPagosCuota is True only when installment data
                    ' arrived in sCuotas.
                    ValorCuotaTotal = (ValorCuotaCorriente) + getDPagosCuota(True, -1, -1)
                Else
                    ValorCuotaTotal = (ValorCuotaCorriente) + getDPagosCuota(False, -1, -1)
                End If
                'fin carga circunstancial del seguro administrativo
            Else
                ' New or modified loans are filled from the XML. Incorporation runs only when
                ' bIncopr is set, and administrative charges are calculated only when
                ' cargarAdministrativos returns False.
                CompletarDatos(oDocP)
                If bIncopr Then calcularIncorporacion()
                If Not cargarAdministrativos() Then calcularAdminitrativos(False)
                ' The balance object is created after the loading calls, because the CCondiciones
                ' formulas below depend on it.
                If PRSTMSSALDOS Is Nothing Then PRSTMSSALDOS = New PrestamosSdos

                If Not oloParametros.BufferGeneral8 Is Nothing Then
                    If (oloParametros.BufferGeneral8 = "CCondiciones") Then
                        Select Case sAjusteCuota.Trim.ToUpper
                            Case "REDONDEO"
                                ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital) * -1, oloParametros.Decimales)
                            Case "PISO"
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital) * -1)
                            Case Else
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo - PRSTMSSALDOS.Cpagadas, PRSTMSSALDOS.SaldoCapital) * -1)
                        End Select
                    Else
                        Select Case sAjusteCuota.Trim.ToUpper
                            Case "REDONDEO"
                                ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial) * -1, oloParametros.Decimales)
                            Case "PISO"
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                            Case Else
                                ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                        End Select
                    End If
                Else
                    Select Case sAjusteCuota.Trim.ToUpper
                        Case "REDONDEO"
                            ValorCuotaCorriente = Math.Round(Pmt(Interes / 100, Plazo, CapitalInicial) * -1, oloParametros.Decimales)
                        Case "PISO"
                            ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                        Case Else
                            ValorCuotaCorriente = Math.Floor(Pmt(Interes / 100, Plazo, CapitalInicial) * -1)
                    End Select
                End If


                ' A stored loan that is being modified keeps its saved installment and total,
                ' unless the parameters say CCondiciones. This comparison trims BufferGeneral8,
                ' while the earlier ones do not.
                If oPRSTMS IsNot Nothing Then
                    If Not oloParametros.BufferGeneral8 Is Nothing Then
                        If Not (oloParametros.BufferGeneral8.Trim = "CCondiciones") Then
                            ValorCuotaCorriente = oPRSTMS.ValorCuotaCorriente
                            ValorCuotaTotal = oPRSTMS.ValorCuotaTotal
                        End If
                    Else
                        ValorCuotaCorriente = oPRSTMS.ValorCuotaCorriente
                        ValorCuotaTotal = oPRSTMS.ValorCuotaTotal
                    End If
                End If

                '---------- CUOTA COMUN ------------------
                If oloParametros.AJCuota > 0 And oloParametros.AJCuota < 4 Then
                    sCadenaG = Format(ValorCuotaCorriente, "#########").PadLeft(oloParametros.AJCuota + 1, "0"c)
                    sEnteroG = Left(sCadenaG, sCadenaG.Length - oloParametros.AJCuota)
                    sDecimalG = Microsoft.VisualBasic.Right(sCadenaG, oloParametros.AJCuota)
                    sDecimalG = sDecimalG / (10 ^ (oloParametros.AJCuota))
                    If sDecimalG > 0.5 Then
                        ValorCuotaCorriente = (sEnteroG + 1) * (10 ^ (oloParametros.AJCuota))
                    Else
                        ValorCuotaCorriente = sEnteroG * (10 ^ (oloParametros.AJCuota))
                    End If
                    If Interes > 0 Then
                        ' Under CCondiciones the rate is back-solved over the remaining term and
                        ' balance, matching how the installment was priced.
                        If Not oloParametros.BufferGeneral8 Is Nothing AndAlso oloParametros.BufferGeneral8 = "CCondiciones" Then
                            dInteresCfunctions = Rate(Plazo - PRSTMSSALDOS.Cpagadas, ((ValorCuotaCorriente) * (-1)), PRSTMSSALDOS.SaldoCapital)
                        Else
                            dInteresCfunctions = Rate(Plazo, ((ValorCuotaCorriente) * (-1)), CapitalInicial)
                        End If
                    Else
                        dInteresCfunctions = 0
                    End If
                    Interes = Math.Round((dInteresCfunctions * 100), 6)
                End If
                '---------- FIN --------------------------
                ValorCuotaTotal = (ValorCuotaCorriente) + getDPagosCuota(True, -1, -1)
            End If
        End If
        ' Runs on every path, including an empty xDoc, after the installment values are settled.
        cargarImpuestosAlPrestamo()
    End Sub
End Class
