' Computes the pieces of a loan settlement and looks up person and process data for the FRNKatios
' class. calcularInteresesFinales prices the final interest, conceptoPagoTotalDescontablesCCausada
' takes discountable concepts off a running subtotal, and getXMLLiquidacion turns the value
' dictionaries into a LIQUIDACION XML string ordered by the PGCUOTA/PGTOTAL configuration.
' calcularFianza reads the credit's row through FNZXCredito and returns a devFNZ attribute
' fragment with the surety refund. The query methods build SQL text with single quotes doubled,
' and column names are delimited by NombreColumnaSQL. Most failures are caught and turned into a
' default value (0, an empty LIQUIDACION element or an empty string), so callers get no
' exceptions.
#Region "Imports"

Imports PrisaDex
Imports ElraZo
Imports System.Collections.Generic
Imports System.Xml.XPath
Imports mx.com.callabex.sicc.web.fe
Imports System.Security.Cryptography
Imports System.Web.HttpUtility
Imports System.Web.Services
Imports System.Xml.Schema
Imports System.Linq


Imports System.Data.SqlClient
Imports mx.com.callabex.manager.core.data.sql
Imports System.Data.Sql
Imports System.Data.SqlTypes

Imports System.Text.Encoding
Imports mx.com.callabex.sicc.persistencia.cifrado
Imports System.Web
Imports System.Web.Mail
Imports Microsoft.VisualBasic


#End Region

Partial Public Class FRNKatios

#Region "Variables"


#End Region

#Region "Constructor"


#End Region

#Region "Propiedades"


#End Region

#Region "Funciones"

    ''' <summary>
    ''' Returns the interest to add at settlement, rounded to a whole number (Math.Round uses
    ''' round-half-to-even). Any exception, including a null configuration string, returns 0. LINEAL
    ''' example: SaldoCapital 1,000,000, Interes 1.5 (a monthly percent), FechaInicial 30 days
    ''' before FechaCorte gives 1,000,000 * 0.015 / 30 * 30 = 15,000. FINANCIERO example: Interes 1
    ''' becomes an effective annual rate of 1.01^12 - 1 ≈ 0.126825. A 180-day count gives nper 0.5,
    ''' so FV ≈ 1,061,520 and the interest is ≈ 61,520.
    ''' </summary>
    Public Function calcularInteresesFinales(ByVal sConfiguracionCalculoFinanciero As String, ByVal SaldoCapital As Double, ByVal FechaCorte As Date, ByVal FechaFinal As Date, ByVal oPrestamo As PRSTSM, ByVal Interes As Double) As Double
        Try
            Dim InteresAplicado As Double = 0
            Dim dinteres As Double = 0
            Dim Dias360 As New Days360
            ' Trim and ToUpper make the choice case-insensitive. Any value other than FINANCIERO,
            ' including LINEAL, uses the linear formula, and that formula ignores FechaFinal.
            Select Case sConfiguracionCalculoFinanciero.Trim.ToUpper
                Case "LINEAL"
                    ' DateDiff(Day, FechaCorte, FechaInicial) is negative when the cut date is
                    ' later, so multiplying by -1 gives the elapsed days. A daily rate is taken as
                    ' the monthly percent divided by 30.
                    InteresAplicado = System.Math.Round(SaldoCapital * (Interes / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, oPrestamo.FechaInicial) * -1)
                Case "FINANCIERO"
                    dinteres = (System.Math.Pow(Interes / 100 + 1, 12) - 1)
                    ' FV with zero payments and present value -SaldoCapital returns SaldoCapital *
                    ' (1 + rate)^years. Subtracting the capital leaves only the interest. Years
                    ' are the Days360 count divided by 360.
                    InteresAplicado = System.Math.Round(FV(dinteres, (Dias360.Days360(FechaFinal, FechaCorte) / 360), 0, -SaldoCapital) - SaldoCapital)
                Case Else
                    InteresAplicado = System.Math.Round(SaldoCapital * (Interes / 100 / 30) * DateDiff(DateInterval.Day, FechaCorte, oPrestamo.FechaInicial) * -1)
            End Select
            calcularInteresesFinales = InteresAplicado
        Catch ex As Exception
            calcularInteresesFinales = 0
        End Try
    End Function

    ''' ********************************************************************************************************************************************************
    ''' Procedimiento que retorna conceptos copiados de cuota y que aplicaron en pago cuota total
    ''' ********************************************************************************************************************************************************
    Public Sub conceptoPagoTotalDescontablesCCausada(ByRef dSubTotal As Double, ByVal xPagoTotal As Xml.XmlDocument, ByVal xCuotaAnterior As Xml.XmlDocument, ByRef dValorDescontado As Double)
        ' For each discountable concept in the total-payment configuration except SEGURO, reads
        ' its amount from the previous instalment. It subtracts that amount from dSubTotal and
        ' adds it to dValorDescontado, both ByRef. If one lookup fails, the exception ends the
        ' loop, and concepts already processed stay applied to both ByRef values.
        Try
            Trace.we7Trace.GetInstance.escribir(1, "conceptoPagoTotalDescontables", "Entro")
            Dim sConceptoActual As String = ""
            Dim xCuota As New Xml.XmlDocument
            Dim valorConcepto As Double
            ' Uppercasing the whole XML text makes element names, attribute names and values
            ' uppercase. This lets the uppercase XPath and the uppercased NOMBRE match however the
            ' source was cased.
            xCuota.LoadXml(xCuotaAnterior.OuterXml.ToUpper)
            For Each xConcepto As Xml.XmlNode In xPagoTotal.SelectNodes("/PGTOTAL/CONCEPDESC/CONCEPTO[@DESCONTABLE='1']") 'REQP9164 SICC-EVO-TES-037
                If Not xConcepto Is Nothing AndAlso Not xConcepto.Attributes("NOMBRE") Is Nothing Then
                    sConceptoActual = xConcepto.Attributes("NOMBRE").Value.ToUpper
                    If sConceptoActual.ToUpper.Trim <> "SEGURO" Then
                        ' The instalment attribute is looked up by the concept's name, so a
                        ' concept that has no matching attribute on CUOTA throws. The string value
                        ' is converted to Double implicitly, using the current culture.
                        valorConcepto = xCuota.DocumentElement.SelectSingleNode("//CUOTAANTERIOR/CUOTA").Attributes.GetNamedItem(sConceptoActual).Value
                        dSubTotal = dSubTotal - valorConcepto
                        dValorDescontado = dValorDescontado + valorConcepto
                        Trace.we7Trace.GetInstance.escribir(1, "conceptoPagoTotalDescontables", "Descontó el concepto: " & sConceptoActual & " por valor: " & valorConcepto)
                    End If
                End If
            Next
            Trace.we7Trace.GetInstance.escribir(1, "conceptoPagoTotalDescontables", "Salio OK")
        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "conceptoPagoTotalDescontables", "Salio error: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Builds the settlement XML by string concatenation. VENCIDA and CAUSADA list every dictionary
    ''' key, with ORDEN taken from the PGCUOTA/PCUOTA entry of the same name, or Integer.MaxValue
    ''' when that entry or its ORDEN is absent. SALDOCAPITAL holds the capital with ORDEN 0.
    ''' LIQFINAL lists only keys that have a PGTOTAL/PTOTAL entry with ORDEN. CXC and CXP hold the
    ''' fund concepts with ORDEN 0.
    ''' </summary>
    Private Function getXMLLiquidacion(ByVal dFechaCorte As Date, ByVal xPagoCuota As Xml.XmlDocument, ByVal xPagoTotal As Xml.XmlDocument, ByVal xConceptos As Xml.XmlDocument, ByVal dValoresVencidas As System.Collections.Generic.Dictionary(Of String, Decimal), ByVal dValoresCausadas As System.Collections.Generic.Dictionary(Of String, Decimal), ByVal dValoresTotales As System.Collections.Generic.Dictionary(Of String, Decimal), ByVal dValoresCXC As Generic.Dictionary(Of String, Decimal), ByVal oPrestamo As PRSTSM, ByVal dSaldoCapital As Double) As String 'REQ 193113
        Dim sCxp As String
        Dim sCxc As String
        Dim xml As String = ""
        Try
            ' In a custom format string, "/" is replaced by the current culture's date separator,
            ' so the separator can differ from a slash.
            xml = "<LIQUIDACION FechaLiquidacion='" & dFechaCorte.ToString("yyyy/MM/dd") & "' >"
            Dim xDoc As New Xml.XmlDocument

            'REQP9164 SICC-EVO-TES-037
            xml = xml & "<VENCIDA APLICA='*' >"
            Dim Orden As Integer
            For Each concepto As String In dValoresVencidas.Keys
                Orden = Integer.MaxValue
                If Not xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & concepto.Trim.ToUpper() & "']") Is Nothing AndAlso Not xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & concepto.Trim.ToUpper() & "']").Attributes("ORDEN") Is Nothing Then
                    Orden = xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & concepto.Trim.ToUpper() & "']").Attributes("ORDEN").Value
                Else
                    Orden = Integer.MaxValue
                End If
                ' Decimal values are written with the current culture's formatting.
                xml = xml & "<CONCEPTO ID='" & concepto.Trim.ToUpper() & "' VALOR='" & dValoresVencidas.Item(concepto) & "' ORDEN='" & Orden & "' />"
            Next
            xml = xml & "</VENCIDA>"

            xml = xml & "<CAUSADA  APLICA='*'>"
            For Each concepto As String In dValoresCausadas.Keys
                Orden = Integer.MaxValue
                If Not xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & concepto.Trim.ToUpper() & "']") Is Nothing AndAlso Not xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & concepto.Trim.ToUpper() & "']").Attributes("ORDEN") Is Nothing Then
                    Orden = xPagoCuota.SelectSingleNode("PGCUOTA/PCUOTA[@NOMBRE='" & concepto.Trim.ToUpper() & "']").Attributes("ORDEN").Value
                End If
                xml = xml & "<CONCEPTO ID='" & concepto.Trim.ToUpper() & "' VALOR='" & dValoresCausadas.Item(concepto) & "' ORDEN='" & Orden & "' />"
            Next
            xml = xml & "</CAUSADA>"

            xml = xml & "<SALDOCAPITAL  APLICA='PTOTAL'>"
            xml = xml & "<CONCEPTO ID='" & "SALDOCAPITAL" & "' VALOR='" & dSaldoCapital & "' ORDEN='" & 0 & "' />"
            xml = xml & "</SALDOCAPITAL>"

            xml = xml & "<LIQFINAL  APLICA='PTOTAL'>"
            For Each concepto As String In dValoresTotales.Keys
                Orden = Integer.MaxValue
                If Not xPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='" & concepto.Trim.ToUpper() & "']") Is Nothing AndAlso Not xPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='" & concepto.Trim.ToUpper() & "']").Attributes("ORDEN") Is Nothing Then
                    Orden = xPagoTotal.SelectSingleNode("PGTOTAL/PTOTAL[@NOMBRE='" & concepto.Trim.ToUpper() & "']").Attributes("ORDEN").Value
                    ' Keys with no configured ORDEN in the total-payment document are left out of
                    ' LIQFINAL entirely.
                    xml = xml & "<CONCEPTO ID='" & concepto.Trim.ToUpper() & "' VALOR='" & dValoresTotales.Item(concepto) & "' ORDEN='" & Orden & "' />"
                End If
            Next
            xml = xml & "</LIQFINAL>"

            If Not xConceptos Is Nothing AndAlso Not xConceptos.DocumentElement Is Nothing Then
                ' Only CONCEPTOSXFONDO children with both SIGLA and NOMBRE are used. A name
                ' starting with CXP or CXC goes to that section. For example, CXPSEGURO becomes ID
                ' SEGURO. Replace removes every occurrence of the prefix text, not only the
                ' leading one. A missing TOTAL attribute throws and triggers the fallback result.
                For Each xConcepto As Xml.XmlNode In xConceptos.DocumentElement.SelectNodes("CONCEPTOSXFONDO")
                    If Not xConcepto.Attributes("SIGLA") Is Nothing AndAlso Not xConcepto.Attributes("NOMBRE") Is Nothing Then
                        If xConcepto.Attributes("NOMBRE").Value.Trim.ToUpper.StartsWith("CXP") Then
                            sCxp = sCxp & "<CONCEPTO ID='" & xConcepto.Attributes("NOMBRE").Value.Trim.ToUpper.Replace("CXP", "") & "' VALOR='" & xConcepto.Attributes("TOTAL").Value & "' ORDEN='0' APLICASF='" & getAplicaSFxConcepto(oPrestamo.Producto, xConcepto.Attributes("NOMBRE").Value) & "' />"
                        ElseIf xConcepto.Attributes("NOMBRE").Value.Trim.ToUpper.StartsWith("CXC") Then
                            sCxc = sCxc & "<CONCEPTO ID='" & xConcepto.Attributes("NOMBRE").Value.Trim.ToUpper.Replace("CXC", "") & "' VALOR='" & xConcepto.Attributes("TOTAL").Value & "' ORDEN='0' APLICASF='" & getAplicaSFxConcepto(oPrestamo.Producto, xConcepto.Attributes("NOMBRE").Value) & "' />"
                        End If
                    End If
                Next
            End If

            xml = xml & "<CXC  APLICA='PTOTAL' >"
            For Each concepto As String In dValoresCXC.Keys
                Orden = 0
                xml = xml & "<CONCEPTO ID='" & concepto.Trim.ToUpper() & "' VALOR='" & dValoresCXC.Item(concepto) & "' ORDEN='" & Orden & "' />"
            Next
            ' sCxc and sCxp start as Nothing, and the & operator treats Nothing as an empty
            ' string, so an empty section is just its open and close tags.
            xml = xml & sCxc
            xml = xml & "</CXC>"

            xml = xml & "<CXP APLICA='PTOTAL' >"
            xml = xml & sCxp
            xml = xml & "</CXP>"

            xml = xml & "</LIQUIDACION>"

            ' Parsing the built text means a malformed result, such as a value containing a quote
            ' or '<', ends up in the catch. The method then returns only an empty LIQUIDACION
            ' element carrying the date.
            xDoc.LoadXml(xml)

        Catch ex As Exception
            xml = "<LIQUIDACION FechaLiquidacion='" & dFechaCorte.ToString("yyyy/MM/dd") & "' />"
        End Try

        Return xml
    End Function
    ''' <summary>
    ''' Retorna la devolucion del FNZ
    ''' </summary>
    ''' <param name="dCuotasCausadas">Cuotas que van</param>
    ''' <param name="sCtivo">Identificador del credito</param>
    ''' <param name="iPlazo">Plazo del credito</param>
    ''' <returns>Xml de Salida para el cargar el valor en el Resultado IO</returns>
    ''' <remarks>Si no sabe como funciona, ni lo toque.</remarks>
    Public Function calcularFianza(ByVal dCuotasCausadas As Integer, ByVal sCtivo As String, ByVal iPlazo As Integer) As String
        ' Returns an attribute fragment such as " devFNZ ='-600000' " for the caller to place
        ' inside an element. It returns " devFNZ ='0' " when the credit row lacks ValFianza or
        ' DiasIncorporacion, and an empty string on any exception. That includes FNZXCredito
        ' returning Nothing after its own failure.
        Try
            Trace.we7Trace.GetInstance.escribir(1, "calcularFianza", "ENTRO")
            Dim xTablaDatosCredito As New Xml.XmlDocument
            Dim iDecimales As Integer = 0
            ' The rounding precision comes from loParametros when it is set, and is otherwise 0
            ' decimals.
            If loParametros Is Nothing Then
                iDecimales = 0
            Else
                iDecimales = loParametros.Decimales
            End If
            xTablaDatosCredito = FNZXCredito(sCtivo)
            If Not (xTablaDatosCredito.SelectSingleNode("/RESPUESTA/FNZXCredito/@ValFianza") Is Nothing _
            OrElse xTablaDatosCredito.SelectSingleNode("/RESPUESTA/FNZXCredito/@DiasIncorporacion") Is Nothing) Then

                Trace.we7Trace.GetInstance.escribir(1, "calcularFianza", "Encontró Info de FNZ Crédito")
                ' Incorporation days are turned into whole months by rounding up. For example, 45
                ' days gives Ceiling(1.5) = 2.
                Dim dMesesIncorporacion As Integer = Math.Ceiling(xTablaDatosCredito.SelectSingleNode("/RESPUESTA/FNZXCredito/@DiasIncorporacion").InnerText / 30)

                ' The surety is spread evenly over the term plus the incorporation months.
                ' Example: ValFianza 1,200,000, iPlazo 22 and 2 months gives 1,200,000 / 24 =
                ' 50,000 per month. With 10 instalments accrued, the accrued amount is 50,000 * 12
                ' = 600,000.
                Dim dValorMensual As Double = xTablaDatosCredito.SelectSingleNode("/RESPUESTA/FNZXCredito/@ValFianza").InnerText / (iPlazo + dMesesIncorporacion)
                Dim dFianzaCausada As Double = dValorMensual * (dCuotasCausadas + dMesesIncorporacion)
                Trace.we7Trace.GetInstance.escribir(1, "calcularFianza ctivo: " & sCtivo, "Datos: dValorMensual:" & dValorMensual & ",dFianzaCausada:" & dFianzaCausada & ",Periodos:" & dValorMensual)
                ' The unaccrued remainder is negated, so a refund is reported as a negative value:
                ' (1,200,000 - 600,000) * -1 = -600,000.
                Dim dValorDevFianza As Double = (xTablaDatosCredito.SelectSingleNode("/RESPUESTA/FNZXCredito/@ValFianza").InnerText - dFianzaCausada) * -1

                ' A positive result means more has accrued than the surety itself, and it is
                ' reported as 0 rather than as a charge.
                If dValorDevFianza > 0 Then
                    dValorDevFianza = 0
                End If

                Return " devFNZ ='" & Math.Round(dValorDevFianza, iDecimales) & "' "

            Else
                Trace.we7Trace.GetInstance.escribir(1, "calcularFianza", "Alerta, no hay credito en tabla FNZCredito de ORG")
                Return " devFNZ ='0' "
            End If

        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "calcularFianza", "Error:" & ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads the FNZXCredito rows for one credit from the database named by
    ''' getBDXNombre("TBL_ORG"). FOR XML AUTO emits each row as an FNZXCredito element with its
    ''' columns as attributes, and calcularFianza reads ValFianza and DiasIncorporacion from those
    ''' attributes. On an exception, the function falls through and returns Nothing.
    ''' </summary>
    Public Function FNZXCredito(ByVal sCtivo As String) As Xml.XmlDocument
        Try
            Trace.we7Trace.GetInstance.escribir(1, "calcularFianza", "ENTRO")
            Dim sSalidaXml As String

            Dim xDetalleFiador As New Xml.XmlDocument

            Dim sDBAplicacion As String = getBDXNombre("TBL_ORG")
            Dim goGestor As New GSQL(sDBAplicacion)
            Dim iRegistrosAfectados As Long 'CANTREG
            Dim sMensaje As String 'MENSAJE
            Dim sConsulta As String

            sSalidaXml = ""

            ' Single quotes in the credit identifier are doubled so the value stays inside the
            ' string literal.
            sConsulta = "select * from FNZXCredito where Credito='" & Replace(sCtivo, "'", "''") & "' for xml auto, type "

            xDetalleFiador = goGestor.sql_SeleccionRegistrosXML(sConsulta, iRegistrosAfectados, sMensaje)
            Trace.we7Trace.GetInstance.escribir(1, "calcularFianza", "FIN")

            Return xDetalleFiador

        Catch ex As Exception
            Trace.we7Trace.GetInstance.escribir(1, "calcularFianza", "Error: " & ex.Message)

        End Try

    End Function

#Region "Validaciones Componentes"


    ''' <summary>
    ''' Recibe un documento y el prodcur pr comisionista y retorna una columna de las personas
    ''' </summary>
    ''' <param name="isIdCliente">Identificador del usuario</param>
    ''' <param name="isColumna">columna que se va a traer</param>
    ''' <returns>columna</returns>
    ''' <remarks></remarks>
    Public Function TraerColumnaCliente(ByVal isIdCliente As String, ByVal isColumna As String) As String

        ' Returns one column of the usuarios row for the given Idusuario, through the company
        ' database's single-value query.
        Dim conSQL As New GSQL(getEmpresaBDat())

        ' The column name is bracketed by NombreColumnaSQL, and the id has its quotes doubled.
        Dim loValor As Object = " SELECT " & NombreColumnaSQL(isColumna) & "  from  usuarios where Idusuario ='" & Replace(isIdCliente, "'", "''") & "'  "


        Dim lnRegistros As Long
        Dim lsMensaje As String

        Return conSQL.sql_SeleccionValor(loValor, lnRegistros, lsMensaje)

    End Function

    ''' <summary>
    ''' Recibe un documento y el prodcur pr comisionista y retorna una columna de las personas generales
    ''' </summary>
    ''' <param name="isTDoc">Tipo Documento</param>
    ''' <param name="isNDoc">Numero Documento</param>
    ''' <param name="isColumna">columna que se va a traer</param>
    ''' <returns>columna</returns>
    ''' <remarks></remarks>
    Public Function TraerColumnaPNGeneral(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isColumna As String) As String

        ' Same single-column lookup as TraerColumnaCliente, but against PNGeneral, keyed by
        ' document type and number.
        Dim conSQL As New GSQL(getEmpresaBDat())

        Dim loValor As Object = " SELECT " & NombreColumnaSQL(isColumna) & "  from  PNGeneral where tdoc ='" & Replace(isTDoc, "'", "''") & "' and  ndoc='" & Replace(isNDoc, "'", "''") & "'"

        Dim lnRegistros As Long
        Dim lsMensaje As String

        Return conSQL.sql_SeleccionValor(loValor, lnRegistros, lsMensaje)

    End Function


    ''' <summary>
    ''' Recibe un documento y el prodcur pr comisionista y retorna una columna de las personas
    ''' </summary>
    ''' <param name="isTDoc">Tipo Documento</param>
    ''' <param name="isNDoc">Numero Documento</param>
    ''' <param name="isColumna">columna que se va a traer</param>
    ''' <returns>columna</returns>
    ''' <remarks></remarks>
    Public Function TraerColumnaPersona(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isColumna As String) As String

        ' Same lookup against the personas table, keyed by tdoc and ndoc.
        Dim conSQL As New GSQL(getEmpresaBDat())

        Dim loValor As Object = " SELECT " & NombreColumnaSQL(isColumna) & "  from  personas where tdoc ='" & Replace(isTDoc, "'", "''") & "' and  ndoc='" & Replace(isNDoc, "'", "''") & "'"

        Dim lnRegistros As Long
        Dim lsMensaje As String

        Return conSQL.sql_SeleccionValor(loValor, lnRegistros, lsMensaje)

    End Function

    ''' <summary>
    ''' Delimita un nombre de columna como identificador de SQL Server
    ''' </summary>
    Private Function NombreColumnaSQL(ByVal isColumna As String) As String
        ' A null name becomes an empty one, giving "[]". "Nombre" gives "[Nombre]". "[Nombre]" is
        ' unwrapped first, so it is not double-wrapped. The outer brackets are stripped only when
        ' the sole ']' is the final character: "[a]b]" keeps them and becomes "[[a]]b]]]".
        Dim lsNombre As String = If(isColumna, String.Empty).Trim()
        If lsNombre.Length > 1 AndAlso lsNombre.StartsWith("[") AndAlso lsNombre.EndsWith("]") AndAlso lsNombre.IndexOf("]"c) = lsNombre.Length - 1 Then
            lsNombre = lsNombre.Substring(1, lsNombre.Length - 2)
        End If
        ' Doubling ']' is how SQL Server escapes it inside a bracketed identifier, so "a]b"
        ' becomes "[a]]b]".
        Return "[" & lsNombre.Replace("]", "]]") & "]"
    End Function


    ''' <summary>
    ''' Funcion que retorna un usuario del ultimo tramo de tdetalleproceo de un subestado
    ''' </summary>
    ''' <param name="isIdKatios">IdKatios del proceso accionado</param>
    ''' <param name="idSolicitud">Numero de Solicitud</param>
    ''' <param name="estadoDest">Estado destino del cierre</param>
    ''' <returns>Xml</returns>
    ''' <remarks>Nueva Versión</remarks>
    Public Function local_getFuncionario(ByVal isIdKatios As String, ByVal idSolicitud As String, ByVal estadoDest As String) As Xml.XmlDocument

        ' Returns a document with the TDoc and NDoc of the most recent TDetalleProcesos step,
        ' ordered by FechaHoraIni descending, for the request and process. FOR XML RAW gives a
        ' single row element with those two attributes.
        Dim xmlLoader As New System.Xml.XmlDocument
        Dim sSql As String
        Dim conSQL As New GSQL(getEmpresaBDat())
        Dim lnRegistro As Long
        Dim lsMensaje As String
        Dim sSalidaXml As String = ""

        ' A blank estadoDest filters only on SubEstadoPre with the same value. Otherwise, the
        ' second query in effect matches any step whose SubEstado equals estadoDest, because its
        ' first alternative also requires that.
        If Trim(estadoDest) = String.Empty Then
            sSql = "select TOP 1 TDoc,NDoc from TDetalleProcesos where ctivo ='" & Replace(idSolicitud, "'", "''") & "' " & _
                " and IDKatios ='" & Replace(isIdKatios, "'", "''") & "' " & _
                " and SubEstadoPre ='" & Replace(estadoDest, "'", "''") & "' ORDER BY FechaHoraIni DESC for xml raw,type "
        Else
            sSql = "select TOP 1 TDoc,NDoc from TDetalleProcesos where ctivo ='" & Replace(idSolicitud, "'", "''") & "' " & _
                " and IDKatios ='" & Replace(isIdKatios, "'", "''") & "' " & _
                " and ((SubEstadoPre ='" & Replace(estadoDest, "'", "''") & "'" & _
                " and SubEstado ='" & Replace(estadoDest, "'", "''") & "')" & _
                " or ( SubEstado ='" & Replace(estadoDest, "'", "''") & "')) ORDER BY FechaHoraIni DESC for xml raw,type "
        End If


        xmlLoader = conSQL.sql_SeleccionRegistrosXML(sSql, lnRegistro, lsMensaje)

        Return xmlLoader
    End Function

#End Region

#End Region

End Class
