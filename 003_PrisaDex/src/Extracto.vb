' Reshapes an amortization XML document (root EXTRACTO) into a RESPUESTA document. The result has
' one Cuota element per input Cuota, each holding Trx elements built from that Cuota's
' Diario/PrstmsEnc headers, and ends with a Columnas list of titles. crearXMLExtracto drives the
' work: it builds a charge table from PRESTAMOSCARGOS, uses escribeTrx and aplicaTRX to decide
' which headers are written, and fills each Trx's Aplicacion, Saldos and Moras through the cargar*
' helpers. Running balances live in crearXMLExtracto's locals and in instance fields, so headers
' must be handled in document order. culture() must run first so that numbers parse and print with
' "." decimals.
#Region "Librerias"
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Linq
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.Net.Mime.MediaTypeNames
#End Region
''' <summary>
''' Instances carry state between calls: dSPTE hands the pending balance from crearXMLExtracto to
''' cargarFijosSaldosDespues, and sIdTRX/dSaldo hold escribeTrx's record of the last 5001 header.
''' crearXMLExtracto does not reset the 5001 record, so it carries over when an instance is reused.
''' </summary>
Public Class Extracto

    ''' <summary>
    ''' Pending balance of the current header, assigned in crearXMLExtracto just before
    ''' cargarFijosSaldosDespues writes it as SPTE, so that order must be kept.
    ''' </summary>
    Dim dSPTE As Double = 0.00
    ''' <summary>
    ''' IdDiario of the last remembered 5001 header with a nonzero SALDO; empty when nothing is
    ''' remembered.
    ''' </summary>
    Dim sIdTRX As String = ""
    ''' <summary>
    ''' SALDO of that 5001 header; -1 marks no record, and escribeTrx restores both fields to these
    ''' defaults after a match.
    ''' </summary>
    Dim dSaldo As Double = -1.00
    Dim dSaldoFavor As Double = 0.00
#Region "Funciones Auxiliares"
    ''' <summary>
    ''' Sets the calling thread to en-US with "." decimals and "," grouping, for everything that
    ''' later runs on that thread. CDbl and the implicit conversions below then parse attribute text
    ''' such as "1234.50", and doubles written into attributes or concatenated into XML come out
    ''' with ".".
    ''' </summary>
    Public Sub culture()
        ' ------Configuración de Cultura-------
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        ' The class copies date attributes as plain strings, so this pattern only affects other
        ' date-to-text conversions on the thread.
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
        ' ------------------------------
    End Sub
#End Region
    ''' <summary>
    ''' Builds the whole response. For each input Cuota it writes the Cuota's attributes and one Trx
    ''' per header that passes the filters. Unless Estado is 2, it then adds a usura Trx and a
    ''' mostly zero Trx. The column titles go last. Requires /EXTRACTO/PRESTAMO/ENCABEZADO/Valor and
    ''' a numeric Capital on every Cuota.
    ''' </summary>
    Public Function crearXMLExtracto(xAmortizacion As XmlDocument) As XmlDocument
        ' Must run before any CDbl or implicit number conversion here or in the helpers.
        culture()
        '---------------------------Declaración de variables-------------------------------------
        Dim xRespuestaA As New XmlDocument
        Dim xNodeCuotaRespuesta, xNodeEncabezadoDiario, xNodeTrxRespuesta, xNodeAplicados, xNodeSaldos, xNodeMoras As XmlNode
        Dim xAuxAplicados As XmlAttribute
        ' One dictionary for the whole call, so SCA balances accumulate through operacionSaldos
        ' across every header of every Cuota.
        Dim hDatosSaldos As Dictionary(Of String, Double)
        Dim dSaldoCapitalU As Double
        Dim nMaxCargos As Integer

        ' Propiedades de la amortización.
        Dim sNombreAtributo As String ' Strings
        Dim sNombreCuota As String
        Dim sNombreSaldo As String
        Dim sNombreMora As String

        '------------------------------------------------------------------------------------------
        Dim xNodeEncabezado As XmlNode
        '!!IMPORTANTE ----- PARA CADENAS SUFIJO O PREFIJO
        Dim sPrexSCA As String = "SCA"
        Dim sPostPagado As String = "PAGADO"
        Dim sPreITotal As String = "I" ' <Int> = I + 'Sigla' + TOTAL    
        Dim sTotalITotal As String = "TOTAL"

        Dim xNodeNombres As New XmlDocument
        ' dCapitalA starts at Valor and drops by each Cuota's scheduled Capital; it is written as
        ' the Cuota's nvoSdo.
        Dim dCapitalA As Double = CDbl(xAmortizacion.SelectSingleNode("/EXTRACTO/PRESTAMO/ENCABEZADO/Valor").InnerText)
        ' dCapitalPagado also starts at Valor but drops only by capital recorded in headers
        ' (KPAGADO debit or SaldoCapital credit); it is written as NvoSaldo on each Trx.
        Dim dCapitalPagado As Double = CDbl(xAmortizacion.SelectSingleNode("/EXTRACTO/PRESTAMO/ENCABEZADO/Valor").InnerText)

        '-----------------------Inicialización de variables--------------------------------------
        sNombreAtributo = ""
        nMaxCargos = 0
        hDatosSaldos = New Dictionary(Of String, Double)
        ' -1 means that no SaldoCapital credit has replaced the KPAGADO amount for the current
        ' header.
        dSaldoCapitalU = -1

        xNodeNombres = inicializarSigla(xAmortizacion)

        nMaxCargos = getNoMax(xNodeNombres)

        '----------------------------------
        xRespuestaA.LoadXml("<RESPUESTA/>")

        'CONDICIONES PARA GENERAR LAS CUOTAS
        For Each xNodeCuota As XmlNode In xAmortizacion.SelectNodes("/EXTRACTO/PRESTAMO/AmortizacionAlDia/Cuota")
            ' Subtracting before cargarAtributosCuota makes nvoSdo the balance after this Cuota's
            ' capital: with Valor 1000 and Capital 100 then 150, the Cuotas get nvoSdo 900 and
            ' 750.
            dCapitalA -= xNodeCuota.Attributes("Capital").Value

            ' The Cuota element stays detached and is imported into RESPUESTA only after all its
            ' Trx children are added.
            xNodeCuotaRespuesta = xRespuestaA.CreateNode(XmlNodeType.Element, "Cuota", "")

            cargarAtributosCuota(xNodeCuota, xNodeCuotaRespuesta, xAmortizacion, xRespuestaA, dCapitalA)

            For Each xNodeEncabezadoDiario In xNodeCuota.SelectNodes("Diario")

                dSPTE = 0.0

                'SE ITERA POR CADA UNO DE LOS ENCABEZADOS
                For Each xNodeEncabezado In xNodeEncabezadoDiario.SelectNodes("PrstmsEnc")

                    ' And does not short-circuit, so all three tests run for every header and
                    ' escribeTrx updates its 5001 record even for CREACION headers. A header is
                    ' written only if it is not CREACION, is not the 5002 twin of a remembered
                    ' 5001, and is not a lone FechaInicial detail.
                    If (xNodeEncabezado.Attributes("REFERENCIA").Value <> "CREACION") And escribeTrx(xNodeEncabezado) And aplicaTRX(xNodeEncabezado) Then


                        ' A BUsura detail adds an extra Trx ahead of this header's own Trx.
                        ' getNodoUsura reads InteresInicial from the input Cuota node passed here.
                        If xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='BUsura']") IsNot Nothing Then
                            Dim xBusura As XmlDocument = getNodoUsura(xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='BUsura']"), xNodeCuota)
                            xNodeCuotaRespuesta.AppendChild(xRespuestaA.ImportNode(xBusura.DocumentElement, True))
                        End If

                        ' Reset for each header, so a SaldoCapital credit from an earlier header
                        ' never replaces this header's KPAGADO amount.
                        dSaldoCapitalU = -1
                        ' A KPAGADO debit lowers the recorded capital: 1000 with a debit of 200
                        ' leaves dCapitalPagado at 800.
                        If xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='KPAGADO']/@Debito") IsNot Nothing Then
                            dCapitalPagado = dCapitalPagado - xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='KPAGADO']/@Debito").Value
                        End If
                        ' A SaldoCapital credit counts only when there is no KPAGADO debit. It
                        ' lowers dCapitalPagado and resets dCapitalA to it, so later Cuotas'
                        ' nvoSdo start from the recorded figure. It is also kept in dSaldoCapitalU
                        ' to become the applied Capital.
                        If xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='KPAGADO']/@Debito") Is Nothing And Not xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='SaldoCapital']/@Credito") Is Nothing Then
                            dCapitalPagado = dCapitalPagado - xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='SaldoCapital']/@Credito").Value
                            dCapitalA = dCapitalPagado
                            dSaldoCapitalU = xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='SaldoCapital']/@Credito").Value
                        End If


                        ' ---------ARMADO NODOS----------
                        ' Nodo TRX respuesta
                        xNodeTrxRespuesta = xRespuestaA.CreateNode(XmlNodeType.Element, "Trx", "")
                        ' FechaEfectiva and REFERENCIA come from the enclosing Diario, not from
                        ' the header.
                        cargarFijostrx(xNodeTrxRespuesta, xRespuestaA, xNodeEncabezadoDiario)

                        'Nodo Aplicados
                        xNodeAplicados = xRespuestaA.CreateNode(XmlNodeType.Element, "Aplicacion", "")

                        'Nodo Saldos
                        xNodeSaldos = xRespuestaA.CreateNode(XmlNodeType.Element, "Saldos", "")

                        'Nodos moras:
                        xNodeMoras = xRespuestaA.CreateNode(XmlNodeType.Element, "Moras", "")

                        ' These fixed attributes go in before the charge loop, so DiasCuota and
                        ' Sdo_Favor lead Moras and Saldos; Total, BUsura, SPTE and NvoSaldo are
                        ' appended after the loop.
                        cargarMora(xNodeMoras, xRespuestaA, xNodeEncabezado)
                        cargarFijosSaldos(xNodeEncabezado, xNodeSaldos, xRespuestaA)

                        'HACER TABLA DE NOMBRES CON NODOS O TABLAS
                        For nCol As Integer = nMaxCargos To 1 Step -1

                            If xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLA") IsNot Nothing Then
                                ' Detalle account names for this charge: SIGLA+PAGADO for the
                                ' applied debit, SCA+SIGLA for the balance and I+SIGLATO+TOTAL for
                                ' mora interest. K has SIGLATO M, so its mora account is IMTOTAL.
                                sNombreCuota = xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLA").Value & sPostPagado
                                sNombreSaldo = sPrexSCA & xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLA").Value
                                sNombreMora = sPreITotal & xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLATO").Value & sTotalITotal
                            Else
                                Continue For
                            End If

                            ' Known SIGLAs map to readable attribute names; any other charge keeps
                            ' its account name, so SIGLA X yields XPAGADO.
                            If (sNombreCuota = "KPAGADO") Then
                                sNombreAtributo = "Capital"
                            ElseIf (sNombreCuota = "IPAGADO") Then
                                sNombreAtributo = "Interes"
                            ElseIf (sNombreCuota = "APAGADO") Then
                                sNombreAtributo = "Aportes"
                            ElseIf (sNombreCuota = "SPAGADO") Then
                                sNombreAtributo = "Seguro"
                            ElseIf sNombreCuota = "AVPAGADO" Then
                                sNombreAtributo = "Aval"
                            Else
                                sNombreAtributo = sNombreCuota
                            End If


                            ' For K, the applied Capital is the SaldoCapital credit taken above if
                            ' there is one, otherwise the KPAGADO debit, or 0 when neither exists.
                            If sNombreCuota = "KPAGADO" Then
                                If dSaldoCapitalU = -1 Then
                                    xAuxAplicados = xRespuestaA.CreateAttribute(sNombreAtributo)
                                    If (Not xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreCuota & "']/@Debito") Is Nothing) Then
                                        xAuxAplicados.Value = xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreCuota & "']/@Debito").InnerText
                                    Else
                                        xAuxAplicados.Value = 0
                                    End If
                                    xNodeAplicados.Attributes.Append(xAuxAplicados)
                                Else
                                    xAuxAplicados = xRespuestaA.CreateAttribute(sNombreAtributo)
                                    xAuxAplicados.Value = dSaldoCapitalU
                                    xNodeAplicados.Attributes.Append(xAuxAplicados)
                                End If
                            Else
                                ' Other charges copy their PAGADO debit text unchanged, or 0 when
                                ' the header has no such debit.
                                xAuxAplicados = xRespuestaA.CreateAttribute(sNombreAtributo)
                                If (Not xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreCuota & "']/@Debito") Is Nothing) Then
                                    xAuxAplicados.Value = xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreCuota & "']/@Debito").InnerText
                                Else
                                    xAuxAplicados.Value = 0
                                End If
                                xNodeAplicados.Attributes.Append(xAuxAplicados)
                            End If



                            ' The balance comes from hDatosSaldos rather than straight from the
                            ' detail, so it reflects earlier headers. A header without that SCA
                            ' debit writes 0 and leaves the tracked value alone.
                            xAuxAplicados = xRespuestaA.CreateAttribute(sNombreSaldo)
                            'OBTENER SALDOS Y LOS ALMACENA
                            If (Not xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreSaldo & "']/@Debito") Is Nothing) Then
                                ' operacionSaldos reads both Debito and Credito, so a Detalle
                                ' matched here must carry Credito as well.
                                operacionSaldos(xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreSaldo & "']"), hDatosSaldos)
                                xAuxAplicados.Value = hDatosSaldos(sNombreSaldo)
                            Else
                                xAuxAplicados.Value = 0
                            End If
                            xNodeSaldos.Attributes.Append(xAuxAplicados)

                            ' II and IA mora accounts are never written. IM, IS and IAV get
                            ' readable names, and any other, such as IXTOTAL, keeps its account
                            ' name.
                            If (sNombreMora <> "IITOTAL") And (sNombreMora <> "IATOTAL") Then
                                If sNombreMora = "IMTOTAL" Then
                                    sNombreAtributo = "Int_Cte_P"

                                ElseIf sNombreMora = "ISTOTAL" Then
                                    sNombreAtributo = "Int_Seg"

                                ElseIf sNombreMora = "IAVTOTAL" Then
                                    sNombreAtributo = "Int_Aval"


                                Else
                                    sNombreAtributo = sNombreMora
                                End If
                                xAuxAplicados = xRespuestaA.CreateAttribute(sNombreAtributo)
                                If (Not xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreMora & "']/@Debito") Is Nothing) Then
                                    xAuxAplicados.Value = xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='" & sNombreMora & "']/@Debito").InnerText
                                Else
                                    xAuxAplicados.Value = 0
                                End If
                                xNodeMoras.Attributes.Append(xAuxAplicados)
                            End If

                        Next

                        'Agrega saldo pendiente
                        If (Not xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='SCActual']/@Valor") Is Nothing) Then
                            ' SPTE is SCActual, plus the first BUsura Valor when any header of
                            ' this Cuota has a BUsura detail: SCActual 120.50 with BUsura 4.50
                            ' gives 125. It is 0 without SCActual. The BUsura lookup scans the
                            ' whole Cuota, not only this header.
                            If (Not xNodeCuota.SelectSingleNode("Diario/PrstmsEnc/Detalle[@NombreCuenta='BUsura']") Is Nothing) Then
                                dSPTE = CDbl(xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='SCActual']/@Valor").Value) + CDbl(xNodeCuota.SelectSingleNode("Diario/PrstmsEnc/Detalle[@NombreCuenta='BUsura']/@Valor").Value)
                            Else
                                dSPTE = xNodeEncabezado.SelectSingleNode("Detalle[@NombreCuenta='SCActual']/@Valor").Value
                            End If
                        Else
                            dSPTE = 0
                        End If


                        ' Must follow the SPTE assignment above, since this reads dSPTE from the
                        ' field.
                        cargarFijosSaldosDespues(xNodeSaldos, xRespuestaA, dCapitalPagado)
                        cargarFijosAplicados(xNodeEncabezado, xNodeAplicados, xRespuestaA)
                        ' Children go in the order Aplicacion, Saldos, Moras. ImportNode adds
                        ' copies, so later changes to the detached nodes would not reach the
                        ' output.
                        xNodeTrxRespuesta.AppendChild(xRespuestaA.ImportNode(xNodeAplicados, True))
                        xNodeTrxRespuesta.AppendChild(xRespuestaA.ImportNode(xNodeSaldos, True))
                        xNodeTrxRespuesta.AppendChild(xRespuestaA.ImportNode(xNodeMoras, True))
                        xNodeCuotaRespuesta.AppendChild(xRespuestaA.ImportNode(xNodeTrxRespuesta, True))
                    End If
                Next

            Next

            'DE ACA PARA ABAJO INCLUIR EN <CUOTAS NO VENCIDAS>
            If xNodeCuotaRespuesta.Attributes("Estado").Value <> 2 Then
                'PARA TOMAR EL VALOR USURA
                '-------------------------------------- Solo crea trx si hubo usura
                If xNodeCuota.Attributes("BUsura") IsNot Nothing AndAlso CDbl(xNodeCuota.Attributes("BUsura").Value) <> 0.0 Then
                    Dim xUsuraCuota As XmlDocument = getNodoUsuraCuotaVencida(xNodeCuota)
                    xNodeCuotaRespuesta.AppendChild(xRespuestaA.ImportNode(xUsuraCuota.DocumentElement, True))
                End If

                Dim xTRXCuo As New XmlDocument
                ' Adds a Trx with a blank date and reference and zero amounts, except DiasCuota
                ' and the mora figures taken from the Cuota's own attributes.
                xTRXCuo = armarNodoTRXVencidas(xNodeCuota, xAmortizacion, xRespuestaA)
                xNodeCuotaRespuesta.AppendChild(xRespuestaA.ImportNode(xTRXCuo.DocumentElement, True))

            End If
            ' Cuotas are appended in input order, each only once complete; the Columnas element
            ' follows after the last one.
            xRespuestaA.DocumentElement.AppendChild(xRespuestaA.ImportNode(xNodeCuotaRespuesta, True))
            'FIN ITERACIÓN CUOTAS
        Next

        'SE AGREGAN ENCABEZADOS 
        xRespuestaA.DocumentElement.AppendChild(xRespuestaA.ImportNode(descripciones(xAmortizacion).DocumentElement, True))


        Return xRespuestaA

    End Function
    Public Function inicializarSigla(xAmortizacion As XmlDocument) As XmlDocument

        Try
            Dim xRespuestaA As New XmlDocument
            Dim xCadena As String = "<RESPUESTA>"
            Dim nContNombres As Integer = 1


            ' ------> ITERA SOBRE LAS CUOTAS PARA PONER LOS NOMBRES DE LAS CUOTAS
            For Each xNodeCargo As XmlNode In xAmortizacion.SelectNodes("/EXTRACTO/PRESTAMO/PRESTAMOSCARGOS/CARGO[@TIPOCARGO='CUOTA']")
                xCadena &= "<CARGO ORDEN='" & xNodeCargo.Attributes("ORDEN").Value & "' SIGLA='" & xNodeCargo.Attributes("SIGLA").Value & "' SIGLATO='" & xNodeCargo.Attributes("SIGLA").Value & "' />"
                nContNombres = nContNombres + 1 ' Auxiliar de contador
            Next

            '---------------------- MANUALMENTE PARA AGREGAR SIGLAS K e I

            xCadena &= "<CARGO ORDEN='" & nContNombres & "' SIGLA='I' SIGLATO='I' />"
            ' K carries SIGLATO M, so its mora account becomes IMTOTAL while its paid and balance
            ' accounts stay KPAGADO and SCAK.
            xCadena &= "<CARGO ORDEN='" & nContNombres + 1 & "' SIGLA='K' SIGLATO='M' />"
            xCadena &= "</RESPUESTA>"

            xRespuestaA.LoadXml(xCadena)
            Return xRespuestaA

        Catch ex As Exception
            Dim xError As New XmlDocument
            xError.LoadXml("<RESPUESTA/>")
            Return xError

        End Try


    End Function
    ''' <summary>
    ''' Copies the input Cuota's attributes onto the response Cuota in a fixed order: Estado, Cuota
    ''' (from NoCuota), Fc_Vcmto, Capital, InteresInicial, matching charges, ValorCuota (from
    ''' CuotaTotal), then nvoSdo. Estado, NoCuota, FechaVencimiento, Capital, Interes and CuotaTotal
    ''' must all exist on the input.
    ''' </summary>
    Public Sub cargarAtributosCuota(xnodeCuota As XmlNode, ByRef xNodeCuotaRespuesta As XmlNode, xAmortizacion As XmlDocument, xRespuestaA As XmlDocument, dNuevoSaldo As Double)

        Dim xNodeNombres As XmlDocument
        Dim xDatosCuota As XmlDocument
        Dim sExpresión As String = "" ' String
        Dim nMaxCargos As Integer = 0 ' Entero
        Dim xAuxCuota As XmlAttribute

        xNodeNombres = New XmlDocument
        xDatosCuota = New XmlDocument

        xAuxCuota = xRespuestaA.CreateAttribute("Estado")
        xAuxCuota.Value = xnodeCuota.Attributes("Estado").Value
        xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)


        xAuxCuota = xRespuestaA.CreateAttribute("Cuota")
        xAuxCuota.Value = xnodeCuota.Attributes("NoCuota").Value
        xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)

        xAuxCuota = xRespuestaA.CreateAttribute("Fc_Vcmto")
        xAuxCuota.Value = xnodeCuota.Attributes("FechaVencimiento").Value
        xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)

        xAuxCuota = xRespuestaA.CreateAttribute("Capital")
        xAuxCuota.Value = xnodeCuota.Attributes("Capital").Value
        xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)

        xAuxCuota = xRespuestaA.CreateAttribute("InteresInicial")
        xAuxCuota.Value = xnodeCuota.Attributes("Interes").Value
        xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)

        xNodeNombres = inicializarNombresPC(xAmortizacion)
        ' ToUpper turns entities such as &lt; into &LT;, which XML does not define. Those are
        ' stripped before loading, so the characters they stood for are dropped. The element
        ' becomes CUOTA, and charge NOMBRE values must be uppercase to match.
        xDatosCuota.LoadXml(xnodeCuota.OuterXml.ToUpper.Replace("&LT;", "").Replace("&GT;", "").Replace("&QUOT;", ""))


        nMaxCargos = getNoMax(xNodeNombres)

        'HACER TABLA DE NOMBRES CON NODOS O TABLAS
        For nCol As Integer = nMaxCargos To 1 Step -1

            ' Charges are visited from the highest ORDEN down. A charge whose NOMBRE is not an
            ' attribute of the uppercased Cuota is left out, so Cuota elements can differ in
            ' attribute count. Values come from the uppercased copy, so text values appear in
            ' upper case.
            If xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@NOMBRE") IsNot Nothing Then
                sExpresión = "/CUOTA/@" & xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@NOMBRE").Value
                If xDatosCuota.SelectSingleNode(sExpresión) IsNot Nothing Then
                    ' The attribute takes the charge's NOMBRE as its name.
                    xAuxCuota = xRespuestaA.CreateAttribute(xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@NOMBRE").Value)
                    xAuxCuota.Value = xDatosCuota.SelectSingleNode(sExpresión).Value
                    xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)
                End If
            End If
        Next

        xAuxCuota = xRespuestaA.CreateAttribute("ValorCuota")
        xAuxCuota.Value = xnodeCuota.Attributes("CuotaTotal").Value
        xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)


        xAuxCuota = xRespuestaA.CreateAttribute("nvoSdo")
        ' The double becomes text by implicit conversion with the thread culture, e.g. 812.5.
        xAuxCuota.Value = dNuevoSaldo
        xNodeCuotaRespuesta.Attributes.Append(xAuxCuota)


    End Sub
    ''' <summary>
    ''' Writes Sdo_Favor, the first Saldos attribute. For GIRO headers it is the SaldoAFavor credit
    ''' negated, so 200 becomes -200; for any other REFERENCIA it is the header's SALDO text, or 0
    ''' when missing.
    ''' </summary>
    Public Sub cargarFijosSaldos(xNodePrstmsEnc As XmlNode, ByRef xNodeSaldos As XmlNode, xRespuestaA As XmlDocument) ' Actualizar para saldos = saldos

        Dim xAuxSaldos = xRespuestaA.CreateAttribute("Sdo_Favor")

        If xNodePrstmsEnc.Attributes("REFERENCIA").Value = "GIRO" Then
            If xNodePrstmsEnc.SelectSingleNode("Detalle[@NombreCuenta='SaldoAFavor']/@Credito") IsNot Nothing Then
                xAuxSaldos.Value = CDbl(xNodePrstmsEnc.SelectSingleNode("Detalle[@NombreCuenta='SaldoAFavor']/@Credito").InnerText) * -1.00
            Else
                xAuxSaldos.Value = 0
            End If

        Else
            If (xNodePrstmsEnc.Attributes("SALDO") IsNot Nothing) Then
                xAuxSaldos.Value = xNodePrstmsEnc.Attributes("SALDO").Value
            Else
                xAuxSaldos.Value = 0
            End If
        End If

        xNodeSaldos.Attributes.Append(xAuxSaldos)


    End Sub
    ''' <summary>
    ''' Appends Total, taken from the header's VALOR or 0, and BUsura, always 0 here; a BUsura
    ''' amount appears in the separate Trx built by getNodoUsura.
    ''' </summary>
    Public Sub cargarFijosAplicados(xNodePrstmsEnc As XmlNode, ByRef xNodeAplicados As XmlNode, xRespuestaA As XmlDocument)

        Dim xAuxAplicados As XmlAttribute
        xAuxAplicados = xRespuestaA.CreateAttribute("Total")
        If xNodePrstmsEnc.SelectSingleNode("@VALOR") IsNot Nothing Then
            xAuxAplicados.Value = xNodePrstmsEnc.SelectSingleNode("@VALOR").InnerText
        Else
            xAuxAplicados.Value = 0
        End If

        xNodeAplicados.Attributes.Append(xAuxAplicados)

        xAuxAplicados = xRespuestaA.CreateAttribute("BUsura")
        xAuxAplicados.Value = 0
        xNodeAplicados.Attributes.Append(xAuxAplicados)

    End Sub
    ''' <summary>
    ''' Appends SPTE from the dSPTE field and NvoSaldo from dSaldo, which crearXMLExtracto passes as
    ''' dCapitalPagado; dSPTE must already be set for the current header.
    ''' </summary>
    Public Sub cargarFijosSaldosDespues(ByRef xNodeSaldos As XmlNode, xRespuestaA As XmlDocument, dSaldo As Double)

        Dim xAuxSaldos As XmlAttribute
        xAuxSaldos = xRespuestaA.CreateAttribute("SPTE")
        xAuxSaldos.Value = dSPTE
        xNodeSaldos.Attributes.Append(xAuxSaldos)
        xAuxSaldos = xRespuestaA.CreateAttribute("NvoSaldo")
        xAuxSaldos.Value = dSaldo
        xNodeSaldos.Attributes.Append(xAuxSaldos)

    End Sub
    Public Sub cargarFijostrx(ByRef xNodeTrxRespuesta As XmlNode, xRespuestaA As XmlDocument, xNodeDiario As XmlNode)


        Dim xAuxTrx As XmlAttribute
        xAuxTrx = xRespuestaA.CreateAttribute("FechaEfectiva")
        xAuxTrx.Value = xNodeDiario.Attributes("FechaEfectiva").Value
        xNodeTrxRespuesta.Attributes.Append(xAuxTrx)

        xAuxTrx = xRespuestaA.CreateAttribute("REFERENCIA") ' Posible CREACION, DESEMBOLSO, NORMAL.
        ' REFERENCIA is the Diario's Dato2, with TERCEROS rewritten to NOMINA and any other value
        ' copied unchanged; Dato2 and FechaEfectiva must exist on the Diario.
        If xNodeDiario.Attributes("Dato2").Value = "TERCEROS" Then
            xAuxTrx.Value = "NOMINA"
        Else
            xAuxTrx.Value = xNodeDiario.Attributes("Dato2").Value '"TERCERO", "TESORERIA".
        End If
        xNodeTrxRespuesta.Attributes.Append(xAuxTrx)


    End Sub
    ''' <summary>
    ''' DiasCuota is the DIASMORA detail's Valor converted with CInt, which rounds halves to even
    ''' (12.5 gives 12), or 0 when no DIASMORA detail exists.
    ''' </summary>
    Public Sub cargarMora(ByRef xNodeMoras As XmlNode, xRespuestaA As XmlDocument, xNodePrstmsEnc As XmlNode)

        Dim xAuxMora = xRespuestaA.CreateAttribute("DiasCuota")
        If xNodePrstmsEnc.SelectSingleNode("Detalle[@NombreCuenta='DIASMORA']") IsNot Nothing Then
            xAuxMora.Value = CInt(xNodePrstmsEnc.SelectSingleNode("Detalle[@NombreCuenta='DIASMORA']").Attributes("Valor").Value)
        Else
            xAuxMora.Value = 0
        End If
        xNodeMoras.Attributes.Append(xAuxMora)

    End Sub
    ''' <summary>
    ''' Builds the charge table used for attribute names and titles, escaping each value so quotes
    ''' and angle brackets do not break the markup. Any exception returns an empty RESPUESTA.
    ''' </summary>
    Public Function inicializarNombresPC(xAmortizacion As XmlDocument) As XmlDocument

        Try
            Dim xRespuestaA As New XmlDocument
            Dim sCadena As String = "<RESPUESTA>"

            ' ------> ITERA SOBRE LAS CUOTAS PARA PONER LOS NOMBRES DE LAS CUOTAS
            For Each xNodeCargo As XmlNode In xAmortizacion.SelectNodes("/EXTRACTO/PRESTAMO/PRESTAMOSCARGOS/CARGO[@TIPOCARGO='CUOTA']")
                sCadena &= "<CARGO NOMBRE='" & System.Security.SecurityElement.Escape(xNodeCargo.Attributes("NOMBRE").Value) & "' ORDEN='" & System.Security.SecurityElement.Escape(xNodeCargo.Attributes("ORDEN").Value) & "' DESCRIPCION='" & System.Security.SecurityElement.Escape(xNodeCargo.Attributes("DESCRIPCION").Value) & "' "
                ' Without REGLA the row gets NOAPLICA, so every row has REGLA; descripciones
                ' relies on this when it reads REGLA with no null check.
                If xNodeCargo.Attributes("REGLA") IsNot Nothing Then
                    sCadena &= " REGLA='" & System.Security.SecurityElement.Escape(xNodeCargo.Attributes("REGLA").Value) & "'"
                Else
                    sCadena &= " REGLA='NOAPLICA'"
                End If

                sCadena &= " />"
            Next


            sCadena &= "</RESPUESTA>"
            xRespuestaA.LoadXml(sCadena)
            Return xRespuestaA


        Catch ex As Exception
            Dim xError As New XmlDocument
            xError.LoadXml("<RESPUESTA/>")
            Return xError
        End Try
    End Function
    ''' <summary>
    ''' Builds Columnas from fixed titles around three descending-ORDEN passes over the charges:
    ''' plain descriptions, descriptions prefixed "Sdo", and, for MORA-rule charges only,
    ''' descriptions prefixed "Interes". With an empty charge table only the fixed titles remain.
    ''' </summary>
    Public Function descripciones(xAmortizacion As XmlDocument) As XmlDocument
        Dim xAuxRespuesta As New XmlDocument
        Dim sCadena As String
        Dim xNodeDatosEncabezado As XmlDocument
        Dim nMaxCargos As Integer

        xNodeDatosEncabezado = New XmlDocument


        nMaxCargos = 0
        xNodeDatosEncabezado = inicializarNombresPC(xAmortizacion)
        sCadena = "<Columnas>"

        sCadena &= "<Titulo>Cuota</Titulo>"
        sCadena &= "<Titulo>Fc Vcmto</Titulo>"
        sCadena &= "<Titulo>Fc Pago</Titulo>"
        sCadena &= "<Titulo>Capital</Titulo>"
        sCadena &= "<Titulo>Interés</Titulo>"

        nMaxCargos = getNoMax(xNodeDatosEncabezado)

        'CARGOS QUE CORRESPONDEN A DESCRIPCIONES DE CUOTA
        For nCol As Integer = nMaxCargos To 1 Step -1
            If xNodeDatosEncabezado.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@DESCRIPCION") IsNot Nothing Then
                ' DESCRIPCION is escaped before insertion, since this method has no Try.
                sCadena &= "<Titulo>" & System.Security.SecurityElement.Escape(xNodeDatosEncabezado.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@DESCRIPCION").Value) & "</Titulo>"
            End If
        Next

        sCadena &= "<Titulo>Total</Titulo>"
        sCadena &= "<Titulo>BUsura</Titulo>"
        sCadena &= "<Titulo>Sdo Favor</Titulo>"
        sCadena &= "<Titulo>Sdo K</Titulo>"
        sCadena &= "<Titulo>Sdo Int</Titulo>"

        'CARGOS QUE CORRESPONDEN A SALDOS

        For nCol As Integer = nMaxCargos To 1 Step -1
            If xNodeDatosEncabezado.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@DESCRIPCION") IsNot Nothing Then
                sCadena &= "<Titulo>Sdo " & System.Security.SecurityElement.Escape(xNodeDatosEncabezado.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@DESCRIPCION").Value) & "</Titulo>"
            End If
        Next

        sCadena &= "<Titulo>Sdo Pte</Titulo>"
        sCadena &= "<Titulo>Nvo Sdo</Titulo>"
        sCadena &= "<Titulo>Tipo Pago</Titulo>"
        sCadena &= "<Titulo>Días Cuota</Titulo>"
        sCadena &= "<Titulo>Int Cte P</Titulo>"

        'CARGOS MORA
        For nCol As Integer = nMaxCargos To 1 Step -1
            If xNodeDatosEncabezado.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@DESCRIPCION") IsNot Nothing Then
                ' REGLA is trimmed and uppercased before the test, so " mora " also qualifies.
                If xNodeDatosEncabezado.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@REGLA").Value.ToUpper.Trim = "MORA" Then
                    sCadena &= "<Titulo>Interes " & System.Security.SecurityElement.Escape(xNodeDatosEncabezado.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@DESCRIPCION").Value) & "</Titulo>"
                End If
            End If
        Next

        sCadena &= "</Columnas>"

        xAuxRespuesta.LoadXml(sCadena)

        Return xAuxRespuesta


    End Function
    ''' <summary>
    ''' Returns the largest ORDEN in the table, or 0 when it is empty. ORDEN is compared as a Double
    ''' and stored in an Integer, so whole numbers are expected. With ORDEN 1, 2 and 5 it returns 5;
    ''' the callers' loops visit 5 down to 1 and skip 3 and 4.
    ''' </summary>
    Public Function getNoMax(xNombres As XmlDocument) As Integer

        Dim noMaxCargos As Integer = 0 ' Entero
        'Mira cual es el máximo nÚmero de cargos del préstamo
        For Each xNodoNombre As XmlNode In xNombres.SelectNodes("/RESPUESTA/CARGO")
            If CDbl(xNodoNombre.Attributes("ORDEN").Value) > noMaxCargos Then
                noMaxCargos = xNodoNombre.Attributes("ORDEN").Value
            End If
        Next

        Return noMaxCargos
    End Function
    ''' <summary>
    ''' Keeps a running balance for each SCA account name. The first sighting stores the Debito.
    ''' Later sightings subtract the Credito while the balance is positive and restart from the
    ''' Debito once it is 0 or below. Debito 50 stores 50; then Credito 20 gives 30, Credito 30
    ''' gives 0, and the next sighting stores its Debito again.
    ''' </summary>
    Public Sub operacionSaldos(xNodeSaldo As XmlNode, ByRef hDatosSaldos As Dictionary(Of String, Double))
        Dim strNombre As String = ""
        Dim dDebito As Double = 0.00
        Dim dCredito As Double = 0.00

        strNombre = xNodeSaldo.Attributes("NombreCuenta").Value
        dDebito = xNodeSaldo.Attributes("Debito").Value
        dCredito = xNodeSaldo.Attributes("Credito").Value

        If hDatosSaldos.ContainsKey(strNombre) Then
            If hDatosSaldos(strNombre) > 0 Then
                hDatosSaldos(strNombre) = hDatosSaldos(strNombre) - dCredito
            Else
                hDatosSaldos(strNombre) = dDebito
            End If
        Else
            hDatosSaldos.Add(strNombre, dDebito)
        End If

    End Sub
    ''' <summary>
    ''' Returns a standalone Trx with fixed attribute names, a blank REFERENCIA and FechaEfectiva,
    ''' and zero amounts except Interes and BUsura. Interes is InteresInicial minus the detail's
    ''' Valor, and BUsura copies Valor: 80 and 15 give Interes 65 and BUsura 15. The difference is
    ''' written with the thread culture.
    ''' </summary>
    Public Function getNodoUsura(xNodo As XmlNode, xNodeCuota As XmlNode) As XmlDocument
        Dim xBusuraB As New XmlDocument
        Dim sCadB As String
        Dim dInteresNew As Double

        dInteresNew = CDbl(xNodeCuota.Attributes("InteresInicial").Value)


        sCadB = "<Trx REFERENCIA='' FechaEfectiva=''><Aplicacion Capital='0.00' Interes='" & dInteresNew - CDbl(xNodo.Attributes("Valor").Value) & "' Aval='0' Seguro='0' Aportes='0' Total='0' BUsura='" & xNodo.Attributes("Valor").Value & "' /><Saldos Sdo_Favor='0' SCAK='0' SCAI='0' SCAAV='0' SCAS='0' SCAA='0' SPTE='0' NvoSaldo='0' /><Moras DiasCuota='0' DiasPago='0' Int_Cte_P='0' Int_Aval='0' Int_Seg='0' /></Trx> "
        xBusuraB.LoadXml(sCadB)
        Return xBusuraB
    End Function
    ''' <summary>
    ''' Pairs a 5001 header with a later 5002 so the 5002 is left out. A 5001 with a nonzero SALDO
    ''' records its IdDiario and SALDO. A nonzero 5002 matching both returns False and clears the
    ''' record: 5001 IdDiario 77 SALDO 300, then 5002 IdDiario 77 SALDO 300, gives False. A 5002
    ''' with SALDO 250 returns True and keeps the record. Every other header returns True.
    ''' </summary>
    Public Function escribeTrx(xNodeEncabezado As XmlNode) As Boolean
        Dim blResultado As Boolean = True
        If xNodeEncabezado.Attributes("IdTrx").Value = "5001" Then
            ' A zero SALDO leaves any earlier record in place.
            If CDbl(xNodeEncabezado.Attributes("SALDO").Value) <> 0.0 Then
                Me.sIdTRX = xNodeEncabezado.Attributes("IdDiario").Value
                Me.dSaldo = CDbl(xNodeEncabezado.Attributes("SALDO").Value)
            End If
        ElseIf xNodeEncabezado.Attributes("IdTrx").Value = "5002" And CDbl(xNodeEncabezado.Attributes("SALDO").Value) <> 0.0 Then
            If xNodeEncabezado.Attributes("IdDiario").Value = sIdTRX And dSaldo = CDec(xNodeEncabezado.Attributes("SALDO").Value) Then
                blResultado = False
                Me.sIdTRX = ""
                Me.dSaldo = -1.0
            End If
        End If

        Return blResultado

    End Function
    ''' <summary>
    ''' Builds the same fixed Trx as getNodoUsura, but from the Cuota's own Interes and BUsura:
    ''' Interes 90 and BUsura 10 give Interes 80 and BUsura 10.
    ''' </summary>
    Public Function getNodoUsuraCuotaVencida(xNodeCuota As XmlNode) As XmlDocument
        Dim dInteresNew As Double
        Dim dUsura As Double
        Dim xBusuraCuota As New XmlDocument
        Dim sCadena As String

        dInteresNew = CDbl(xNodeCuota.Attributes("Interes").Value)
        dUsura = CDbl(xNodeCuota.Attributes("BUsura").Value)


        sCadena = "<Trx REFERENCIA='' FechaEfectiva=''><Aplicacion Capital='0.00' Interes='" & dInteresNew - dUsura & "' Aval='0' Seguro='0' Aportes='0' Total='0' BUsura='" & dUsura & "' /><Saldos Sdo_Favor='0' SCAK='0' SCAI='0' SCAAV='0' SCAS='0' SCAA='0' SPTE='0' NvoSaldo='0' /><Moras DiasCuota='0' DiasPago='0' Int_Cte_P='0' Int_Aval='0' Int_Seg='0' /></Trx> "
        xBusuraCuota.LoadXml(sCadena)
        Return xBusuraCuota



    End Function
    ''' <summary>
    ''' Builds a Trx for a Cuota from its own mora attributes rather than from headers. Each charge
    ''' gets SIGLA+PAGADO and SCA+SIGLA set to 0, and mora attributes keep the raw I+SIGLATO+TOTAL
    ''' names. The node is built in xRespuestaA, then reparsed from OuterXml into a separate
    ''' document for the caller to import.
    ''' </summary>
    Public Function armarNodoTRXVencidas(xNodeCuota As XmlNode, xAmortizacion As XmlDocument, xRespuestaA As XmlDocument) As XmlDocument

        Dim xTRXb As New XmlDocument
        Dim dValorMora As Double = 0.00
        Dim iDiasMora As Integer = 0
        Dim dInteresACuota As Double = 0.00
        Dim dTotalañadir As Double = 0.00

        Dim nMaxCargos As Integer = 0 ' Entero
        Dim xNodeNombres As New XmlDocument

        '!!IMPORTANTE ----- PARA CADENAS SUFIJO O PREFIJO
        Dim sPrexSCA As String = "SCA"
        Dim sPostPagado As String = "PAGADO"
        Dim sPreITotal As String = "I" ' <Int> = I + 'Sigla' + TOTAL    
        Dim sTotalITotal As String = "TOTAL"
        Dim sValorMora As String = "ValorMora"

        Dim sNombreCuota As String
        Dim sNombreSaldo As String
        Dim sNombreMora As String
        Dim sNombreValorMora As String

        Dim xNodeAplicados, xNodeSaldos, xNodeMoras, xNodeTrxR As XmlNode
        Dim xAuxTrxR As XmlAttribute


        xNodeTrxR = xRespuestaA.CreateNode(XmlNodeType.Element, "Trx", "")
        xAuxTrxR = xRespuestaA.CreateAttribute("FechaEfectiva")
        xAuxTrxR.Value = ""
        xNodeTrxR.Attributes.Append(xAuxTrxR)

        xAuxTrxR = xRespuestaA.CreateAttribute("REFERENCIA") ' Posible CREACION, DESEMBOLSO, NORMAL.
        xAuxTrxR.Value = "" '"TERCERO", "TESORERIA".
        xNodeTrxR.Attributes.Append(xAuxTrxR)


        'Nodo Aplicados
        xNodeAplicados = xRespuestaA.CreateNode(XmlNodeType.Element, "Aplicacion", "")

        'Nodo Saldos
        xNodeSaldos = xRespuestaA.CreateNode(XmlNodeType.Element, "Saldos", "")

        'Nodos moras:
        xNodeMoras = xRespuestaA.CreateNode(XmlNodeType.Element, "Moras", "")
        '---------------------------------------------------------------

        xNodeNombres = inicializarSigla(xAmortizacion)
        nMaxCargos = getNoMax(xNodeNombres)


        ' Cargo valor y dias mora
        If xNodeCuota.Attributes("ValorMoraC") IsNot Nothing Then
            ' ValorMoraC and DiasMoraTotal are optional; a missing one leaves its value at 0.
            dValorMora = xNodeCuota.Attributes("ValorMoraC").Value
        End If

        If xNodeCuota.Attributes("DiasMoraTotal") IsNot Nothing Then
            iDiasMora = xNodeCuota.Attributes("DiasMoraTotal").Value
        End If

        xAuxTrxR = xRespuestaA.CreateAttribute("Sdo_Favor")
        xAuxTrxR.Value = 0
        xNodeSaldos.Attributes.Append(xAuxTrxR)

        xAuxTrxR = xRespuestaA.CreateAttribute("DiasCuota")
        xAuxTrxR.Value = iDiasMora
        xNodeMoras.Attributes.Append(xAuxTrxR)


        'HACER TABLA DE NOMBRES CON NODOS O TABLAS
        For nCol As Integer = nMaxCargos To 1 Step -1

            If xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLA") IsNot Nothing Then
                sNombreCuota = xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLA").Value & sPostPagado
                sNombreSaldo = sPrexSCA & xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLA").Value
                sNombreMora = sPreITotal & xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLATO").Value & sTotalITotal
                sNombreValorMora = sValorMora & xNodeNombres.SelectSingleNode("/RESPUESTA/CARGO[@ORDEN ='" & nCol & "']/@SIGLATO").Value
            Else
                Continue For
            End If

            xAuxTrxR = xRespuestaA.CreateAttribute(sNombreCuota)
            xAuxTrxR.Value = 0
            xNodeAplicados.Attributes.Append(xAuxTrxR)

            xAuxTrxR = xRespuestaA.CreateAttribute(sNombreSaldo)
            xAuxTrxR.Value = 0
            xNodeSaldos.Attributes.Append(xAuxTrxR)

            ' IITOTAL and IATOTAL are skipped here too. IMTOTAL (from K's SIGLATO M) takes
            ' ValorMoraC; any other takes ValorMora plus its SIGLATO, e.g. ISTOTAL reads
            ' ValorMoraS, or 0 when absent.
            If (sNombreMora <> "IITOTAL") And (sNombreMora <> "IATOTAL") Then
                If sNombreMora = "IMTOTAL" Then
                    xAuxTrxR = xRespuestaA.CreateAttribute(sNombreMora)
                    xAuxTrxR.Value = dValorMora
                    xNodeMoras.Attributes.Append(xAuxTrxR)

                Else
                    xAuxTrxR = xRespuestaA.CreateAttribute(sNombreMora)
                    If xNodeCuota.Attributes(sNombreValorMora) IsNot Nothing Then
                        xAuxTrxR.Value = xNodeCuota.Attributes(sNombreValorMora).Value
                    Else
                        xAuxTrxR.Value = 0
                    End If
                    xNodeMoras.Attributes.Append(xAuxTrxR)

                End If

            End If

        Next

        ' The closing zeros follow the order crearXMLExtracto uses: Total and BUsura after the
        ' charges in Aplicacion, then SPTE and NvoSaldo after them in Saldos.
        xAuxTrxR = xRespuestaA.CreateAttribute("Total")
        xAuxTrxR.Value = 0
        xNodeAplicados.Attributes.Append(xAuxTrxR)

        xAuxTrxR = xRespuestaA.CreateAttribute("BUsura")
        xAuxTrxR.Value = 0
        xNodeAplicados.Attributes.Append(xAuxTrxR)


        xAuxTrxR = xRespuestaA.CreateAttribute("SPTE")
        xAuxTrxR.Value = 0
        xNodeSaldos.Attributes.Append(xAuxTrxR)

        xAuxTrxR = xRespuestaA.CreateAttribute("NvoSaldo")
        xAuxTrxR.Value = 0
        xNodeSaldos.Attributes.Append(xAuxTrxR)

        xNodeTrxR.AppendChild(xRespuestaA.ImportNode(xNodeAplicados, True))
        xNodeTrxR.AppendChild(xRespuestaA.ImportNode(xNodeSaldos, True))
        xNodeTrxR.AppendChild(xRespuestaA.ImportNode(xNodeMoras, True))

        xTRXb.LoadXml(xNodeTrxR.OuterXml)


        Return xTRXb


    End Function
    ''' <summary>
    ''' Returns False only when the header's sole Detalle has NombreCuenta FechaInicial, and such
    ''' headers produce no Trx. OrElse stops at the count test, so a header with no Detalle returns
    ''' True without NombreCuenta being read.
    ''' </summary>
    Public Function aplicaTRX(xNodePRSTMS As XmlNode) As Boolean

        Dim nEncTmpVal As Integer
        nEncTmpVal = If(((xNodePRSTMS.SelectNodes("Detalle").Count <> 1) OrElse (xNodePRSTMS.SelectSingleNode("Detalle/@NombreCuenta").Value <> "FechaInicial")), 0, 1)
        If nEncTmpVal <> 0 Then
            Return False
        End If
        Return True

    End Function

End Class
