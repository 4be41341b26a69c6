' Applies payment and accrual rules to a loan. It renumbers instalments in the amortization XML
' and reads the accrual date from liquidation rules stored on the product-by-fund record. It
' zeroes chosen instalment concepts according to a per-company ConfPagos XML file and tests
' grouped conditions for applying a payment. getXMLLiquidaciones feeds paraCausar, and
' excepcionesConfPagos finds each concept through the nested class c and hands it to
' dividirConcepto, which also lowers the amount passed by reference. Loan context is read from
' Ctivo, SubEstadoPR, IdKatios, KAsociada, Producto, XProductoO and PRSTMSSALDOS.Cpagadas, and
' most methods catch every exception and return a fallback.
Imports PrisaDex
Imports ElraZo
Imports System.Xml.Serialization
Imports Trace
Imports System.Configuration

Partial Public Class PRSTSM

    ''' <summary>
    ''' Ajusta en el xml de amortizaciones solamente las cuotas mayores a las ajustadas por el fondo.
    ''' </summary>
    ''' <param name="iCuotasAjustadas">Numero de cuotas ajustadas por la compañia de fondos.</param>
    ''' <param name="xAmortizacion">Xml con la estructura de amortizaciones de loa producto al día</param>
    Public Sub validarCuotasAjustadas(ByVal iCuotasAjustadas As Integer, ByRef xAmortizacion As Xml.XmlDocument)

        ' Any error, such as a missing PRESTAMO path, is swallowed and leaves the document as
        ' modified so far.
        Try
            ' iCuotasAjustadas only gates the work; the cut-off comes from PRSTMSSALDOS.Cpagadas,
            ' e.g. with Cpagadas = 5, cuotas 6 and 7 both get NoCuota = 5 while 1 to 5 stay
            ' unchanged.
            If iCuotasAjustadas > 0 Then
                ' Cpagadas is concatenated into the XPath, which compares NoCuota numerically
                ' against it.
                For Each xCuota As Xml.XmlNode In xAmortizacion.SelectNodes("/PRESTAMO/AmortizacionAlDia/Cuota[@NoCuota > " & PRSTMSSALDOS.Cpagadas & "]")
                    If Not xCuota.Attributes("NoCuota") Is Nothing Then
                        xCuota.Attributes("NoCuota").Value = PRSTMSSALDOS.Cpagadas
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Fills dFechaParaCausar by reference with the FechaEfectiva returned for the loan's
    ''' sub-state, but only when the product's liquidation rules list that sub-state under PCausar;
    ''' otherwise the date passed in is left unchanged. On any error it clears the date and returns
    ''' False.
    ''' </summary>
    Public Function paraCausar(ByVal xProductoXFondo As Xml.XmlDocument, ByVal oNegocio As FRNKatios, ByRef dFechaParaCausar As Date) As Boolean

        Try
            Dim xCausarXRegla As New Xml.XmlDocument
            Dim sSubEstado As String = String.Empty
            Dim xLiquidacion As Xml.XmlDocument
            Dim binvertido As Boolean = False

            'Tomamos el subestado que se va a utilizar para validar el PC
            sSubEstado = SubEstadoPR
            ' A negative Ctivo means the sub-state is fetched from the business layer with the
            ' positive id, e.g. Ctivo = -42 queries 42; binvertido records this so the same
            ' positive id is used below.
            If Ctivo < 0 Then sSubEstado = oNegocio.get_SubEstadoPrestamo((Ctivo * -1)) : binvertido = True

            'Tomamos el Xml de las reglas de liquidación
            xLiquidacion = getXMLLiquidaciones(xProductoXFondo)

            ' If getXMLLiquidaciones returned Nothing, this call raises and the catch block
            ' returns False.
            If Not xLiquidacion.SelectSingleNode("/Liquidaciones/PCausar/Regla[@ID= '" & sSubEstado & "']") Is Nothing Then

                If binvertido Then

                    xCausarXRegla = oNegocio.getFechaSubEstadosPC((Ctivo * -1), sSubEstado)
                Else

                    xCausarXRegla = oNegocio.getFechaSubEstadosPC(Ctivo, sSubEstado)
                End If

                If Not xCausarXRegla.SelectSingleNode("/RESPUESTA/PE/@FechaEfectiva") Is Nothing Then
                    ' The attribute text is converted implicitly to Date.
                    dFechaParaCausar = xCausarXRegla.SelectSingleNode("/RESPUESTA/PE/@FechaEfectiva").Value
                End If
            End If

        Catch ex As Exception
            dFechaParaCausar = Nothing
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Parses the XMLLiquidacion attribute of the first /RESPUESTA/row as a separate XML document.
    ''' Returns Nothing when the attribute is absent, the row is missing or the text is not valid
    ''' XML, so callers must check for Nothing.
    ''' </summary>
    Public Function getXMLLiquidaciones(ByVal xProductosxFondo As Xml.XmlDocument) As Xml.XmlDocument

        Try
            Dim xLiquidacion As New Xml.XmlDocument

            If Not xProductosxFondo.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("XMLLiquidacion") Is Nothing Then
                xLiquidacion.LoadXml(xProductosxFondo.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("XMLLiquidacion").Value)
                Return xLiquidacion
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reports whether the company's ConfPagos file can be loaded: True when it loads, False on any
    ''' error such as a missing setting, a missing file or bad XML.
    ''' </summary>
    Public Function bExcepcionesConfPagos(ByVal sConceptosCuotabyVal As String, ByRef dValorConcepto As Double, ByVal dFechaAPL As Date) As Boolean
        Try

            Dim sConceptoTrim As String = ""
            Dim lConceptos As New List(Of String)
            Dim xConfPagos As Xml.XmlDocument = New Xml.XmlDocument
            Dim bExcepcion As Boolean = True

            ' The path is pathBase followed by \ConfPagos, the trimmed upper-cased IdKatios and
            ' .xml, e.g. ConfPagosABC.xml.
            xConfPagos.Load(ConfigurationManager.AppSettings("pathBase").ToString & "\ConfPagos" & Me.IdKatios.Trim.ToUpper & ".xml")

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each CUOTA parameter with VALOR 1 in the ConfPagos file, sets the matching NAME="value"
    ''' concept to 0 and subtracts its old value from dValorConcepto. Example: CAP="100" INT="20"
    ''' with parameter INT and dValorConcepto 120 gives CAP="100" INT="0" and 100. On error the
    ''' original string is returned, though dValorConcepto may already be reduced.
    ''' </summary>
    Public Function excepcionesConfPagos(ByVal sConceptosCuotabyVal As String, ByRef dValorConcepto As Double, ByVal dFechaAPL As Date) As String
        Try
            Dim cVar As New c
            Dim sConceptoModif As String
            Dim sConceptoTrim As String = ""
            Dim lConceptos As New List(Of String)
            Dim xConfPagos As Xml.XmlDocument = New Xml.XmlDocument
            Dim bExcepcion As Boolean = True

            xConfPagos.Load(ConfigurationManager.AppSettings("pathBase").ToString & "\ConfPagos" & Me.IdKatios.Trim.ToUpper & ".xml")

            sConceptoTrim = sConceptosCuotabyVal
            ' Concepts are separated by single spaces, so a value containing a space would be
            ' split into two entries.
            lConceptos = sConceptoTrim.Split(" "c).ToList()

            For Each xNodo As Xml.XmlNode In xConfPagos.SelectNodes("/CONFIGURACION/PARAMETRO[@TIPO='CUOTA' and @VALOR='1']")
                If Not xNodo.Attributes("NOMBRE") Is Nothing Then
                    cVar.s = xNodo.Attributes("NOMBRE").Value
                    ' Child nodes act as filters: ORIGINADOR must equal KAsociada and FECHAAPL
                    ' must not be later than dFechaAPL; either failure clears bExcepcion.
                    For Each xChildNodoEx As Xml.XmlNode In xNodo.ChildNodes
                        Dim sTipo As String
                        If Not CBool(xNodo.Attributes("TIPO") Is Nothing OrElse xNodo.Attributes("VALOR") Is Nothing) Then
                            sTipo = xChildNodoEx.Attributes("TIPO").Value.Trim.ToUpper

                            If sTipo = "ORIGINADOR" Then
                                If xChildNodoEx.Attributes("VALOR").Value.Trim.ToUpper <> KAsociada.Trim.ToUpper Then
                                    bExcepcion = False
                                End If
                            ElseIf sTipo = "FECHAAPL" Then
                                ' CDate parses the configured date using the current culture.
                                If CDate(xChildNodoEx.Attributes("VALOR").Value) > dFechaAPL Then
                                    bExcepcion = False
                                End If
                            End If
                        End If
                    Next

                    If bExcepcion Then
                        ' The matched entry is removed and re-added at the end with its value
                        ' zeroed, so concept order can change. If nothing matches, nothing is
                        ' removed and the empty string from dividirConcepto is appended.
                        sConceptoModif = lConceptos.Find(AddressOf cVar.t)
                        lConceptos.Remove(lConceptos.Find(AddressOf cVar.u))
                        Dim sConceptoDividido As String
                        sConceptoDividido = dividirConcepto(sConceptoModif, dValorConcepto)
                        lConceptos.Add(sConceptoDividido)
                    End If

                End If
            Next

            Return String.Join(" ", lConceptos.ToArray())
        Catch ex As Exception
            Return sConceptosCuotabyVal
        End Try
    End Function

    ''' <summary>
    ''' Turns NAME="value" into NAME="0" and, when the unquoted value is numeric, subtracts it from
    ''' dValorConcepto; e.g. INT="20" with 120 gives INT="0" and 100. Returns an empty string for
    ''' Nothing or for text without '=', where index 1 raises.
    ''' </summary>
    Public Function dividirConcepto(ByVal sConcepto As String, ByRef dValorConcepto As Double) As String
        Try
            If Not sConcepto Is Nothing Then
                Dim sConceptoModificado As String() = sConcepto.Split("="c)
                Dim sNuevoValor As String

                If IsNumeric(sConceptoModificado(1).Replace("""", "")) Then
                    dValorConcepto = dValorConcepto - sConceptoModificado(1).Replace("""", "")
                End If

                ' Only the first two '='-separated pieces are kept in the rebuilt entry.
                sConceptoModificado(1) = 0

                sNuevoValor = sConceptoModificado(0) & "=" & """" & sConceptoModificado(1) & """"
                Return sNuevoValor
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' REGLAS groups are alternatives and all CONDICION elements inside a group must hold, so the
    ''' result is True as soon as one group passes. Returns False when there are no groups, and True
    ''' without evaluating anything when no product record is available.
    ''' </summary>
    Public Function validarReglas(ByVal xReglasAplicacion As Xml.XmlDocument, ByVal xParametros As Xml.XmlDocument, ByVal oCmdEjecutar As SqlClient.SqlCommand) As Boolean

        Dim bReglas As Boolean = True
        Dim oNegocio As New FRNKatios(IdKatios)
        Dim xProducto As Xml.XmlDocument
        ' A preloaded XProductoO avoids a database call; otherwise the record is fetched using
        ' oCmdEjecutar.
        If XProductoO Is Nothing Then
            xProducto = oNegocio.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xProducto = XProductoO
        End If
        Dim xAplicacionProdFondo As Xml.XmlDocument = Nothing
        If xProducto IsNot Nothing Then
            xAplicacionProdFondo = New Xml.XmlDocument
            ' xAPLPago is parsed only to confirm the product has an application configuration; the
            ' conditions come from xReglasAplicacion.
            xAplicacionProdFondo.LoadXml(xProducto.SelectSingleNode("/RESPUESTA/row").Attributes.GetNamedItem("xAPLPago").Value)
        End If
        If xAplicacionProdFondo IsNot Nothing Then

            Dim xNodoCondiciones As Xml.XmlNodeList = xReglasAplicacion.SelectNodes("APLICACION/REGLAS")

            If xNodoCondiciones.Count = 0 Then
                bReglas = False
            End If

            For Each oNodo As Xml.XmlNode In xNodoCondiciones

                ' Each group restarts at True, so a failed earlier group does not affect later
                ' ones.
                bReglas = True
                For Each oNodo2 As Xml.XmlNode In oNodo.SelectNodes("CONDICION")
                    Dim sOperador As String
                    Dim sValor1 As String
                    Dim svalor2 As String

                    If Not oNodo2.Attributes("VALOR1") Is Nothing Then
                        sValor1 = oNodo2.Attributes("VALOR1").Value
                    End If
                    If Not oNodo2.Attributes("VALOR2") Is Nothing Then
                        svalor2 = oNodo2.Attributes("VALOR2").Value
                    End If
                    If Not oNodo2.Attributes("OPERADOR") Is Nothing Then
                        sOperador = oNodo2.Attributes("OPERADOR").Value
                    End If

                    ' A condition with only VALOR1, and no VALOR2 or OPERADOR, is a boolean test:
                    ' retomarValor's result is converted with CBool.
                    If Not (svalor2.Trim <> "" OrElse sOperador.Trim <> "" OrElse sValor1.Trim = "") Then
                        bReglas = bReglas And CBool(retomarValor(sValor1.Trim, xParametros, oCmdEjecutar))
                    Else


                        ' -1 marks a non-numeric operand; operands are compared as decimals only
                        ' when both are numeric, e.g. "10" MEN "9" is False numerically but True
                        ' as strings. A real value of -1 is therefore compared as text.
                        Dim KPrestamo As Decimal = -1
                        Dim KAPLPago As Decimal = -1
                        Dim sValor1t, sValor2t As String
                        sValor1t = retomarValor(sValor1.Trim, xParametros, oCmdEjecutar)
                        sValor2t = retomarValor(svalor2.Trim, xParametros, oCmdEjecutar)


                        If IsNumeric(sValor1t) Then KPrestamo = CDec(sValor1t)
                        If IsNumeric(sValor2t) Then KAPLPago = CDec(sValor2t)

                        ' MEN is <, MAY >, MAYIG >=, MENIG <=, DIFF <>; an unknown operator leaves
                        ' bReglas unchanged.
                        Select Case sOperador.Trim.ToUpper
                            Case "="
                                If (KPrestamo <> -1 AndAlso KAPLPago <> -1) Then
                                    bReglas = bReglas And (KPrestamo = KAPLPago)
                                Else
                                    bReglas = bReglas And (sValor1t = sValor2t)
                                End If
                            Case "MEN"
                                If (KPrestamo <> -1 AndAlso KAPLPago <> -1) Then
                                    bReglas = bReglas And (KPrestamo < KAPLPago)
                                Else
                                    bReglas = bReglas And (sValor1t < sValor2t)
                                End If
                            Case "MAY"
                                If (KPrestamo <> -1 AndAlso KAPLPago <> -1) Then
                                    bReglas = bReglas And (KPrestamo > KAPLPago)
                                Else
                                    bReglas = bReglas And (sValor1t > sValor2t)
                                End If
                            Case "MAYIG"
                                If (KPrestamo <> -1 AndAlso KAPLPago <> -1) Then
                                    bReglas = bReglas And (KPrestamo >= KAPLPago)
                                Else
                                    bReglas = bReglas And (sValor1t >= sValor2t)
                                End If
                            Case "MENIG"
                                If (KPrestamo <> -1 AndAlso KAPLPago <> -1) Then
                                    bReglas = bReglas And (KPrestamo <= KAPLPago)
                                Else
                                    bReglas = bReglas And (sValor1t <= sValor2t)
                                End If
                            Case "DIFF"
                                If (KPrestamo <> -1 AndAlso KAPLPago <> -1) Then
                                    bReglas = bReglas And (KPrestamo <> KAPLPago)
                                Else
                                    bReglas = bReglas And (sValor1t <> sValor2t)
                                End If
                        End Select

                    End If

                Next
                ' Stopping here keeps True; otherwise the last group evaluated decides the result.
                If bReglas Then
                    Exit For
                End If
            Next

        End If

        Return bReglas
    End Function

    ''' <summary>
    ''' The concept name (s) of a ConfPagos exception in excepcionesConfPagos. t and u match the
    ''' NAME="value" entry of that concept in the cuota's concept list: t finds it to be divided and u
    ''' finds it to be removed.
    ''' </summary>
    Private Class c
        ''' <summary>
        ''' Set for each ConfPagos parameter before t and u are used as predicates.
        ''' </summary>
        Public s As String
        ''' <summary>
        ''' Compares the text before the first '=' with s; an entry without '=' is compared whole.
        ''' </summary>
        Public Function t(ByVal sConcepto As String) As Boolean
            Return sConcepto.Split("="c)(0) = s
        End Function
        ''' <summary>
        ''' Same test as t, so Remove deletes the first matching entry, the one t found.
        ''' </summary>
        Public Function u(ByVal sConcepto As String) As Boolean
            Return t(sConcepto)
        End Function
    End Class

End Class
