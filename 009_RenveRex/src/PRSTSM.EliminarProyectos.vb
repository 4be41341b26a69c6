' Deletes or re-registers the current loan's causation, purchase, sale and endorsement projections
' through an FRNKatios instance, and builds the list of sold titles with their purchase values.
' Each delete method first registers the change, or adds the endorsement. It runs the detail
' delete only when that step reports success. It then returns the resulting entity as an
' XmlDocument, serialized through an in-memory XmlSerializer round trip. Every method uses this
' instance's gsIdKatios; all but registrarCambioCompra also pass IdPrestamo. getTitulosCompra also
' reads the loan's rate, term, capital and instalment value.
Imports PrisaDex
Imports ElraZo
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Management

Partial Public Class PRSTSM

#Region "variables ok"
#End Region

#Region "Properties ok"
#End Region

#Region "Metodos Conviertemiento entidad <--> xml"
    ''' <summary>
    ''' ioProyecto is ByRef and is reassigned to the detail-delete result, so the caller's variable
    ''' and the returned XML describe the same entity. With no As clause the function returns
    ''' Object, holding an XmlDocument.
    ''' </summary>
    Public Function eliminarProyEndosoDetalle(ByRef ioProyecto As ProyEndoso, sConexion As String)
        Dim ofrn As New FRNKatios(gsIdKatios)
        Dim loError, loTitulos As XmlDocument
        Dim lsError As String
        Dim serializador As XmlSerializer


        loError = New XmlDocument
        loTitulos = New XmlDocument

        Dim oAddProyEndoso = New XmlDocument
        oAddProyEndoso = ofrn.addProyEndoso(ioProyecto)

        ' The response must contain a RESPUESTA/ERROR node. Its text is compared with 0 by
        ' late-bound conversion, and any other value skips the delete, so the unchanged input is
        ' serialized.
        If oAddProyEndoso.SelectSingleNode("RESPUESTA/ERROR").InnerText = 0 Then
            ioProyecto = ofrn.eliminarProyEndosoDetalle(ioProyecto.Ctivo, Me.IdPrestamo)
        End If

        Dim loRet As XmlDocument = New XmlDocument
        serializador = New XmlSerializer(GetType(ProyEndoso))

        ' The stream is rewound to position 0 after serializing so that Load reads the document
        ' from its start; the other methods repeat this round trip.
        Using dt As New MemoryStream
            serializador.Serialize(dt, ioProyecto)
            dt.Flush()

            dt.Seek(0, SeekOrigin.Begin)

            loRet.Load(dt)
        End Using

        Return loRet
    End Function

    Public Function eliminarProyCausar(ByRef ioProyecto As ProyCausar, sConexion As String)
        Dim ofrn As New FRNKatios(gsIdKatios)
        Dim loError, loTitulos As XmlDocument
        Dim lsError As String
        Dim lodPTitulos As List(Of DPTitulos)
        Dim serializador As XmlSerializer

        loError = New XmlDocument
        loTitulos = New XmlDocument
        lodPTitulos = New List(Of DPTitulos)
        Dim oCompraDetalle As New ProyCompraDetalle
        ' A Ctivo of "-1" in the registration result skips the detail delete, and that result is
        ' returned as is. ioProyecto is not reassigned here, so the outcome reaches the caller
        ' only through the returned XML.
        Dim oProyCausar As ProyCausar = ofrn.registrar_CambioProYCausar(ioProyecto)
        If oProyCausar.Ctivo <> "-1" Then
            oProyCausar = ofrn.eliminarProYCausarDetalle(oProyCausar, Me.IdPrestamo)
        End If

        Dim loRet As XmlDocument = New XmlDocument
        serializador = New XmlSerializer(GetType(ProyCausar))

        Using dt As New MemoryStream
            serializador.Serialize(dt, oProyCausar)
            dt.Flush()

            dt.Seek(0, SeekOrigin.Begin)

            loRet.Load(dt)
        End Using

        Return loRet
    End Function
    Public Function eliminarProyCompra(ByRef ioProyecto As ProyCompra, sConexion As String)
        Dim ofrn As New FRNKatios(gsIdKatios)
        Dim loError, loTitulos As XmlDocument
        Dim lsError As String
        Dim lodPTitulos As List(Of DPTitulos)
        Dim serializador As XmlSerializer

        loError = New XmlDocument
        loTitulos = New XmlDocument
        lodPTitulos = New List(Of DPTitulos)
        Dim oCompraDetalle As New ProyCompraDetalle
        ' This uses the same register-then-delete sequence as the causation case, through the V3
        ' purchase calls.
        Dim oProyCompra As ProyCompra = ofrn.registrar_CambioProYCompraV3(ioProyecto)
        If oProyCompra.Ctivo <> "-1" Then
            oProyCompra = ofrn.eliminarProYComprasDetalleV3(oProyCompra, Me.IdPrestamo)
        End If

        Dim loRet As XmlDocument = New XmlDocument
        serializador = New XmlSerializer(GetType(ProyCompra))

        Using dt As New MemoryStream
            serializador.Serialize(dt, oProyCompra)
            dt.Flush()

            dt.Seek(0, SeekOrigin.Begin)

            loRet.Load(dt)
        End Using

        Return loRet
    End Function

    Public Function eliminarProyVenta(ByRef ioProyecto As ProyVentas, sConexion As String)
        Dim ofrn As New FRNKatios(gsIdKatios)
        Dim loError, loTitulos As XmlDocument
        Dim lsError As String
        Dim lodPTitulos As List(Of DPTitulos)
        Dim serializador As XmlSerializer

        loError = New XmlDocument
        loTitulos = New XmlDocument
        lodPTitulos = New List(Of DPTitulos)
        Dim oVentaDetalle As New ProyVentasDetalle
        ' This is the same sequence for sales, through the V3 sale calls; a "-1" Ctivo again
        ' returns the registration result unchanged.
        Dim oProyVentas As ProyVentas = ofrn.registrar_CambioProYVentasV3(ioProyecto)
        If oProyVentas.Ctivo <> "-1" Then
            oProyVentas = ofrn.eliminarProYVentasDetalleV3(oProyVentas, Me.IdPrestamo)
        End If

        Dim loRet As XmlDocument = New XmlDocument
        serializador = New XmlSerializer(GetType(ProyVentas))

        Using dt As New MemoryStream
            serializador.Serialize(dt, oProyVentas)
            dt.Flush()

            dt.Seek(0, SeekOrigin.Begin)

            loRet.Load(dt)
        End Using

        Return loRet
    End Function

    Public Sub registrarCambioCompra(ioProyCompra As ProyCompra)
        Dim ofrn As New FRNKatios(gsIdKatios)
        Dim oProyCompra As ProyCompra = ofrn.registrar_CambioProYCompraV3(ioProyCompra)
        If oProyCompra.Ctivo <> "-1" Then
            ' Only the first detail item of the input is registered, with the current user and
            ' document type, so Detalle needs at least one element. The result goes into the local
            ' copy and is not returned.
            oProyCompra.Detalle(0) = ofrn.registrar_CambioProYComprasDetalleV3(ioProyCompra.Detalle(0), ofrn.UsuarioActual, ofrn.TDocUsuarioActual)
        End If
    End Sub
    ''' <summary>
    ''' Builds a TITULOS document from the loan's VentaDetalle rows whose TipoF is "F". Each title
    ''' gets its capital and interest split and a purchase value discounted from FechaCompra. Root
    ''' attributes carry the summed purchase and negotiated values. Any exception makes the whole
    ''' call return Nothing.
    ''' </summary>
    Public Function getTitulosCompra(xDatos As XmlDocument) As XmlDocument
        Try
            Dim oFrn As New FRNKatios(gsIdKatios)


            Dim xmlDoc As XmlDocument
            Dim xmlDato As XmlDocument
            Dim _valorcompra As Double
            Dim serializador As XmlSerializer
            Dim consecutivoAltern As List(Of DPTitulos)
            Dim oDPT As DPTitulos
            Dim FechaCompra As Date
            Dim xConsecCuota As Integer
            Dim _valornegociado As Double
            Dim xValorItem As Decimal
            Dim xTasaCompra As Double
            Dim xAnualidad As Double

            xmlDato = New XmlDocument()

            xmlDoc = New XmlDocument

            consecutivoAltern = New List(Of DPTitulos)
            _valorcompra = 0
            xTasaCompra = 0
            xAnualidad = 0
            xConsecCuota = 1
            _valornegociado = 0
            ' If FechaCompra is missing or not a date, today's date is used instead.
            If Not xDatos.SelectSingleNode("RESPUESTA/FechaCompra") Is Nothing AndAlso IsDate(xDatos.SelectSingleNode("RESPUESTA/FechaCompra").InnerText) Then
                FechaCompra = CDate(xDatos.SelectSingleNode("RESPUESTA/FechaCompra").InnerText)
            Else
                FechaCompra = Now().Date
            End If

            ' If Tasa or Anualidad is absent, it stays 0. Their text is converted implicitly, so
            ' non-numeric text throws and the method returns Nothing.
            If Not xDatos.SelectSingleNode("RESPUESTA/Tasa") Is Nothing Then
                xTasaCompra = xDatos.SelectSingleNode("RESPUESTA/Tasa").InnerText
            End If
            If Not xDatos.SelectSingleNode("RESPUESTA/Anualidad") Is Nothing Then
                xAnualidad = xDatos.SelectSingleNode("RESPUESTA/Anualidad").InnerText
            End If
            xmlDato = oFrn.get_VentaDetallexIdPrestamo(Me.IdPrestamo, "", "")
            Dim xFechaCuota As Date
            xFechaCuota = FechaCompra
            ' Every VentaDetalle node needs a TipoF attribute, since it is read without a null
            ' check. Only "F" rows become titles.
            For Each xNodo As XmlNode In xmlDato.SelectNodes("/RESPUESTA/VentaDetalle")
                If xNodo.Attributes("TipoF").InnerText = "F" Then
                    oDPT = New DPTitulos
                    If Not xNodo.Attributes("Cuota") Is Nothing Then oDPT.Cuota = xNodo.Attributes("Cuota").InnerText
                    If Not xNodo.Attributes("NoDocumento") Is Nothing Then oDPT.NoCheque = xNodo.Attributes("NoDocumento").InnerText
                    If Not xNodo.Attributes("FechaVencimiento") Is Nothing Then oDPT.FVencimiento = xNodo.Attributes("FechaVencimiento").InnerText
                    If Not xNodo.Attributes("Banco") Is Nothing Then oDPT.Banco = xNodo.Attributes("Banco").InnerText
                    If Not xNodo.Attributes("CodBanco") Is Nothing Then oDPT.CodBanco = xNodo.Attributes("CodBanco").InnerText
                    If Not xNodo.Attributes("CuentaBancaria") Is Nothing Then oDPT.CuentaB = xNodo.Attributes("CuentaBancaria").InnerText
                    If Not xNodo.Attributes("ValorNegociacion") Is Nothing Then oDPT.VNegociado = xNodo.Attributes("ValorNegociacion").InnerText
                    If Not xNodo.Attributes("ValorTitulo") Is Nothing Then oDPT.ValorTitulo = xNodo.Attributes("ValorTitulo").InnerText
                    If Not xNodo.Attributes("TipoF") Is Nothing Then oDPT.TipoF = xNodo.Attributes("TipoF").InnerText
                    If Not xNodo.Attributes("CapitalAlVencimiento") Is Nothing Then oDPT.CapitalVencimiento = xNodo.Attributes("CapitalAlVencimiento").InnerText
                    ' This is the capital part of this Cuota: the fixed payment over the whole
                    ' term, discounted over the Plazo - Cuota + 1 periods left. The two -1 factors
                    ' cancel. Example: Interes 1, Plazo 12, capital 12000 gives a payment of about
                    ' 1066.19, so Cuota 1 gives about 946.19 and Cuota 12 about 1055.63; the twelve
                    ' add up to 12000.
                    oDPT.AbonoK = PV(Me.Interes / 100, Me.Plazo - oDPT.Cuota + 1, 0, Pmt(Me.Interes / 100, Me.Plazo, Math.Round(Me.CapitalInicial, oloParametros.Decimales)) * -1 * -1)
                    ' The interest part is whatever of the title's value is not capital. Example:
                    ' ValorTitulo 1066.19 with AbonoK 946.19 gives InteresKI 120.
                    oDPT.InteresKI = oDPT.ValorTitulo - oDPT.AbonoK
                    _valornegociado += oDPT.VNegociado

                    ' The first "F" row is dated FechaCompra itself, so it gets 0 days; the k-th
                    ' gets FechaCompra plus k-1 months. The step counts accepted rows, not the
                    ' Cuota attribute.
                    oDPT.DiasCompra = DateDiff(DateInterval.Day, FechaCompra, xFechaCuota)
                    Try
                        ' This discounts ValorCuotaTotal, not ValorTitulo, over
                        ' DiasCompra/Anualidad periods at Tasa, then rounds to whole units.
                        ' Example: 1000 at Tasa 0.12 over 360 days with Anualidad 360 gives about
                        ' 892.86, rounded to 893; 0 days gives 1000. If the calculation throws,
                        ' VCompra is set to 0 and that title is left out of the total.
                        xValorItem = Math.Round(PV((xTasaCompra), oDPT.DiasCompra / xAnualidad, 0, Math.Round(ValorCuotaTotal, oloParametros.Decimales)) * -1, 0)
                        _valorcompra += xValorItem
                        oDPT.VCompra = xValorItem
                    Catch ex As Exception
                        oDPT.VCompra = 0
                    End Try

                    oDPT.Vendido = True
                    ' The next title's date is computed from FechaCompra, not from the previous
                    ' date. This keeps month-end handling of AddMonths from drifting.
                    xFechaCuota = FechaCompra.AddMonths(xConsecCuota)
                    xConsecCuota += 1
                    consecutivoAltern.Add(oDPT)
                End If
            Next
            Dim docconsec As XmlDocument = New XmlDocument
            serializador = New XmlSerializer(GetType(List(Of DPTitulos)))
            Using dt As New MemoryStream
                serializador.Serialize(dt, consecutivoAltern)
                dt.Flush()
                dt.Seek(0, SeekOrigin.Begin)
                docconsec.Load(dt)
            End Using
            ' The serialized list's root is replaced by TITULOS, keeping its child elements. The
            ' totals are written with the current culture's number format. An empty list yields a
            ' TITULOS element with both totals 0.
            docconsec.LoadXml("<TITULOS ValorCompra='" & _valorcompra & "' ValorNegociado='" & _valornegociado & "'>" & docconsec.DocumentElement.InnerXml & "</TITULOS>")

            Return docconsec
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
End Class
