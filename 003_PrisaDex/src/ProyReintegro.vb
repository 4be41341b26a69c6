Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Refund (reintegro) project to the third party TDOCTERCERO-NDOCTERCERO, with its state pair
''' (Estado/SubEstado) and the previous one (EstadoA/SubEstadoA).
''' </summary>
<XmlRoot("ProyReintegro")> <Serializable> <DataContract()> Public Class ProyReintegro
    Inherits Proyecto

    <DataMember()> <XmlAttribute("IdReintegro")> Public Property IdReintegro As Decimal
    <DataMember()> <XmlAttribute("TDOCTERCERO")> Public Property TDOCTERCERO As String
    <DataMember()> <XmlAttribute("NDOCTERCERO")> Public Property NDOCTERCERO As String
    <DataMember()> <XmlAttribute("VALOR")> Public Property VALOR As Decimal
    <DataMember()> <XmlAttribute("DESCRIPCION")> Public Property DESCRIPCION As String
    <DataMember()> <XmlAttribute("TIPO")> Public Property TIPO As String
    <DataMember()> <XmlAttribute("CREDITO")> Public Property CREDITO As String
    <DataMember()> <XmlAttribute("SubEstado")> Public Property SubEstado As String
    <DataMember()> <XmlAttribute("SubEstadoA")> Public Property SubEstadoA As String
    <DataMember()> <XmlElement("ProyReintegrosDetalle")> Public Property Detalle As New List(Of ProyReintegrosDetalle)

End Class

''' <summary>
''' One loan of a ProyReintegro project.
''' </summary>
<XmlRoot("ProyReintegrosDetalle")> <Serializable> <DataContract()> Public Class ProyReintegrosDetalle

    <DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo As String
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String
    <DataMember()> <XmlAttribute("Valor")> Public Property Valor As Decimal

End Class
