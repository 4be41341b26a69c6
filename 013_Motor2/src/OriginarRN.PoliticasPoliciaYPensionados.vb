Imports Trace
Imports System.Xml.Serialization
Partial Public Class OriginarRN


#Region "ORIGINAR CREDITO NUEVO MOTOR 2"
#Region "VALIDACIONES MOTOR1"


    ''' <summary>
    ''' Funcion que valida politicas para el motor 1
    ''' </summary>
    ''' <param name="piConceptos">Objeto con datos a validar</param>
    ''' <param name="pixParam">Origen de parametrizacion</param>
    ''' <returns>String con causales</returns>
    ''' <remarks></remarks>
    Private Function validaPoliticasMotor1(ByVal piConceptos As ArrayList, ByVal pixParam As Xml.XmlDocument) As String
        Dim sCausales As String = ""
        Dim aAntiguedad As New ArrayList
        Try
            we7Trace.GetInstance.escribir("0", "validaPoliticasMotor1", "Entro")
            If IsNumeric(piConceptos(14)) Then
                If Convert.ToInt32(piConceptos(14)) >= 8 And Convert.ToInt32(piConceptos(14)) <= 249 Then
                    sCausales += "<CAUSAL ID='307'/>"
                End If
            End If
            If IsNumeric(piConceptos(14)) Then
                If Convert.ToInt32(piConceptos(14)) = 3 Then
                    sCausales += "<CAUSAL ID='335'/>"
                End If
            End If
            aAntiguedad.Clear()
            ptCalculaDiferenciaFechas(CDate(piConceptos(12)).Date, Now.Date, aAntiguedad)
            'edad actual CC
            we7Trace.GetInstance.escribir(0, "validaPoliticasMotor1", "Años.Meses.Dias Edad=" & aAntiguedad(0).ToString.ToUpper.Trim & "." & aAntiguedad(1).ToString.ToUpper.Trim & "." & aAntiguedad(2).ToString.ToUpper.Trim)
            Dim sEdadMayor79 As String = "79,9,0,>"
            If (ptValidaAntiguedad(sEdadMayor79, aAntiguedad)) Then
                sCausales += "<CAUSAL ID='301'/>"
            End If
            If (piConceptos(0) > 1000000) Then
                sCausales += "<CAUSAL ID='303'/>"
            End If
            If (piConceptos(0) > 100000000) Then
                sCausales += "<CAUSAL ID='304'/>"
            End If
            If piConceptos(1) >= 75 And piConceptos(0) > 30000000 Then
                sCausales += "<CAUSAL ID='305'/>"
            End If
            If piConceptos(1) < 75 And piConceptos(0) > 100000000 Then
                sCausales += "<CAUSAL ID='306'/>"
            End If
            we7Trace.GetInstance.escribir("0", "validaPoliticasMotor1", "SALIO OK " & sCausales)
            Return sCausales
        Catch ex As Exception
            we7Trace.GetInstance.escribir("0", "validaPoliticasMotor1", "SALIO ERROR " & ex.Message)
            Throw
        End Try
    End Function

#End Region

#Region "Politicas edad proxima a pension"
    Private Function validaPoliticasEdadPension(ByVal piConceptos As ArrayList, ByVal pixParam As Xml.XmlDocument, ByVal bEsPensionado As Boolean) As String
        Dim sCausales As String = ""
        Dim bEntro As Boolean = True
        Dim sDia As String 'dia fecha primer pago
        Dim sDiaHoy As String 'dia de hoy
        Dim dEdadpH As Double, dEdadpM As Double
        'Identifica que tipo de pension tiene con Lorrinix 
        Try
            we7Trace.GetInstance.escribir("0", "validaPoliticasEdadPension", "Entro ")
            Select Case Convert.ToInt32(piConceptos(18).ToString.Trim)
                Case 4, 9, 10, 11
                    we7Trace.GetInstance.escribir(0, "validaPoliticasEdadPension", "SALIO OK no aplica Politicas Edad proxima a pension" & sCausales)
                    Return sCausales
                Case 12
                    If bEsPensionado Then
                        we7Trace.GetInstance.escribir(0, "validaPoliticasEdadPension", "SALIO OK NO aplica Politicas Edad proxima a pension" & sCausales)
                        Return sCausales
                    Else
                        we7Trace.GetInstance.escribir(0, "validaPoliticasEdadPension", "Si aplica para validar Politicas Edad proxima a pension")
                    End If
                Case Else
                    we7Trace.GetInstance.escribir(0, "validaPoliticasEdadPension", "Si aplica para validar Politicas Edad proxima a pension")
            End Select
            'Despues de las validaciones debe ingresar para aplicar politicas
            dEdadpM = 0
            dEdadpH = 0
            Dim xAtributo As Xml.XmlAttribute
            xAtributo = pixParam.SelectSingleNode("RESPUESTA/LORRINIX/@EDADPH")
            If Not (xAtributo Is Nothing) Then
                dEdadpH = xAtributo.InnerText - 1 + 0.83333
            Else
                dEdadpH = 65
            End If
            xAtributo = Nothing
            xAtributo = pixParam.SelectSingleNode("RESPUESTA/LORRINIX/@EDADPM")
            If Not (xAtributo Is Nothing) Then
                dEdadpM = xAtributo.InnerText - 1 + 0.83333
            Else
                dEdadpM = 60
            End If
            If piConceptos(4) = dEdadpH Or piConceptos(4) = dEdadpM Then
                sDia = Day(piConceptos(12))
                sDiaHoy = Day(Now)
                If CInt(sDia) < CInt(sDiaHoy) Then
                    bEntro = True
                Else
                    bEntro = False
                End If
            End If
            If (piConceptos(3) = "2" And piConceptos(4) >= dEdadpM) And bEntro Then
                sCausales += "<CAUSAL ID='151'/> "
            End If
            If (piConceptos(3) = "1" And piConceptos(4) >= dEdadpH) And bEntro Then
                sCausales += "<CAUSAL ID='151'/> "
            End If
            we7Trace.GetInstance.escribir("0", "validaPoliticasEdadPension", "SALIO OK " & sCausales)
            Return sCausales
        Catch ex As Exception
            we7Trace.GetInstance.escribir("0", "validaPoliticasEdadPension", "SALIO ERROR " & ex.Message)
            Throw
        End Try
    End Function
#End Region

#Region "Politicas Policia NAL Lorrinix"


    Private Function validaPoliticasPoliciaV2(ByVal piConceptos As ArrayList) As String
        'Edad <60 años Cod Nomina <>23 Cod Nomina = 24
        'Fecha de ingreso <1/01/2016
        'Edad <60  y mayor a 1.5 SMMLV
        'No se debe aplicar
        Dim sCausales As String = ""
        Dim lOf As New ArrayList
        Try
            we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "ENTRO")

            If (piConceptos(10) = CPOLICIA) Then
                If ((CStr(piConceptos(7)).ToUpper = "NIVEL EJECUTIVO" And CStr(piConceptos(8)).ToUpper = "PATRULLERO (PAT)") And (CDbl(piConceptos(0)) > 15000000 Or piConceptos(11) < 12 Or piConceptos(11) > 72 Or getRestaFechas(CDate(piConceptos(9)).Date, Now.Date) <= 24)) Then
                    sCausales += "<CAUSAL ID='155'/> "
                End If
                If ((getRestaFechas(CDate(piConceptos(9)).Date, Now.Date) > 24 And (CStr(piConceptos(7)).ToUpper = "NIVEL EJECUTIVO" And CStr(piConceptos(8)).ToUpper = "PATRULLERO (PAT)")) And (piConceptos(11) < 12 Or piConceptos(11) > 72 Or CDbl(piConceptos(0)) > 30000000)) Then
                    sCausales += "<CAUSAL ID='153'/>"
                End If
                lOf.Add("COMISARIO (COM)")
                lOf.Add("SUBCOMISARIO (SUBC)")
                lOf.Add("INTENDENTE JEFE (INTJ)")
                lOf.Add("INTENDENTE (INT)")
                lOf.Add("SUBINTENDENTE (SUBIN)")
                If ((CStr(piConceptos(7)).ToUpper = "NIVEL EJECUTIVO" And getValidacion_Opciones(lOf, CStr(piConceptos(8)).ToUpper) = -1) And (getRestaFechas(CDate(piConceptos(9)).Date, Now.Date) < 60 Or piConceptos(11) < 12 Or piConceptos(11) > 72 Or CDbl(piConceptos(0)) > 30000000 Or (getRestaFechas(CDate(piConceptos(9)).Date, Now.Date) > 300))) Then
                    sCausales += "<CAUSAL ID='156'/> "
                End If
                If (piConceptos(6) = "ORG Compra de Cartera" Or piConceptos(6) = "CEXP Compra de Cartera") Then
                    sCausales += "<CAUSAL ID='156'/> "
                End If
                lOf = New ArrayList
            End If
            we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "SALIO OK " & sCausales)
            Return sCausales
        Catch ex As Exception
            sCausales = ""
            we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "SALIO ERROR " & ex.Message)
            Return sCausales
        End Try
    End Function

    Private Function validaPoliticasPolicia(ByVal piConceptos As ArrayList) As String
        'Edad <60 años Cod Nomina <>23 Cod Nomina = 24
        'Fecha de ingreso <1/01/2016
        'Edad <60  y mayor a 1.5 SMMLV
        'No se debe aplicar
        Dim sCausales As String = ""
        Dim sEscalafonNivel1 As String
        Dim sEscalafonNivel2 As String
        Dim aAntiguedad As New ArrayList
        Dim lOf As New ArrayList
        Try
            we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "ENTRO")
            Dim iTipoEmpleado As Integer = Convert.ToInt32(piConceptos(18).ToString.Trim)
            If Not (iTipoEmpleado.Equals(1)) Then
                we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "SALIO OK no aplica Politicas Policia" & sCausales)
                Return sCausales
            Else
                we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "Si aplica para validar Politicas Policia")
                aAntiguedad.Clear()
                ptCalculaDiferenciaFechas(CDate(piConceptos(9)).Date, Now.Date, aAntiguedad)
                'edad actual CC
                we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "Años.Meses.Dias antiguedad=" & aAntiguedad(0).ToString.ToUpper.Trim & "." & aAntiguedad(1).ToString.ToUpper.Trim & "." & aAntiguedad(2).ToString.ToUpper.Trim)
                sEscalafonNivel1 = (piConceptos(7).ToString.Trim.ToUpper)
                If sEscalafonNivel1 = "NIVEL EJECUTIVO" Then
                    sEscalafonNivel2 = (piConceptos(8).ToString.Trim.ToUpper)
                    If sEscalafonNivel2 = "PATRULLERO (PAT)" Then
                        Dim sUnoMenos6 As String = "0,6,0,<"
                        If (ptValidaAntiguedad(sUnoMenos6, aAntiguedad)) Then
                            sCausales += "<CAUSAL ID='253'/>"
                        End If
                        Dim sSeisMasUno As String = "0,6,0,>="
                        Dim sSinTopeTotal As String = "2,0,0,<="
                        If ptValidaAntiguedad(sSeisMasUno, aAntiguedad) And ptValidaAntiguedad(sSinTopeTotal, aAntiguedad) Then
                            If (piConceptos(11) < 12) Then
                                sCausales += "<CAUSAL ID='254'/>"
                            End If
                            If (piConceptos(11) > 72) Then
                                sCausales += "<CAUSAL ID='255'/>"
                            End If
                            If (piConceptos(0) > 15000000) Then
                                sCausales += "<CAUSAL ID='256'/>"
                            End If
                        End If
                        Dim sDosMasUno As String = "2,0,1,>="
                        If (ptValidaAntiguedad(sDosMasUno, aAntiguedad)) Then
                            If (piConceptos(11) < 12) Then
                                sCausales += "<CAUSAL ID='421'/>"
                            End If
                            If (piConceptos(11) > 72) Then
                                sCausales += "<CAUSAL ID='422'/>"
                            End If
                            If (piConceptos(0) > 30000000) Then
                                sCausales += "<CAUSAL ID='257'/>"
                            End If
                        End If
                        Dim sQuinceMas As String = "15,0,0,>="
                        If (ptValidaAntiguedad(sQuinceMas, aAntiguedad)) Then
                            sCausales += "<CAUSAL ID='260'/>"
                        End If
                    Else 'no patrullero
                        Dim sCincoMenos As String = "5,0,0,<="
                        If (ptValidaAntiguedad(sCincoMenos, aAntiguedad)) Then
                            sCausales += "<CAUSAL ID='259'/>"
                        End If
                        Dim sMasVeinticincomas As String = "25,0,1,>="
                        If (ptValidaAntiguedad(sMasVeinticincomas, aAntiguedad)) Then
                            sCausales += "<CAUSAL ID='269'/>"
                        End If
                        Dim sCincoMas As String = "5,0,1,>="
                        Dim sVeinticincoMenos As String = "25,0,0,<="
                        If (ptValidaAntiguedad(sCincoMas, aAntiguedad) And ptValidaAntiguedad(sVeinticincoMenos, aAntiguedad)) Then
                            If (piConceptos(11) < 12) Then
                                sCausales += "<CAUSAL ID='423'/>"
                            End If
                            If (piConceptos(11) > 72) Then
                                sCausales += "<CAUSAL ID='424'/>"
                            End If
                            If (piConceptos(0) > 60000000) Then
                                sCausales += "<CAUSAL ID='425'/>"
                            End If
                        End If
                    End If
                ElseIf sEscalafonNivel1 = "SUBOFICIALES" Then
                    Dim sUnoMenos As String = "1,0,0,<"
                    If (ptValidaAntiguedad(sUnoMenos, aAntiguedad)) Then
                        sCausales += "<CAUSAL ID='261'/>"
                    End If
                    Dim sMasVeinticincomas As String = "25,0,1,>="
                    If (ptValidaAntiguedad(sMasVeinticincomas, aAntiguedad)) Then
                        sCausales += "<CAUSAL ID='262'/>"
                    End If
                    Dim sMas1MenosCinco As String = "1,0,0,>="
                    Dim sCincoM As String = "5,0,0,<="
                    If (ptValidaAntiguedad(sMas1MenosCinco, aAntiguedad) And ptValidaAntiguedad(sCincoM, aAntiguedad)) Then
                        If (piConceptos(11) < 12) Then
                            sCausales += "<CAUSAL ID='263'/>"
                        End If
                        If (piConceptos(11) > 72) Then
                            sCausales += "<CAUSAL ID='264'/>"
                        End If
                        If (piConceptos(0) > 30000000) Then
                            sCausales += "<CAUSAL ID='265'/>"
                        End If
                    End If
                    Dim sCincoM1 As String = "5,0,1,>="
                    Dim sVCM As String = "25,0,0,<="
                    If (ptValidaAntiguedad(sCincoM1, aAntiguedad) And ptValidaAntiguedad(sVCM, aAntiguedad)) Then
                        If (piConceptos(11) < 12) Then
                            sCausales += "<CAUSAL ID='266'/>"
                        End If
                        If (piConceptos(11) > 72) Then
                            sCausales += "<CAUSAL ID='267'/>"
                        End If
                        If (piConceptos(0) > 60000000) Then
                            sCausales += "<CAUSAL ID='268'/>"
                        End If
                    End If
                ElseIf sEscalafonNivel1 = "OFICIALES" Then
                    Dim sUnoMenos As String = "1,0,0,<"
                    If (ptValidaAntiguedad(sUnoMenos, aAntiguedad)) Then
                        sCausales += "<CAUSAL ID='270'/>"
                    End If
                    Dim sMasVeinticincomas As String = "25,0,1,>="
                    If (ptValidaAntiguedad(sMasVeinticincomas, aAntiguedad)) Then
                        sCausales += "<CAUSAL ID='271'/>"
                    End If
                    Dim sMas1MenosCinco As String = "1,0,0,>="
                    Dim sCincoM As String = "5,0,0,<="
                    If (ptValidaAntiguedad(sMas1MenosCinco, aAntiguedad) And ptValidaAntiguedad(sCincoM, aAntiguedad)) Then
                        If (piConceptos(11) < 12) Then
                            sCausales += "<CAUSAL ID='272'/>"
                        End If
                        If (piConceptos(11) > 72) Then
                            sCausales += "<CAUSAL ID='273'/>"
                        End If
                        If (piConceptos(0) > 30000000) Then
                            sCausales += "<CAUSAL ID='274'/>"
                        End If
                    End If
                    Dim sCincoM1 As String = "5,0,1,>="
                    Dim sVCM As String = "25,0,0,<="
                    If (ptValidaAntiguedad(sCincoM1, aAntiguedad) And ptValidaAntiguedad(sVCM, aAntiguedad)) Then
                        If (piConceptos(11) < 12) Then
                            sCausales += "<CAUSAL ID='275'/>"
                        End If
                        If (piConceptos(11) > 72) Then
                            sCausales += "<CAUSAL ID='276'/>"
                        End If
                        If (piConceptos(0) > 60000000) Then
                            sCausales += "<CAUSAL ID='277'/>"
                        End If
                    End If
                ElseIf sEscalafonNivel1 = "PROFESIONAL UNIVERSITARIO" Then
                    Dim sMenosUno As String = "1,0,0,<"
                    Dim sMasUno As String = "1,0,0,>="
                    If (ptValidaAntiguedad(sMenosUno, aAntiguedad)) Then
                        sCausales += "<CAUSAL ID='278'/>"
                    End If
                    If (ptValidaAntiguedad(sMasUno, aAntiguedad)) Then
                        If (piConceptos(11) < 12) Then
                            sCausales += "<CAUSAL ID='279'/>"
                        End If
                        If (piConceptos(11) > 72) Then
                            sCausales += "<CAUSAL ID='280'/>"
                        End If
                        If (piConceptos(0) > 20000000) Then
                            sCausales += "<CAUSAL ID='281'/>"
                        End If
                    End If
                End If
            End If
            we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "SALIO OK " & sCausales)
            Return sCausales
        Catch ex As Exception
            we7Trace.GetInstance.escribir(0, "validaPoliticasPolicia", "SALIO ERROR " & ex.Message)
            Throw
        End Try
    End Function

#End Region
#Region "Politicas Pensionados NAL Lorrinix"

    Private Function validaPoliticasPensionados(ByVal piConceptos As ArrayList, ByVal bEsPensionado As Boolean) As String
        Dim sCausales As String = ""
        Try


            we7Trace.GetInstance.escribir(0, "validaPoliticasPensionados", "ENTRO")
            'valida no aplica politicas general
            Select Case Convert.ToInt32(piConceptos(18).ToString.Trim)
                Case 4, 9, 10, 11
                    we7Trace.GetInstance.escribir(0, "validaPoliticasPensionados", "Si aplica para validar Politicas Pensionados")
                Case 12
                    If Not (bEsPensionado) Then
                        we7Trace.GetInstance.escribir(0, "validaPoliticasPensionados", "SALIO OK no aplica Politicas Pensionados, escalafon 12 y NO es pensionado" & sCausales)
                        Return sCausales
                    End If
                Case Else
                    we7Trace.GetInstance.escribir(0, "validaPoliticasPensionados", "SALIO OK no aplica Politicas Pensionados" & sCausales)
                    Return sCausales
            End Select
            If (piConceptos(11) < 12) Then
                sCausales += "<CAUSAL ID='396'/>"
            End If
            'valida codigo de nomina
            'Cod Nomina 5747, 5749, 5752, 6271, 6295,
            'MENOR A la mayor edad
            Select Case piConceptos(5).ToString.Trim
                Case "5747", "5749", "5752", "5787", "6271", "6295"
                    'Edad >=85 (65+20 paramtrica)
                    If (piConceptos(11) > 92) Then
                        sCausales += "<CAUSAL ID='471'/>"
                    End If
                Case Else
                    'Edad >=80
                    If (piConceptos(11) > 84) Then
                        sCausales += "<CAUSAL ID='397'/>"
                    End If
            End Select
            If (piConceptos(0) > 100000000) Then
                sCausales += "<CAUSAL ID='398'/>"
            End If
            we7Trace.GetInstance.escribir(0, "validaPoliticasPensionados", "SALIO OK " & sCausales)
            Return sCausales
        Catch ex As Exception
            we7Trace.GetInstance.escribir(0, "validaPoliticasPensionados", "SALIO ERROR " & ex.Message)
            Throw
        End Try
    End Function

#End Region
#End Region

End Class
