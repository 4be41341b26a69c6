' Works out the extra charges of a loan instalment (those other than capital and interest) from
' the product's PagoCuota configuration, builds zeroed XML skeletons for recording a payment in
' accounting, and posts confirmation and accrual movements. Each charge reader uses the product
' document in XProductoO when it is set and otherwise fetches it. It then parses the XML text held
' in the PagoCuota attribute of its first RESPUESTA/row. actualizarConfirmacion and causarV2 both
' reserve a fund document number, replace the shared oDetalle with a fresh header plus value
' lines, and only then call procesar with the same command. Option Strict Off lets string
' attributes such as ACTIVO and APLICA be used directly as Boolean values, converted at run time.
Option Strict Off
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports PrisaDex
Imports ElraZo

Partial Public Class PRSTSM

    ''' <summary>
    ''' Returns the charges as attribute text, each pair preceded by a space, for example '
    ''' Seguro="1500" Aval="0"'. Active concepts are valued by calcularCuotaE without inserting, and
    ''' inactive ones still appear with 0. iCuota and dSaldoK are passed straight through, with -1
    ''' as their default.
    ''' </summary>
    Private Function getPagosCuota(Optional ByVal iCuota As Integer = -1, Optional ByVal dSaldoK As Double = -1) As String
        ' Concepts whose normalised name matches one of these names, ignoring case, are skipped by
        ' the loop below.
        Dim gsConceptosniiff As String = "Capital,Intereses,Interes"


        Dim o As New FRNLorrinix(gsIdLorrinix) '
        Dim sConceptos As String = ""

        Dim xDProductoE As New XmlDocument
        Dim xDProductoX As New XmlDocument
        Dim xNProducto As XmlNode

        Dim xDocDetalle = New XmlDocument

        Dim dTotalv As Decimal
        Dim sNomCF As String


        ' A product document already held in XProductoO avoids a fetch; otherwise it is loaded by
        ' Producto.
        If Me.XProductoO Is Nothing Then
            xDProductoE = o.empresa_DProductosxFondo(Me.Producto)
        Else
            xDProductoE = Me.XProductoO
        End If

        xNProducto = xDProductoE.SelectSingleNode("/RESPUESTA/row")
        ' PagoCuota holds a separate XML document as text and must parse. A missing row or a
        ' missing attribute raises an exception here.
        xDProductoX.LoadXml(xNProducto.Attributes("PagoCuota").InnerText())

        For Each xeCp As XmlNode In xDProductoX.SelectNodes("PGCUOTA/PCUOTA")
            dTotalv = 0

            ' The name is lowercased, trimmed and then given an upper-case first letter, so '
            ' SEGURO ' becomes 'Seguro'. An empty name makes First throw.
            sNomCF = xeCp.Attributes("NOMBRE").Value.ToLower.Trim
            sNomCF = sNomCF.First.ToString.ToUpper() + sNomCF.Substring(1)


            If gsConceptosniiff.ToUpper().Trim().Split(",").Contains(sNomCF.ToUpper().Trim()) = False Then

                ' ACTIVO is a string converted to Boolean at run time, so it must read True/False
                ' or a number. dTotalv was reset to 0 for this pass, so an inactive concept
                ' reports zero.
                If xeCp.Attributes("ACTIVO").Value() Then
                    dTotalv = calcularCuotaE(xeCp.Attributes("NOMBRE").Value, False, iCuota, dSaldoK)
                End If

                ' The Decimal is turned into text with the current culture's formatting, so the
                ' decimal separator follows that culture.
                sConceptos = sConceptos & " " & sNomCF & "=""" & dTotalv & """"

            End If


        Next

        Return sConceptos
    End Function

    ''' <summary>
    ''' Returns only the parsed PagoCuota document, using the same cached-or-fetched product lookup
    ''' as the charge readers.
    ''' </summary>
    Private Function getXMLPagosCuota() As XmlDocument
        Dim gsConceptosniiff As String = "Capital,Intereses,Interes"


        Dim o As New FRNLorrinix(gsIdLorrinix) '
        Dim sConceptos As String = ""

        Dim xDProductoE As New XmlDocument
        Dim xDProductoX As New XmlDocument
        Dim xNProducto As XmlNode

        Dim xDocDetalle = New XmlDocument

        If Me.XProductoO Is Nothing Then
            xDProductoE = o.empresa_DProductosxFondo(Me.Producto)
        Else
            xDProductoE = Me.XProductoO
        End If

        xNProducto = xDProductoE.SelectSingleNode("/RESPUESTA/row")
        xDProductoX.LoadXml(xNProducto.Attributes("PagoCuota").InnerText())

        Return xDProductoX
    End Function

    ''' <summary>
    ''' Sums the same active extra charges that getPagosCuota lists, but as a single Decimal, and
    ''' passes bInsert through to calcularCuotaE.
    ''' </summary>
    Private Function getDPagosCuota(Optional ByVal bInsert As Boolean = False, Optional ByVal iCuota As Integer = -1, Optional ByVal dSaldoK As Double = -1) As Decimal
        Dim o As New FRNLorrinix(gsIdLorrinix) '
        Dim gsConceptosniiff As String = "Capital,Intereses,Interes"

        Dim dTotal As Decimal = 0
        Dim xDProductoE As New XmlDocument
        Dim xDProductoX As New XmlDocument
        Dim xDocDetalle As New XmlDocument
        Dim xNProducto As XmlNode
        Dim sNomCF As String

        If Me.XProductoO Is Nothing Then
            xDProductoE = o.empresa_DProductosxFondo(Me.Producto)
        Else
            xDProductoE = Me.XProductoO
        End If

        xNProducto = xDProductoE.SelectSingleNode("/RESPUESTA/row")
        xDProductoX.LoadXml(xNProducto.Attributes("PagoCuota").InnerText())

        For Each xeCp As XmlNode In xDProductoX.SelectNodes("PGCUOTA/PCUOTA")
            sNomCF = xeCp.Attributes("NOMBRE").Value
            ' Unlike getPagosCuota, the name is not lowercased first; only its first letter is
            ' raised. The exclusion test below still works because it compares upper-cased,
            ' trimmed text.
            sNomCF = sNomCF.First.ToString().ToUpper + sNomCF.Substring(1)

            If gsConceptosniiff.ToUpper().Trim().Split(",").Contains(sNomCF.ToUpper().Trim()) = False Then
                If xeCp.Attributes("ACTIVO").Value() Then
                    dTotal = dTotal + calcularCuotaE(xeCp.Attributes("NOMBRE").Value, bInsert, iCuota, dSaldoK)
                End If
            End If
        Next

        Return dTotal
    End Function

    ''' <summary>
    ''' Obtiene el valor de la cuota de los conceptos que hacen parte del crédito. 
    ''' Se usa cuando se vende cartera.
    ''' </summary>
    Private Function getDPagosCuota(ByVal isVencido As Boolean, ByVal sFlags As String, ByVal oCmdEjecutar As SqlCommand) As Decimal
        ' Every concept starts as not counting. It contributes only when sFlags contains a FLAG
        ' with its NOMBRE, TIPO='CUOTA' and an APLICA that converts to True, so an empty sFlags
        ' yields 0.
        Dim gsConceptosniiff As String = "Capital,Intereses,Interes"

        Dim xDFlags As XmlDocument

        Dim o As New FRNLorrinix(gsIdLorrinix) '
        Dim dTotal As Decimal = 0
        Dim xDProductoE As New XmlDocument
        Dim xDProductoX As New XmlDocument
        Dim xDConceptosP As New XmlDocument
        Dim xNProducto As XmlNode
        Dim sNomCF As String
        Dim lEsCuota As Boolean


        ' Nothing compares equal to an empty string in Visual Basic, so both an empty and a
        ' missing sFlags leave xDFlags unset.
        If (sFlags <> "") Then
            xDFlags = New XmlDocument
            xDFlags.LoadXml(sFlags)
        End If

        If Me.XProductoO Is Nothing Then
            ' Uses the transactional variant so the product lookup runs on the caller's command.
            xDProductoE = o.empresa_DProductosxFondoTrx(Me.Producto, oCmdEjecutar)
        Else
            xDProductoE = Me.XProductoO
        End If

        xNProducto = xDProductoE.SelectSingleNode("/RESPUESTA/row")
        xDProductoX.LoadXml(xNProducto.Attributes("PagoCuota").InnerText())

        ' For an overdue loan the amounts come from the loan's stored concept balances rather than
        ' a fresh calculation. The raw XML is also kept in the class member sConceptosC.
        If isVencido Then
            xDConceptosP = CType(o.get_VConceptosPrestamo(IdPrestamo, oCmdEjecutar), XmlDocument)
            sConceptosC = xDConceptosP.OuterXml
        End If


        For Each xeCp As XmlNode In xDProductoX.SelectNodes("PGCUOTA/PCUOTA")
            sNomCF = xeCp.Attributes("NOMBRE").Value
            sNomCF = sNomCF.First.ToString().ToUpper + sNomCF.Substring(1)

            If gsConceptosniiff.ToUpper().Trim().Split(",").Contains(sNomCF.ToUpper().Trim()) = False Then
                lEsCuota = False

                If xDFlags IsNot Nothing Then
                    If xDFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xeCp.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']") IsNot Nothing Then
                        ' The same XPath is evaluated a second time to read APLICA, which is
                        ' converted to Boolean at run time.
                        lEsCuota = xDFlags.SelectSingleNode("FLAGS/FLAG[@NOMBRE='" + xeCp.Attributes("NOMBRE").Value + "' and @TIPO='CUOTA']").Attributes("APLICA").Value()
                    End If
                End If

                If lEsCuota AndAlso xeCp.Attributes("ACTIVO").Value() Then
                    Dim xeConfe As XmlNode
                    If isVencido Then
                        ' The stored row must match both NOMBRE and SIGLA. A concept with no such
                        ' row adds nothing; otherwise its SC attribute is added as the amount.
                        xeConfe = xDConceptosP.DocumentElement.SelectSingleNode("CONCEPTOSXFONDO[@NOMBRE='" + xeCp.Attributes("NOMBRE").Value + "' and @SIGLA='" + xeCp.Attributes("SIGLA").Value + "']")
                        If xeConfe IsNot Nothing Then
                            dTotal = dTotal + CDec(xeConfe.Attributes("SC").Value())
                        End If
                    Else
                        ' A loan that is not overdue recomputes the charge with the default
                        ' instalment and balance, without inserting.
                        dTotal = dTotal + calcularCuotaE(xeCp.Attributes("NOMBRE").Value, False, -1, -1)
                    End If
                End If
            End If
        Next

        Return dTotal
    End Function

    ''' <summary>
    ''' Builds a PAGO document with every total at '0', an empty Diario, the loan's document
    ''' identifiers as child elements and an empty TRXIngreso element.
    ''' </summary>
    Private Function crearXmlPagoContabilidadVto() As XmlDocument
        Dim xDocContabilidad As New XmlDocument
        Dim xContabilidad As String

        ' Values are concatenated without escaping, so the identifiers must hold no XML markup
        ' characters or LoadXml fails.
        xContabilidad = "<PAGO TotalC='0' TotalCCorriente='0' Capital='0' Interes='0' Aporte='0' Seguro='0' TotalSanciones='0' ValorMoraC='0' ValorMoraS='0' Diario=''>"

        xContabilidad = xContabilidad + "<NDoc>" + NDoc + "</NDoc>"
        xContabilidad = xContabilidad + "<NDocFondeador>" + NDocFondeador + "</NDocFondeador>"
        xContabilidad = xContabilidad + "<NDocPagaduria>" + NDocPagaduria + "</NDocPagaduria>"
        xContabilidad = xContabilidad + "<TDoc>" + TDoc + "</TDoc>"
        xContabilidad = xContabilidad + "<TDocFondeador>" + TDocFondeador + "</TDocFondeador>"
        xContabilidad = xContabilidad + "<TDocPagaduria>" + TDocPagaduria + "</TDocPagaduria>"
        xContabilidad = xContabilidad + "<IdPrestamo>" + IdPrestamo + "</IdPrestamo>"

        xContabilidad += "<TRXIngreso/></PAGO>"

        xDocContabilidad.LoadXml(xContabilidad)

        Return xDocContabilidad
    End Function

    ''' <summary>
    ''' Crea el XML del pago para contabilidad con la transacción indicada.
    ''' </summary>
    Private Function crearXmlPagoContabilidad(sTRX As String) As XmlDocument
        ' Uses the same layout as crearXmlPagoContabilidadVto plus Aval and the four ABC totals.
        ' sTRX is inserted as raw markup directly after the opening PAGO tag, so it must be empty
        ' or a well-formed fragment.
        Dim xDocContabilidad As New XmlDocument
        Dim xContabilidad As String

        xContabilidad = "<PAGO TotalC='0' TotalCCorriente='0' Capital='0' Interes='0' Aporte='0' Seguro='0' Aval='0' TotalSanciones='0' ValorMoraC='0' ValorMoraS='0' Diario='' CapitalABC='0' InteresABC='0' VentaABC='0' SFavorABC='0'>" + sTRX

        xContabilidad = xContabilidad + "<NDoc>" + NDoc + "</NDoc>"
        xContabilidad = xContabilidad + "<NDocFondeador>" + NDocFondeador + "</NDocFondeador>"
        xContabilidad = xContabilidad + "<NDocPagaduria>" + NDocPagaduria + "</NDocPagaduria>"
        xContabilidad = xContabilidad + "<TDoc>" + TDoc + "</TDoc>"
        xContabilidad = xContabilidad + "<TDocFondeador>" + TDocFondeador + "</TDocFondeador>"
        xContabilidad = xContabilidad + "<TDocPagaduria>" + TDocPagaduria + "</TDocPagaduria>"
        xContabilidad = xContabilidad + "<IdPrestamo>" + IdPrestamo + "</IdPrestamo>"

        xContabilidad += "<TRXIngreso/></PAGO>"

        xDocContabilidad.LoadXml(xContabilidad)

        Return xDocContabilidad
    End Function

    ''' <summary>
    ''' Creates an Ingreso element owned by xDocContabilidad but not attached to it, so the caller
    ''' must append it. Its attributes mirror the PAGO totals, with Memo in place of Diario, plus
    ''' CapitalFondo from sCapFondo and OperacionC fixed to PAGOCUOTA.
    ''' </summary>
    Private Function crearNodoPagoContabilidad(xDocContabilidad As XmlDocument, sCapFondo As String) As XmlNode
        Dim xeAtributo As XmlNode
        Dim xeNodo As XmlNode

        xeNodo = xDocContabilidad.CreateElement("Ingreso")

        xeAtributo = xDocContabilidad.CreateAttribute("TotalC")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("TotalCCorriente")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("Capital")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("Interes")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("Aporte")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("Seguro")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("Aval")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("TotalSanciones")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("ValorMoraC")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("ValorMoraS")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("Memo")
        xeAtributo.Value = ""
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("CapitalFondo")
        xeAtributo.Value = sCapFondo
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("VentaABC")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("CapitalABC")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("InteresABC")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("SFavorABC")
        xeAtributo.Value = "0"
        xeNodo.Attributes.Append(xeAtributo)

        xeAtributo = xDocContabilidad.CreateAttribute("OperacionC")
        xeAtributo.Value = "PAGOCUOTA"
        xeNodo.Attributes.Append(xeAtributo)

        Return xeNodo
    End Function

    ''' <summary>
    ''' Posts a confirmation document of type 5024 that records dFechaActualizacion as FConfirmacion
    ''' and sIdDiario as IdDiario for the loan, on oCmdEjecutar. The returned description is always
    ''' 'Confirmacion Actualizada'; only the ERROR element, copied from lError after procesar, shows
    ''' a failure.
    ''' </summary>
    Public Function actualizarConfirmacion(sIdDiario As String, lIddiario As Long, dFechaActualizacion As DateTime, oCmdEjecutar As SqlCommand, ByRef lError As Long) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Inicio")
        Dim xError As New XmlDocument

        Dim lNumDoc, lConsecType As Long

        Dim o As FRNLorrinix
        Dim sIdDocFondo As String = ""
        Dim sTipoDoctoC As String = "5024"
        o = New FRNLorrinix(Me.IdLorrinix)
        Dim xDocMain As New XmlDocument

        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Traer consecutivos encabezado de confirmacion Inicio")
        sIdDocFondo = o.get_CtivoFondo(sTipoDoctoC, oCmdEjecutar, lError)
        ' get_CtivoFondo returns 'type-number', so '3-1207' gives consecutive type 3 and document
        ' 1207. A value without '-' makes the second index throw.
        lConsecType = CType(sIdDocFondo.Split("-")(0), Long)
        lNumDoc = CType(sIdDocFondo.Split("-")(1), Long)
        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Traer consecutivos encabezado de confirmacion Fin")

        'Crear el encabezado
        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Crear detalle de credito")
        ' oDetalle is shared with causarV2 and procesar, so replacing it drops any detail lines
        ' built earlier on this instance.
        oDetalle = New ADetalle
        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Crear encabezado de causacion Inicio")
        oDetalle.addEValor(1, sTipoDoctoC, 0, 0, PRSTMSSALDOS.Cpagadas, "CONFIRMACIÓN", lIddiario, Me.IdPrestamo, lNumDoc, lConsecType)
        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Crear encabezado de causacion Fin")
        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Actualizar las fechas de confirmacion a " + dFechaActualizacion.ToString("yyyy/MM/dd"))
        oDetalle.addValor("FConfirmacion", "ACTUALIZACION", dFechaActualizacion, dFechaActualizacion, 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, 0, "")
        oDetalle.addValor("IdDiario", "ACTUALIZACION", sIdDiario, sIdDiario, 0, Me.IdPrestamo, Me.NDoc, Me.TDoc, 0, "")
        ' procesar is called only after the header and both value lines are in oDetalle.
        procesar(sTipoDoctoC, lIddiario, oCmdEjecutar, lError, True, True, "", "", Nothing, False)
        xError.LoadXml("<RESPUESTA><ERROR>" & lError & "</ERROR><DESCRIPCION>Confirmacion Actualizada</DESCRIPCION></RESPUESTA>")
        Trace.we7Trace.GetInstance.escribir(0, "actualizarConfirmacion()", "Fin")
        Return xError
    End Function

    ''' <summary>
    ''' Simulates the remaining amortisation from the capital balance, using the current instalment
    ''' and a per-period rate of Interes percent, and counts instalments until the balance is
    ''' cleared. Example: with balance 10000, rate 1 and instalment 3000, the balance goes 7100,
    ''' 4171, 1213. The next capital part is 2987.87, which exceeds 1213, so 4 is returned. A
    ''' balance of zero or less returns 0.
    ''' </summary>
    Public Function getCuotasPendientes() As Integer
        Dim saldo As Decimal = CType(Me.PRSTMSSALDOS.SaldoCapital, Decimal)

        Dim dIntereses As Decimal = 0
        ' If the balance left after an instalment lies strictly between -1000 and 1000, that
        ' instalment is counted as the last one.
        Dim limInferiorP As Decimal = 1000
        Dim veces As Integer

        Dim dValCuota As Decimal = Me.ValorCuotaCorriente
        veces = 0


        Try

            Do While saldo > 0

                'calculo la cuota normal
                dIntereses = saldo * (Me.Interes / 100)
                If ((saldo - (dValCuota - dIntereses)) < limInferiorP AndAlso (saldo - (dValCuota - dIntereses)) > -limInferiorP) Then
                    saldo = 0
                    veces = veces + 1
                Else
                    If (saldo < (dValCuota - dIntereses)) Then
                        saldo = 0
                        veces = veces + 1
                    Else
                        ' A capital part that rounds to zero or less means interest takes the
                        ' whole instalment, and the balance would never fall.
                        If Math.Round(dValCuota - dIntereses, 0) <= 0 Then
                            Throw New Exception("Hay datos del crédito errados.")
                        End If
                        ' The rounded capital part is subtracted, while the two checks above use
                        ' the unrounded value.
                        saldo = saldo - Math.Round(dValCuota - dIntereses, 0)
                        veces = veces + 1
                    End If

                End If

            Loop
        Catch ex As Exception
            ' Any failure inside the loop, including arithmetic overflow, is reported with the
            ' same generic message, and the original exception is not kept.
            Throw New Exception("Hay datos del crédito errados.")
        End Try

        Return veces
    End Function

    ''' <summary>
    ''' Accrues one more instalment (document type 5005) when dFechaPago falls in or after the month
    ''' of the next unaccrued instalment, and otherwise returns error 1000. On the accrual path the
    ''' returned ERROR is always 0; the outcome of procesar is only in lError.
    ''' </summary>
    Public Function causarV2(lIddiario As Long, dFechaPago As DateTime, oCmdEjecutar As SqlCommand, ByRef lError As Long) As XmlDocument
        Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Inicio")
        Dim lNumDoc, lConsecType As Long
        Dim iCuotas As Integer
        Dim dValCuota, dCapital As Decimal
        Dim numCuotas As Integer
        Dim numCuotasCausadas As Integer
        Dim o As FRNLorrinix
        Dim sConceptosC As String
        Dim sIdDocFondo As String = ""
        Dim sTError As String
        Dim sResult As String
        Dim sTipoDoctoC As String = "5005"
        o = New FRNLorrinix(Me.IdLorrinix)
        Dim xError As New XmlDocument
        Dim xDocMain As New XmlDocument
        Dim xDocConceptos As New XmlDocument
        Dim xDRecibos As New XmlDocument
        Dim xDocDetalle As New XmlDocument
        Dim xDocResultado As New XmlDocument
        numCuotas = 0
        ' numCuotas holds the paid instalments and is used only for the end-date estimate.
        ' numCuotasCausadas sets the base month for the date check below.
        numCuotas = Me.PRSTMSSALDOS.Cpagadas
        numCuotasCausadas = Me.PRSTMSSALDOS.Ccausadas
        Dim nodo As XmlNode
        Dim xDError As New XmlDocument

        sResult = "<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Causacion Exitosa</DESCRIPCION></RESPUESTA>"
        ' DateDiff with DateInterval.Month counts calendar-month boundaries, not elapsed days,
        ' so Jan 31 to Feb 1 counts as one. Example: start Jan 15 with two instalments booked
        ' gives a base of Mar 15; a payment date in March or later (diff 0 or more) is booked,
        ' one in February (diff -1) is refused with error 1000.
        If DateDiff(DateInterval.Month, CType(Me.FechaInicial.AddMonths(numCuotasCausadas), DateTime), CType(dFechaPago, DateTime)) >= 0 Then
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Inicia causacion de cuota")

            sConceptosC = "<CONCEPTOS>"

            'Traer el consecutivo del FONDO donde se va a hacer la causacion - CAUSACIÓN DE CRÉDITO
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Traer consecutivos encabezado de causacion Inicio")
            sIdDocFondo = o.get_CtivoFondo(sTipoDoctoC, oCmdEjecutar, lError)
            lConsecType = CType(sIdDocFondo.Split("-")(0), Long)
            lNumDoc = CType(sIdDocFondo.Split("-")(1), Long)
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Traer consecutivos encabezado de causacion Fin")

            'Crear el encabezado
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Crear detalle de credito")
            oDetalle = New ADetalle
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Crear encabezado de causacion Inicio")
            ' The header carries the paid instalment count, not the accrued one.
            oDetalle.addEValor(1, sTipoDoctoC, 0, 0, PRSTMSSALDOS.Cpagadas, "CAUSACION", lIddiario, Me.IdPrestamo, lNumDoc, lConsecType)
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Crear encabezado de causacion Fin")

            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Aumentar cuotas causadas Ccausadas actual =" & PRSTMSSALDOS.Ccausadas & " Ccausadas final = " & PRSTMSSALDOS.Ccausadas + 1)

            ' The in-memory counter is raised and a matching Ccausadas detail line with 1 under
            ' operation DB is queued. A second call on the same instance therefore tests against
            ' the following month.
            PRSTMSSALDOS.Ccausadas += 1
            oDetalle.addValor("Ccausadas", "DB", 1, "", 1, Me.IdPrestamo, Me.NDoc, Me.TDoc, 0, "")

            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Validar si aplica el corte aplica maduradas")


            ' Building this log text calls getCuotasPendientes. Invalid loan data therefore throws
            ' here, before procesar runs and after Ccausadas has already been raised in memory.
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "Fecha Estimada Fin Crédito = " & FechaInicial.AddMonths(numCuotas + getCuotasPendientes()).ToString("yyyy/MM/dd") & " Fecha de causacion = " & dFechaPago.ToString("yyyy/MM/dd"))

            ' The local sConceptosC hides the class member that getDPagosCuota fills, so procesar
            ' receives an empty CONCEPTOS element.
            sConceptosC += "</CONCEPTOS>"

            Me.procesar(sTipoDoctoC, lIddiario, oCmdEjecutar, lError, True, True, sConceptosC, "", Nothing, False)
        Else
            ' On this path no consecutive is reserved, and oDetalle and Ccausadas are left
            ' unchanged.
            sResult = "<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>La cuota no pertenece al mes de Causación.</DESCRIPCION></RESPUESTA>"
            Trace.we7Trace.GetInstance.escribir(0, "causarV2()", "La cuota no pertenece al mes de Causación.")
        End If

        Try

            ' sResult is always one of the fixed strings above. The catch builds an error 1000
            ' document from the exception message.
            xDError.LoadXml(sResult)
        Catch ex As System.Exception
            xDError.LoadXml("<RESPUESTA><ERROR>1000</ERROR><DESCRIPCION>Error " & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Exit Try
        End Try

        Trace.we7Trace.GetInstance.escribir(0, "causar()", "Fin")
        Return xDError

    End Function

End Class
