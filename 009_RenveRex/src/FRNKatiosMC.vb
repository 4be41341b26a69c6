' Calculates loan interest figures and assembles statement data as XML. calcularInteresesIniciales
' appends interest-breakdown elements to a loan's ENCABEZADO header. It fills them from the
' INTINICIALES charge, spreading the charge flat over the days for loans starting before 2016 and
' compounding the requested capital otherwise. generarAmortizacionReal reads the process
' parameters and fetches each listed loan with its initial amortization. It concatenates them into
' one EXTRACTOS string, reports progress on the shared process object and passes the text to
' generarPDFs. getKASociada classifies a PRESTAMOS node as CEXP or ORG from its Prstms attributes.
' Errors raised inside each method's Try block are discarded.
Imports System.Xml
Imports ElraZo
Imports PrisaDex
Imports RenveRex.General
Partial Public Class FRNKatios

    ''' <summary>
    ''' Expects XmlExtracto to be the parent of a PRESTAMO element. It works in two stages: first it
    ''' appends twelve zero-valued elements under PRESTAMO/ENCABEZADO, then, when the INTINICIALES
    ''' charge value is numeric and above zero, it overwrites them with day counts and amounts.
    ''' Nothing checks for existing elements, so each call appends another set. Any exception is
    ''' discarded, leaving whatever was appended or written up to that point.
    ''' </summary>
    Private Sub calcularInteresesIniciales(ByRef XmlExtracto As XmlNode)
        Dim CapitalInicial As Double
        Dim fechaDesembolso As Date
        Dim Fecha1 As Date
        Dim FechaInicio As Date
        Dim Tasa As Double
        Dim InteresDiasCausados As Double
        Dim DiasCausado As Integer
        Dim DiasIncorporacion As Integer
        Dim DiasXcobrar As Integer
        Dim DiasReintegrado As Integer
        Dim InteresesXcobrar As Double
        Dim Proyectado As Integer
        Dim tasaIDicho As Double
        Try
            '20200408
            'agregar nuevos nodos
            Dim xeTag1, xeTag2, xeTag3, xeTag4, xeTag5, xeTag6, xeTag7, xeTag8, xeTag9, xeTag10 As XmlElement
            ' The tags are created and appended before any calculation, so the header carries
            ' these fields with "0" even when the charge is absent or a later step fails.
            xeTag9 = XmlExtracto.OwnerDocument.CreateElement("IProyectadosDias")
            xeTag10 = XmlExtracto.OwnerDocument.CreateElement("IProyectadosValor")
            xeTag9.InnerText = "0"
            xeTag10.InnerText = "0"
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag9)
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag10)

            xeTag1 = XmlExtracto.OwnerDocument.CreateElement("ICausadosDias")
            xeTag2 = XmlExtracto.OwnerDocument.CreateElement("ICausadosValor")
            xeTag1.InnerText = "0"
            xeTag2.InnerText = "0"
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag1)
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag2)

            xeTag3 = XmlExtracto.OwnerDocument.CreateElement("IxCausadosDias")
            xeTag4 = XmlExtracto.OwnerDocument.CreateElement("IxCausadosValor")
            xeTag3.InnerText = "0"
            xeTag4.InnerText = "0"
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag3)
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag4)

            xeTag5 = XmlExtracto.OwnerDocument.CreateElement("IxReintegroDias")
            xeTag6 = XmlExtracto.OwnerDocument.CreateElement("IxReintegroValor")
            xeTag5.InnerText = "0"
            xeTag6.InnerText = "0"
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag5)
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag6)

            xeTag7 = XmlExtracto.OwnerDocument.CreateElement("IxCobrarDias")
            xeTag8 = XmlExtracto.OwnerDocument.CreateElement("IxCobrarValor")
            xeTag7.InnerText = "0"
            xeTag8.InnerText = "0"
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag7)
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag8)

            'Reuperar variables
            Dim xeTag11, xeTag12 As XmlElement
            ' These two elements are appended with 0 and are not written again in this method.
            xeTag11 = XmlExtracto.OwnerDocument.CreateElement("IxReintegradosDias")
            xeTag12 = XmlExtracto.OwnerDocument.CreateElement("IxReintegradosValor")
            xeTag11.InnerText = 0
            xeTag12.InnerText = 0
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag11)
            XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO").AppendChild(xeTag12)

            '2) HALLAR EL INTERES CAUSADO A LA FECHA DE CORTE
            '----------------------------------------
            '20180522
            ' se hacen cambios aqui para corregir calculos
            If Not XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR") Is Nothing AndAlso IsNumeric(XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").InnerText) AndAlso XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").Value > 0 Then
                ' Formatting Now as yyyy-MM-dd and converting it back drops the time, so Fecha1 is
                ' today at midnight and compares with FechaInicio by date only.
                Fecha1 = Now.ToString("yyyy-MM-dd")
                ' Tasa and CapitalInicial are read here but used only by the compound branch for
                ' start dates from 2016 on.
                Tasa = XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO/Intereses").InnerText
                CapitalInicial = XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO/CapitalSolicitado").InnerText
                FechaInicio = CDate(XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO/FechaInicial").InnerText).ToString("yyyy-MM-dd")
                fechaDesembolso = CDate(XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO/FechaDesembolso").InnerText).ToString("yyyy-MM-dd")

                ' estos pasos solo se hacen para la primera amortizacion entre el desembolso y el 31 de diciembre de 2015
                'para el resto de años el proceso se hace de otra manera
                If Year(FechaInicio) < 2016 Then
                    DiasIncorporacion = CInt(XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO/DiasIncorporacion").InnerText)
                    xeTag9.InnerText = DiasIncorporacion

                    'pasar el valor para el año menor a 2015
                    If XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").InnerText > 0 Then
                        xeTag10.InnerText = XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").InnerText
                    Else
                        xeTag10.InnerText = "0"
                    End If

                    'causados
                    If XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").InnerText > 0 AndAlso DiasIncorporacion > 0 Then
                        ' Daily share of the charge, e.g. 30000 over 30 days gives 1000 per day;
                        ' with zero days the share is set to 0 instead of dividing by zero.
                        tasaIDicho = XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").InnerText / DiasIncorporacion
                    Else
                        tasaIDicho = 0
                    End If

                    'causado con corte a hoy
                    If Fecha1 >= FechaInicio Then
                        DiasCausado = Math.Abs(DateDiff(DateInterval.Day, FechaInicio, fechaDesembolso))
                    Else
                        DiasCausado = Math.Abs(DateDiff(DateInterval.Day, fechaDesembolso, Fecha1))
                    End If
                    xeTag1.InnerText = DiasCausado
                    ' Worked case: 1000 per day and 30 accrued days gives 30000, rounded to whole
                    ' units.
                    InteresDiasCausados = System.Math.Round(DiasCausado * tasaIDicho, 0)

                    xeTag2.InnerText = InteresDiasCausados

                    'proyectados
                    If Fecha1 >= FechaInicio Then
                        DiasXcobrar = 0
                        InteresesXcobrar = 0
                    Else
                        DiasXcobrar = DiasIncorporacion - DiasCausado
                        InteresesXcobrar = System.Math.Round(DiasXcobrar * tasaIDicho, 0)
                    End If
                    xeTag3.InnerText = DiasXcobrar
                    xeTag4.InnerText = InteresesXcobrar

                    'reintegrados
                    DiasReintegrado = DiasIncorporacion - DiasCausado - DiasXcobrar
                    If DiasReintegrado < 0 Then
                        DiasReintegrado = 0
                        InteresesXcobrar = 0
                    Else
                        InteresesXcobrar = System.Math.Round(DiasReintegrado * tasaIDicho, 0)
                    End If
                    xeTag5.InnerText = DiasReintegrado
                    xeTag6.InnerText = InteresesXcobrar

                    '20170131
                    Proyectado = (DiasIncorporacion - DiasCausado - DiasXcobrar - DiasReintegrado)
                    'Se realiza valor absoluto para garantizar un valor positivo
                    Proyectado = Math.Abs(Proyectado)
                    ' Proyectado is whatever the other three day counts leave unexplained, taken
                    ' as an absolute value. It is nonzero only when accrued days exceed
                    ' DiasIncorporacion after FechaInicio, e.g. 35 accrued on 30 gives 5 days,
                    ' 5000, written to IxCobrarDias and IxCobrarValor.
                    If Proyectado = 0 Then
                        InteresesXcobrar = 0
                    Else
                        InteresesXcobrar = System.Math.Round(Proyectado * tasaIDicho, 0)
                    End If

                    xeTag7.InnerText = Proyectado
                    xeTag8.InnerText = InteresesXcobrar
                Else
                    ' Fills the same header fields as the earlier branch, but the amounts are
                    ' recomputed from Tasa and CapitalInicial rather than from the charge;
                    ' IProyectadosValor still shows the charge itself.
                    DiasIncorporacion = CInt(XmlExtracto.SelectSingleNode("PRESTAMO/ENCABEZADO/DiasIncorporacion").InnerText)
                    xeTag9.InnerText = DiasIncorporacion

                    If XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").InnerText > 0 Then
                        xeTag10.InnerText = XmlExtracto.SelectSingleNode("PRESTAMO/PRESTAMOSCARGOS/CARGO [@NOMBRE='INTINICIALES']/@VALOR").InnerText
                    Else
                        xeTag10.InnerText = "0"
                    End If
                    '20180522 se recalculan los intereses
                    Dim interesMensual As Double
                    'causado con corte a hoy
                    If Fecha1 >= FechaInicio Then
                        DiasCausado = Math.Abs(DateDiff(DateInterval.Day, FechaInicio, fechaDesembolso))
                    Else
                        DiasCausado = Math.Abs(DateDiff(DateInterval.Day, fechaDesembolso, Fecha1))
                    End If
                    xeTag1.InnerText = DiasCausado

                    ' Converts the monthly percentage Tasa into an effective annual rate, e.g.
                    ' Tasa 1 gives 1.01^12 − 1, about 0.126825.
                    interesMensual = (Math.Pow(Tasa / 100 + 1, 12) - 1)
                    ' FV with no payments and present value −CapitalInicial returns
                    ' CapitalInicial·(1+rate)^(days/360), so subtracting the capital leaves the
                    ' interest on a 360-day year. Example: 1,000,000 over 30 days at the rate
                    ' above grows by exactly 1.01, giving 10000.
                    InteresDiasCausados = Math.Round(FV(interesMensual, DiasCausado / 360, 0, -CapitalInicial) - CapitalInicial, 0)
                    xeTag2.InnerText = InteresDiasCausados

                    'proyectados
                    If Fecha1 >= FechaInicio Then
                        DiasXcobrar = 0
                        InteresesXcobrar = 0
                    Else
                        ' Pending days use the same compound formula over DiasXcobrar; both are
                        ' zero once FechaInicio has been reached.
                        DiasXcobrar = DiasIncorporacion - DiasCausado
                        interesMensual = (Math.Pow(Tasa / 100 + 1, 12) - 1)
                        InteresesXcobrar = Math.Round(FV(interesMensual, DiasXcobrar / 360, 0, -CapitalInicial) - CapitalInicial, 0)
                    End If
                    xeTag3.InnerText = DiasXcobrar
                    xeTag4.InnerText = InteresesXcobrar

                    'reintegrados
                    DiasReintegrado = DiasIncorporacion - DiasCausado - DiasXcobrar
                    ' Reintegrated days follow the same rule as in the pre-2016 branch, with
                    ' negatives clamped to 0 and a zero amount.
                    If DiasReintegrado < 0 Then
                        DiasReintegrado = 0
                        InteresesXcobrar = 0
                    Else
                        interesMensual = (Math.Pow(Tasa / 100 + 1, 12) - 1)
                        InteresesXcobrar = Math.Round(FV(interesMensual, DiasReintegrado / 360, 0, -CapitalInicial) - CapitalInicial, 0)
                    End If
                    xeTag5.InnerText = DiasReintegrado
                    xeTag6.InnerText = InteresesXcobrar

                    'Ahora de una vez, hallar el interes a cobrar
                    Proyectado = (DiasIncorporacion - DiasCausado - DiasXcobrar - DiasReintegrado)
                    'Se realiza valor absoluto para garantizar un valor positivo
                    Proyectado = Math.Abs(Proyectado)
                    ' The guard tests DiasXcobrar, so once FechaInicio has been reached the amount
                    ' is 0 whatever Proyectado is.
                    If DiasXcobrar = 0 Then
                        InteresesXcobrar = 0
                    Else
                        interesMensual = (Math.Pow(Tasa / 100 + 1, 12) - 1)

                        InteresesXcobrar = Math.Round(FV(interesMensual, Proyectado / 360, 0, -CapitalInicial) - CapitalInicial, 0)
                    End If

                    xeTag7.InnerText = Proyectado
                    xeTag8.InnerText = InteresesXcobrar

                End If
                '///////////////////////
                '// fin del trabajamiento solo para la primera amortizacion
                '//////////////////////////
            End If

        Catch ex As Exception
            'CORRECCION 20190222
        End Try
    End Sub

    ''' <summary>
    ''' Builds one EXTRACTOS XML string covering every loan listed in the process parameters and
    ''' returns what generarPDFs returns for it. It returns "" when there is no Prestamos parameter,
    ''' and Nothing when an exception is raised inside the Try block. Progress is written to
    ''' oProceso.Avance as loans are processed.
    ''' </summary>
    Private Function generarAmortizacionReal(ByVal TUActivo As String, ByVal UActivo As String, ByRef oProceso As PrisaDex.ProcesosEA) As Object
        Dim xdPrestamos As XmlDocument
        Dim xdExtractos As New XmlDocument
        Dim xdTempo As New XmlDocument
        Dim xnPrestamo As XmlNode
        Dim xnTemp As XmlNode
        Dim sEmail As String = ""
        Dim dFechaPago As String = ""
        Dim sFechaExpedicion As String = ""
        Dim sFechaGeneracion As String = ""
        Dim SPrestamos As String = ""
        Dim CadenaExtracto As String
        Dim xdAmortizaciones As XmlDocument
        Dim xdUltimos As XmlDocument
        Dim xdAmortizacion As XmlDocument
        Dim sParametros As String
        Dim sFlagsGE As String
        Dim Contador As Decimal
        Dim Porcentaje As Decimal
        Dim CuentaTotal As Integer
        Dim SGeneraPDF As String

        Dim xdParms As XmlDocument
        Dim xdParams As XmlDocument

        xdParms = New XmlDocument
        xdParms.XmlResolver = Nothing
        ' Data1 is XML whose RESPUESTA content is underscore-separated text. The second piece is
        ' the location loaded as the parameter document, so text without an underscore fails here,
        ' outside the Try.
        xdParms.LoadXml(oProceso.Data1)
        xdParams = New XmlDocument
        xdParams.XmlResolver = Nothing
        xdParams.Load(xdParms.SelectSingleNode("RESPUESTA").InnerXml.Split("_")(1))


        SGeneraPDF = "0"
        ' Each parameter is optional and keeps its default when missing. Concatenado is passed
        ' through as "1" or "0" on the root element; CBool throws on text that is not a boolean.
        If Not xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']") Is Nothing Then
            If CBool(xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']").InnerText) Then
                SGeneraPDF = "1"
            Else
                SGeneraPDF = "0"
            End If
        End If
        If Not xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']") Is Nothing Then
            sEmail = xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']").InnerText
        End If
        If Not xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']") Is Nothing Then
            dFechaPago = xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']").InnerText
        End If
        If Not xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']") Is Nothing Then
            sFechaExpedicion = xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']").InnerText
        End If
        If Not xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']") Is Nothing Then
            sFechaGeneracion = xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']").InnerText
        End If
        If Not xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']") Is Nothing Then
            ' The loan list is the RESPUESTA child of the Prestamos attribute, reloaded as its own
            ' document. Without it, xdPrestamos stays Nothing and the method returns "".
            SPrestamos = xdParams.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']").SelectSingleNode("RESPUESTA").OuterXml
            xdPrestamos = New XmlDocument
            xdPrestamos.LoadXml(SPrestamos)
        End If

        'ACA GENERO EL XML INICIAL
        If sEmail <> "" Then
            ' The root element is left open here and closed after the loop, so the string becomes
            ' well-formed only once every loan has been appended.
            CadenaExtracto = "<EXTRACTOS Concatenado=""" + SGeneraPDF + """ Email=""" + sEmail + """>"
        Else
            CadenaExtracto = "<EXTRACTOS Concatenado=""" + SGeneraPDF + """>"
        End If
        xdAmortizaciones = New XmlDocument
        xdUltimos = New XmlDocument
        xdAmortizacion = New XmlDocument
        Contador = 0
        If Not xdPrestamos Is Nothing Then
            ' Twice the number of PRESTAMOS groups is the progress denominator, and the same total
            ' is handed on to generarPDFs.
            CuentaTotal = xdPrestamos.SelectNodes("RESPUESTA/PRESTAMOS").Count * 2
        End If

        Try
            'aqui inicia el trabajamiento de las amortizaciones
            If Not xdPrestamos Is Nothing Then
                For Each xnPrestamo In xdPrestamos.SelectNodes("RESPUESTA/PRESTAMOS")
                    'ACa creo el documento xml

                    For Each xnTemp In xnPrestamo.SelectNodes("Prstms")
                        CadenaExtracto += "<EXTRACTO>"
                        ' FGENERACION and FVENCIMIENTO both come from FechaExpedicion, and
                        ' FPROYECCION from FechaPago. An empty or unparseable date makes CDate
                        ' throw, which the Catch below absorbs.
                        CadenaExtracto += "<FGENERACION>" + Format(CDate(sFechaExpedicion), "yyyy/MM/dd") + "</FGENERACION>"
                        CadenaExtracto += "<FPROYECCION>" + Format(CDate(dFechaPago), "yyyy/MM/dd") + "</FPROYECCION>"
                        ' Loads the full loan XML by its IdPrestamo; the children of its document
                        ' element become the body of the PRESTAMO element.
                        xdTempo = get_OPrestamoXML(xnTemp.Attributes("IdPrestamo").InnerText, aoStorage.VirtualURL, "1", False, "", True)
                        CadenaExtracto += "<FVENCIMIENTO>" + Format(CDate(sFechaExpedicion), "yyyy/MM/dd") + "</FVENCIMIENTO>"
                        'ahora genero las amortizaciones
                        sParametros = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(dFechaPago).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='EXTRACTO'>1</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO><ATRIBUTO ID='AMORTI'>1</ATRIBUTO>"
                        'modificacion 20180104
                        sFlagsGE = getFlagsDefecto(0, False)
                        sParametros += "<ATRIBUTO ID=""FLAGS"">" & sFlagsGE & "</ATRIBUTO>"
                        sParametros += "</PARAMETROS>"
                        xdAmortizaciones = New XmlDocument
                        xdUltimos = New XmlDocument
                        ' xdAmortizacion is reused across loans, and LoadXml replaces its content
                        ' each time; only its AmortizacionInicial node is copied into the extract.
                        ' xdAmortizaciones was just recreated empty, so its InnerXml adds nothing.
                        xdAmortizacion.LoadXml(getAmortizacion(TUActivo, UActivo, aoStorage.VirtualURL, xdTempo.OuterXml, False).OuterXml)
                        CadenaExtracto += "<PRESTAMO>"
                        CadenaExtracto += xdTempo.DocumentElement.InnerXml
                        CadenaExtracto += xdAmortizaciones.InnerXml + xdAmortizacion.SelectSingleNode("AmortizacionInicial").OuterXml
                        CadenaExtracto += "</PRESTAMO>"
                        CadenaExtracto += "</EXTRACTO>"
                        If Not oProceso Is Nothing Then
                            Contador += 1
                            ' Contador counts Prstms entries; with three single-entry groups
                            ' CuentaTotal is 6, and the loop reports about 16.67, 33.33 and 50.
                            ' updateProceso runs only when the percentage rises, so Avance never
                            ' decreases here.
                            Porcentaje = (Contador * 100) / CuentaTotal
                            If Porcentaje > oProceso.Avance Then
                                oProceso.Avance = Porcentaje
                                Call updateProceso(oProceso)
                            End If
                        End If
                    Next
                Next
                CadenaExtracto += "</EXTRACTOS>"
                xdExtractos = New XmlDocument
                ' Parsing the assembled string makes malformed text throw before generarPDFs runs;
                ' the raw string, not this document, is what gets passed on.
                xdExtractos.LoadXml(CadenaExtracto)
                Return generarPDFs(CadenaExtracto, "3", oProceso, CuentaTotal, "", "", False)
            Else
                Return ""
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns "CEXP" as soon as any Prstms child of the PRESTAMOS root has a KAsociada attribute
    ''' equal to CEXP or USC, after trimming and ignoring case. Otherwise it returns "ORG",
    ''' including when the node cannot be loaded.
    ''' </summary>
    Public Function getKASociada(ByVal xNodePrestamos As XmlNode) As String
        Dim sKAsociada As String = "ORG"
        Dim xdDocument As XmlDocument
        Dim xNodoTemporal As XmlNode
        Try
            xdDocument = New XmlDocument()
            xdDocument.LoadXml(xNodePrestamos.OuterXml)
            ' The absolute path matches only when the passed node is itself a PRESTAMOS element,
            ' since its outer XML becomes the new document's root.
            For Each xNodoTemporal In xdDocument.SelectNodes("/PRESTAMOS/Prstms")
                If Not xNodoTemporal.Attributes("KAsociada") Is Nothing Then
                    If xNodoTemporal.Attributes("KAsociada").InnerText.ToUpper().Trim = "CEXP" Or xNodoTemporal.Attributes("KAsociada").InnerText.ToUpper().Trim = "USC" Then
                        Return "CEXP"
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return sKAsociada

    End Function

End Class
