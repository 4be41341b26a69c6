Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' A document uploaded for an entity (Entidad) under a principal and secondary code.
''' </summary>
<XmlRoot("DetalleUploadDoc")> <Serializable> <DataContract()> Public Class DetalleUploadDoc

    <DataMember()> <XmlAttribute("Entidad")> Public Property Entidad As String
    <DataMember()> <XmlAttribute("CodPrincipal")> Public Property CodPrincipal As String
    <DataMember()> <XmlAttribute("CodSecundario")> Public Property CodSecundario As String
    <DataMember()> <XmlAttribute("IdDiario")> Public Property IdDiario As String
    <DataMember()> <XmlAttribute("XPathDocumento")> Public Property XPathDocumento As String
    <DataMember()> <XmlAttribute("OficinaCargue")> Public Property OficinaCargue As String
    <DataMember()> <XmlAttribute("FechaDocumento")> Public Property FechaDocumento As Date
    <DataMember()> <XmlAttribute("Referencia1")> Public Property Referencia1 As String
    <DataMember()> <XmlAttribute("Referencia2")> Public Property Referencia2 As String

End Class

''' <summary>
''' A value captured on a loan's document (table CAPTURASXDOC).
''' </summary>
<XmlRoot("CapturasDocumento")> <Serializable> <DataContract()> Public Class CapturasDocumento

    <DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo As String
    <DataMember()> <XmlAttribute("ATRIBUTO")> Public Property ATRIBUTO As String
    <DataMember()> <XmlAttribute("VALOR")> Public Property VALOR As String

End Class
