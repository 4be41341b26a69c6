' Builds a loan summary XML by concatenating fragments inside a PRESTAMO root, fetching the
' additional and sale data once and caching them in shared fields.
Imports GALNERELEntidad = PrisaDex
Imports System.Xml.Serialization
Partial Public Class PRSTSM

    Public Function getCargo(sTipo As String) As Double
        ' Fixed values fill the remaining arguments, so only the type string varies the result.
        Return calcularCuotaE(sTipo, False, -1, -1.0R)
    End Function

    Public Function generarXMLResumen(oCmdEjecutar As SqlClient.SqlCommand, Optional bExtracto As Boolean = False) As System.Xml.XmlDocument
        Dim oFrnKt As New FRNLorrinix(gsIdLorrinix)
        Dim nodoStr As String
        Dim xmlPrm As New Xml.XmlDocument

        nodoStr += "<PRESTAMO>"

        nodoStr += GetResumenPrestamoTrx(oCmdEjecutar, bExtracto)

        ' Extract mode stops after the summary fragment and skips both lookups.
        If Not bExtracto Then
            If Not gxAdicionales.OuterXml = "" Then
                nodoStr += Adicionales.OuterXml
            Else
                ' An empty cached document triggers a fetch, which is stored for later calls.
                gxAdicionales = oFrnKt.get_AdicionalesPrestamoTrx(IdPrestamo, oCmdEjecutar)
                nodoStr += Adicionales.OuterXml
            End If
            If Not gxVenta.OuterXml = "" Then
                ' Only the RESPUESTA/VXF node is appended, and a response without it adds nothing.
                If Not gxVenta.SelectSingleNode("RESPUESTA/VXF") Is Nothing Then nodoStr += gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
            Else
                gxVenta = oFrnKt.get_VentaPrestamoTrx(IdPrestamo, oCmdEjecutar)
                If Not gxVenta.SelectSingleNode("RESPUESTA/VXF") Is Nothing Then nodoStr += gxVenta.SelectSingleNode("RESPUESTA/VXF").OuterXml
            End If
        End If

        nodoStr += "</PRESTAMO>"

        ' A malformed fragment makes LoadXml throw an XmlException here.
        xmlPrm.LoadXml(nodoStr)

        Return xmlPrm
    End Function
End Class
