' Applies edits to the first detail of a sale or purchase projection, saves it through an
' FRNLorrinix instance built from gsIdLorrinix, and returns that detail re-serialized as an
' XmlDocument. The TRX variants copy each Memo attribute from a /TRXS/TRX definition onto the
' CATEGORIAS element with the same Id inside the detail's XMLFlujos before saving. The state
' variant registers the header change before saving the detail. The public methods read and write
' only Detalle(0), and the code is compiled only when PocketPC is not defined.
#If Not PocketPC Then
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports PrisaDex


Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports System.Security.Cryptography
Partial Public Class PRSTSM

    Public Function registrarModificacionTRX(ByVal oProyVenta As ProyVentas, ByVal xmlDef As XmlDocument) As XmlDocument

        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)

        Dim xmlb As New XmlDocument
        xmlb.LoadXml(oProyVenta.Detalle(0).XMLFlujos)
        Dim nodeproy As XmlNode
        ' Every TRX Id must match a CATEGORIAS element that already has a Memo attribute;
        ' otherwise SelectSingleNode returns Nothing, the assignment throws, and the detail is not
        ' saved.
        For Each nodeproy In xmlDef.SelectNodes("/TRXS/TRX")
            xmlb.SelectSingleNode("/RESPUESTA/CATEGORIAS[@Id='" & nodeproy.Attributes.GetNamedItem("Id").InnerText & "']/@Memo").Value = nodeproy.Attributes.GetNamedItem("Memo").InnerText
        Next
        ' The edited XML is written back before the save call so that the saved detail carries the
        ' new memos.
        oProyVenta.Detalle(0).XMLFlujos = xmlb.OuterXml
        Dim xmldoc As XmlDocument = oLorrinix.proyVentasDetalle_add(oProyVenta.Detalle(0))
        Dim oAdmin As New AdminXml(xmldoc)

        Dim xmlout As New XmlDocument
        Dim ser As New XmlSerializer(GetType(ProyVentasDetalle))
        Dim msin As New MemoryStream
        Try
            ser.Serialize(msin, oProyVenta.Detalle(0))
            msin.Flush()
            ' Serialize leaves the stream position at the end, so without this rewind Load would
            ' find no content.
            msin.Seek(0, SeekOrigin.Begin)
            xmlout.Load(msin)
        Finally
            If Not msin Is Nothing Then msin.Dispose()
        End Try

        Return xmlout
    End Function

    Public Function registrarModificacionEstado(ByVal oProyVenta As ProyVentas)
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)


        Dim xmlb As New XmlDocument
        xmlb.LoadXml(oProyVenta.Detalle(0).XMLFlujos)

        ' The header change is registered first, and the detail is added only if this call returns
        ' without throwing.
        oLorrinix.registrar_CambioProYVentasV3(oProyVenta)

        Dim xmldoc As XmlDocument = oLorrinix.proyVentasDetalle_add(oProyVenta.Detalle(0))
        Dim oAdmin As New AdminXml(xmldoc)

        Dim xmlout As New XmlDocument
        Dim ser As New XmlSerializer(GetType(ProyVentasDetalle))
        Dim msin As New MemoryStream
        Try
            ser.Serialize(msin, oProyVenta.Detalle(0))
            msin.Flush()
            msin.Seek(0, SeekOrigin.Begin)
            xmlout.Load(msin)
        Finally
            If Not msin Is Nothing Then msin.Dispose()
        End Try

        Return xmlout
    End Function

    Public Function registrarModificacionTRXCompra(ByVal oProyCompra As ProyCompra, ByVal xmlDef As XmlDocument) As XmlDocument

        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim xmlb As New XmlDocument
        xmlb.LoadXml(oProyCompra.Detalle(0).XMLFlujos)
        Dim nodeproy As XmlNode
        ' This is the same Memo copy as in the sales variant, with the same rule that each Id must
        ' resolve to an existing CATEGORIAS Memo attribute.
        For Each nodeproy In xmlDef.SelectNodes("/TRXS/TRX")
            xmlb.SelectSingleNode("/RESPUESTA/CATEGORIAS[@Id='" & nodeproy.Attributes.GetNamedItem("Id").InnerText & "']/@Memo").Value = nodeproy.Attributes.GetNamedItem("Memo").InnerText
        Next
        oProyCompra.Detalle(0).XMLFlujos = xmlb.OuterXml
        Dim xmldoc As XmlDocument = oLorrinix.addProyCompraDetalle(oProyCompra.Detalle(0))
        Dim oAdmin As New AdminXml(xmldoc)

        Dim xmlout As New XmlDocument
        ' The serializer type must match the runtime detail class, here ProyCompraDetalle, or
        ' Serialize throws.
        Dim ser As New XmlSerializer(GetType(ProyCompraDetalle))
        Dim msin As New MemoryStream
        Try
            ser.Serialize(msin, oProyCompra.Detalle(0))
            msin.Flush()
            msin.Seek(0, SeekOrigin.Begin)
            xmlout.Load(msin)
        Finally
            If Not msin Is Nothing Then msin.Dispose()
        End Try

        Return xmlout
    End Function

    Private Sub registrarCambioV3(ByVal oProyVentasDetalle As PrisaDex.ProyVentasDetalle, ByVal oProyVenta As PrisaDex.ProyVentas)
        Dim oLorrinix As New FRNLorrinix(gsIdLorrinix)
        Dim ls As PrisaDex.ProyVentas = oLorrinix.registrar_CambioProYVentasV3(oProyVenta)
        ' If the returned header has a Ctivo of "-1", the detail registration is skipped; any
        ' other value lets it go ahead.
        If ls.Ctivo <> "-1" Then
            Dim dts As PrisaDex.ProyVentasDetalle = oLorrinix.registrar_CambioProYVentasDetalleV3(oProyVentasDetalle, oLorrinix.UsuarioActual, oLorrinix.TDocUsuarioActual)
        End If
    End Sub

End Class
#End If
