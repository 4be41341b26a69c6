Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.SqlClient
Partial Public Class PRSTSM

#Region "PROPIEDADES"


#End Region


#Region "VENTAS"
    Private Sub add_ReVenta(ByVal oCmdEjecutar As SqlCommand, ByVal gsConexion As String, ByVal ioProyectoVenta As PrisaDex.ProyVentasDetalle, ByVal oProyectoVentaP As PrisaDex.ProyVentas, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "")
        Dim sNumLote As String

        Dim oStorage As New GSQL(gsConexion)
        Dim oParam As New SqlParameter

        Try
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.Parameters.Clear()

            oCmdEjecutar.CommandText = "ADD_VentaEncabezado"

            oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParam.Value = gsIdKatios

            oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
            oParam.Value = IdPrestamo

            oParam = oCmdEjecutar.Parameters.Add("@IdCuenta", SqlDbType.BigInt)
            oParam.Value = CInt(sNumLote)

            oParam = oCmdEjecutar.Parameters.Add("@FCompra", SqlDbType.DateTime)
            oParam.Value = Now.Date

            oParam = oCmdEjecutar.Parameters.Add("@FPPago", SqlDbType.DateTime)
            oParam.Value = ioProyectoVenta.FPPago

            oParam = oCmdEjecutar.Parameters.Add("@Tasa", SqlDbType.Float)
            oParam.Value = ioProyectoVenta.VendidoInteres * 100

            oParam = oCmdEjecutar.Parameters.Add("@XMil", SqlDbType.Bit)
            oParam.Value = ioProyectoVenta.TotalXMilV

            oParam = oCmdEjecutar.Parameters.Add("@FondoR", SqlDbType.Float)
            oParam.Value = ioProyectoVenta.FReserva2 * 100

            oParam = oCmdEjecutar.Parameters.Add("@TDocF", SqlDbType.VarChar)
            oParam.Value = ioProyectoVenta.TDocF

            oParam = oCmdEjecutar.Parameters.Add("@NDocF", SqlDbType.VarChar)
            oParam.Value = ioProyectoVenta.NDocF

            oParam = oCmdEjecutar.Parameters.Add("@ValorNegociacion", SqlDbType.Float)
            oParam.Value = ioProyectoVenta.VNegociadoV

            oParam = oCmdEjecutar.Parameters.Add("@ValorFondoR", SqlDbType.Float)
            oParam.Value = ioProyectoVenta.FReserva

            oParam = oCmdEjecutar.Parameters.Add("@ValorCostos", SqlDbType.Float)
            oParam.Value = 0

            oParam = oCmdEjecutar.Parameters.Add("@ValorIngreso", SqlDbType.Float)
            oParam.Value = ioProyectoVenta.ValorCuota

            oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.BigInt)
            oParam.Value = IdDiario

            oParam = oCmdEjecutar.Parameters.Add("@Metodologia", SqlDbType.VarChar)
            oParam.Value = oProyectoVentaP.Metodologia

            oParam = oCmdEjecutar.Parameters.Add("@MetodologiaCont", SqlDbType.VarChar)
            If oProyectoVentaP.MetodologiaCont Is Nothing OrElse oProyectoVentaP.MetodologiaCont.Trim.Equals(String.Empty) Then oProyectoVentaP.MetodologiaCont = "0"
            oParam.Value = oProyectoVentaP.MetodologiaCont

            oParam = oCmdEjecutar.Parameters.Add("@MetodologiaPago", SqlDbType.VarChar)
            If oProyectoVentaP.MetodologiaPago Is Nothing OrElse oProyectoVentaP.MetodologiaPago.Trim.Equals(String.Empty) Then oProyectoVentaP.MetodologiaPago = "0"
            oParam.Value = oProyectoVentaP.MetodologiaPago

            oParam = oCmdEjecutar.Parameters.Add("@CuentaIndemn", SqlDbType.VarChar)
            If oProyectoVentaP.CuentaIndemn Is Nothing OrElse oProyectoVentaP.CuentaIndemn.Trim.Equals(String.Empty) Then oProyectoVentaP.CuentaIndemn = "0"
            oParam.Value = oProyectoVentaP.CuentaIndemn

            oParam = oCmdEjecutar.Parameters.Add("@CuotaTotal", SqlDbType.VarChar)
            If oProyectoVentaP.CuotaTotal Is Nothing OrElse oProyectoVentaP.CuotaTotal.Trim.Equals(String.Empty) Then oProyectoVentaP.CuotaTotal = "NULL"
            oParam.Value = oProyectoVentaP.CuotaTotal

            oStorage.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)


            If lError = 0 Then
                Dim lisTitulo As New List(Of DPTitulos)
                Dim Serializador As New XmlSerializer(lisTitulo.[GetType]())
                Dim aSR As New StringReader(ioProyectoVenta.XMLTrx.Replace("<TITULOS>", "<?xml version='1.0' ?> <ArrayOfDPTitulos xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema'>'").Replace("</TITULOS>", "</ArrayOfDPTitulos>"))
                Dim aXR As New XmlTextReader(aSR)
                aXR.XmlResolver = Nothing
                lisTitulo = Serializador.Deserialize(aXR)

                For Each oTitulo As DPTitulos In lisTitulo
                    lError = 0
                    oCmdEjecutar.CommandType = CommandType.StoredProcedure
                    oCmdEjecutar.Parameters.Clear()

                    oCmdEjecutar.CommandText = "SP_UPDVentaDetalleReVenta"

                    oParam = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                    oParam.Value = gsIdKatios

                    oParam = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.BigInt)
                    oParam.Value = IdPrestamo

                    oParam = oCmdEjecutar.Parameters.Add("@ValorNegociacion", SqlDbType.Float)
                    oParam.Value = oTitulo.VDesembolso

                    oParam = oCmdEjecutar.Parameters.Add("@Cuota", SqlDbType.Int)
                    oParam.Value = oTitulo.Cuota

                    oStorage.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)
                    If Not lError = 0 Then Exit Sub

                Next
            End If


        Catch ex As Exception
            lError = 4000
            dError = ex.Message
        End Try

    End Sub

    Public Function addContabilidad(ByVal I As Integer, ByVal Naturaleza As String, ByVal IdCuenta As Long, ByVal Valor As Decimal, _
                                    ByVal TDocTercero As String, ByVal NDocTercero As String, ByVal IDProducto As String, ByVal sCuentaContable As String, _
                                    ByVal sClasificacion As String, ByVal sNombreCuenta As String, Optional ByVal Memo As String = "") As String
        Dim Debito As Double = 0
        Dim Credito As Double = 0
        If Naturaleza = "DB" Then
            Debito = Valor
        Else
            Credito = Valor
        End If
        Return "<CATEGORIAS Id=""" & I & """ Operacion=""" & System.Security.SecurityElement.Escape(Naturaleza) & """ Categoria=""" & IdCuenta & """ Memo=""" & System.Security.SecurityElement.Escape(Memo) & """ Debito=""" & Debito & """ Credito=""" & Credito & """ Valor=""" & Valor & """ TDocT=""" & System.Security.SecurityElement.Escape(TDocTercero) & """ NDocT=""" & System.Security.SecurityElement.Escape(NDocTercero) & """ IDProducto=""" & System.Security.SecurityElement.Escape(IDProducto) & """ Clasificacion=""" & System.Security.SecurityElement.Escape(sClasificacion) & """ CuentaContable=""" & System.Security.SecurityElement.Escape(sCuentaContable) & """ NombreCuenta=""" & System.Security.SecurityElement.Escape(sNombreCuenta) & """ ></CATEGORIAS>"
    End Function

    Public Function AjusteVenta(ByVal Fecha As Date, ByVal tasa As Decimal, ByVal proyecto As String) As XmlDocument
        Dim ajusteg As New XmlDocument
        Dim cont As Integer
        Dim Fechaprima As Date
        Dim pspreadAnt As Double
        Dim nuevoSpread As Double
        Dim oFRNK As New FRNKatios(gsIdKatios)
        gxVenta = New XmlDocument
        gxVenta = oFRNK.get_VentaPrestamo(IdPrestamo, proyecto)
        If gxVenta.OuterXml = "" Then
            ajusteg.LoadXml("<RESPUESTA><ERROR> -1 </ERROR><DESCRIPCION>LA LIBRANZA NO ESTA VENDIDA</DESCRIPCION> </RESPUESTA>")
            Return ajusteg
        End If
        Dim xmlspreadR As New XmlDocument
        Dim flujos As New XmlDocument
        Dim xmlSpreadProyecto As New XmlDocument
        xmlSpreadProyecto = oFRNK.get_SpreadRetenidoxProyecto(IdPrestamo, proyecto)
        flujos.LoadXml("<CATEGORIAS></CATEGORIAS>")
        Dim Respuesta As String
        Dim idCuenta As String = gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("CuentaOrden").Value
        Dim DTFAnt As Decimal
        Dim DTFactual As String = oFRNK.venta_DTFAjusteAnterior(IdPrestamo, idCuenta)
        If IsNumeric(DTFactual) Then
            DTFAnt = CDec(DTFactual)
        Else
            DTFAnt = CDbl(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("Tasa").Value)
        End If

        Dim cuotasVenta As New XmlDocument
        oFestivos = oFRNK.get_Festivos
        Dim vActual As Decimal = Me.valorAldia(Fecha, tasa, cont, proyecto)
        Me.valorTotalFlujos(Fecha, tasa, cont, proyecto, cuotasVenta)
        Dim vanterior As Decimal = Me.valorAldia(Fecha, DTFAnt, cont, proyecto)

        Dim xspread As New XmlDocument
        xspread = oFRNK.get_SpreadRetenidoxProyecto(IdPrestamo, proyecto)
        If xspread.SelectSingleNode("RESPUESTA/SpreadRetenido/@Fecha") IsNot Nothing Then
            For Each oNodo As XmlNode In xspread.SelectNodes("RESPUESTA/SpreadRetenido")
                Fechaprima = oNodo.Attributes("Fecha").Value
                If Not Fechaprima = CDate(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("FCompra").Value) Then
                    pspreadAnt = oNodo.Attributes("Valor").Value
                    Exit For
                End If
            Next
            If Fecha < Fechaprima Then
                nuevoSpread = valorAldia(Fechaprima, tasa, 0, proyecto) - valorAldia(Fechaprima, DTFAnt, 0, proyecto)
                oFRNK.ejecutarQueryGenerico("UPDATE SPREADRETENIDO SET VALOR=" & (pspreadAnt + nuevoSpread).ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE IDPRESTAMO='" & IdPrestamo.Replace("'", "''") & "' AND PROYECTO='" & proyecto.Replace("'", "''") & "' AND FECHA='" & Fechaprima.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'", "1", "0")
            End If
        End If
        Respuesta = "<RESPUESTA>"
        Respuesta &= "<AJUSTE Fecha='" & Fecha & "' "
        Respuesta &= "IdPrestamo='" & IdPrestamo & "' "
        Respuesta &= "IdCuenta='" & idCuenta & "' "
        Respuesta &= "VActual='" & vActual & "' "
        Respuesta &= "VAnterior='" & vanterior & "' "
        Respuesta &= "DTF='" & tasa & "' "
        Respuesta &= "Cuota='" & cont & "' "
        Respuesta &= "NdocF='" & gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value & "' "
        Respuesta &= "TdocF='" & gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value & "' "
        Respuesta &= "AAnticipado='" & vActual - vanterior - nuevoSpread & "' "
        Respuesta &= "ARetenido='" & nuevoSpread & "'  />"
        Respuesta &= "</RESPUESTA>"
        ajusteg = oFRNK.insertAjusteVenta(Respuesta, cuotasVenta.OuterXml)

        Return ajusteg
    End Function
    Public Function Reverso_AjusteVenta(Fecha As Date, idProyecto As String) As XmlDocument
        Dim cont As Integer
        Dim ajuste As New XmlDocument
        Dim oFRNK As New FRNKatios(gsIdKatios)
        gxVenta = oFRNK.get_VentaPrestamo(IdPrestamo, idProyecto)
        If gxVenta.OuterXml = "" Then
            ajuste.LoadXml("<RESPUESTA><ERROR> -1 </ERROR><DESCRIPCION>LA LIBRANZA NO ESTA VENDIDA</DESCRIPCION> </RESPUESTA>")
            Return ajuste
        End If

        Dim xmlDTF As New XmlDocument
        Dim xmlAjuste As New XmlDocument
        xmlAjuste.LoadXml("<CATEGORIAS></CATEGORIAS>")

        Dim DTFAnterior As String
        Dim idCuenta As String
        DTFAnterior = oFRNK.venta_DTFAjusteAnterior(IdPrestamo, idCuenta)
        If IsNumeric(DTFAnterior) Then
            xmlAjuste.LoadXml("<RESPUESTA><ERROR>10</ERROR> <DESCRIPCION>No se puede reversar el ajuste debido a que tiene ajustes en la fecha</DESCRIPCION></RESPUESTA>")
            Return xmlAjuste
        End If
        idCuenta = gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("CuentaOrden").Value
        DTFAnterior = oFRNK.venta_DTFAjusteAnterior(IdPrestamo, idCuenta)
        Dim DTFDelAjuste As String = oFRNK.getDTFTasaUltimoAjuste(Fecha, IdPrestamo, idCuenta, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)
        If Not DTFAnterior = DTFDelAjuste Then
            xmlAjuste.LoadXml("<RESPUESTA><ERROR>10</ERROR> <DESCRIPCION>No se puede reversar el ajuste debido a que tiene ajustes posteriores a la fecha</DESCRIPCION></RESPUESTA>")
            Return xmlAjuste
        End If

        Dim DTFactual As Decimal
        If IsNumeric(DTFAnterior) Then
            DTFactual = DTFAnterior
        Else
            DTFactual = CDbl(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("Tasa").Value)
        End If


        DTFAnterior = oFRNK.getDTFTasaUltimoAjuste(Fecha.AddDays(-180), IdPrestamo, idCuenta, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("TDocF").Value, gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("NDoc").Value)
        Dim DTFAjusteAnterior As Decimal
        If IsNumeric(DTFAnterior) Then
            DTFAjusteAnterior = DTFAnterior
        Else
            DTFAjusteAnterior = CDbl(gxVenta.SelectSingleNode("RESPUESTA/VXF").Attributes("Tasa").Value)
        End If

        Dim xmlFlujosVenta As New XmlDocument
        oFestivos = oFRNK.get_Festivos
        Me.valorTotalFlujos(Fecha, DTFAjusteAnterior, cont, idProyecto, xmlFlujosVenta)
        Dim Respuesta As String
        Respuesta = "<RESPUESTA>"
        Respuesta &= "<AJUSTE Fecha='" & Fecha.AddDays(-180) & "' "
        Respuesta &= "IdPrestamo='" & IdPrestamo & "' "
        Respuesta &= "FechaeLI='" & Fecha & "' "
        Respuesta &= "DTF='" & DTFAjusteAnterior & "' "
        Respuesta &= "IdCuenta='" & idCuenta & "' />"
        Respuesta &= "</RESPUESTA>"
        ajuste = oFRNK.ReversarAjusteVenta(Respuesta, xmlFlujosVenta.OuterXml)
        Return ajuste
    End Function

#End Region
End Class
