Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Disbursement instruction (giro) for an entity, split over channels in Detalle.
''' </summary>
<XmlRoot("InstruccionGiro")> <Serializable> <DataContract()> Public Class InstruccionGiroBD

    <DataMember()> <XmlAttribute("IdGiro")> Public Property IdGiro As String
    <DataMember()> <XmlAttribute("TipoEntidad")> Public Property TipoEntidad As String
    <DataMember()> <XmlAttribute("IdEntidad")> Public Property IdEntidad As String
    <DataMember()> <XmlAttribute("Valor")> Public Property Valor As Decimal
    <DataMember()> <XmlAttribute("Fecha")> Public Property Fecha As Date
    <DataMember()> <XmlAttribute("Proceso")> Public Property Proceso As String
    <DataMember()> <XmlElement("Detalle")> Public Property Detalle As New List(Of InstruccionGiroDetalleBD)

End Class

''' <summary>
''' The part of an InstruccionGiroBD paid through one channel; DetalleCanal is the channel's data as XML.
''' </summary>
<Serializable> <DataContract()> Public Class InstruccionGiroDetalleBD

    <DataMember()> <XmlAttribute("IdGiroDetalle")> Public Property IdGiroDetalle As String
    <DataMember()> <XmlAttribute("Valor")> Public Property Valor As Decimal
    <DataMember()> <XmlAttribute("Canal")> Public Property Canal As String
    <DataMember()> <XmlAttribute("DetalleCanal")> Public Property DetalleCanal As String
    <DataMember()> <XmlAttribute("IdGiro")> Public Property IdGiro As String
    <DataMember()> <XmlAttribute("DescripcionCanal")> Public Property DescripcionCanal As String
    <DataMember()> <XmlAttribute("DescripcionInstruccion")> Public Property DescripcionInstruccion As String
    <DataMember()> <XmlAttribute("Nombre")> Public Property Nombre As String
    <DataMember()> <XmlAttribute("TDoc")> Public Property TDoc As String
    <DataMember()> <XmlAttribute("NumeroCuenta")> Public Property NumeroCuenta As String
    <DataMember()> <XmlAttribute("NombreCuenta")> Public Property NombreCuenta As String
    <DataMember()> <XmlAttribute("TipoCuenta")> Public Property TipoCuenta As String
    <DataMember()> <XmlAttribute("IdBanco")> Public Property IdBanco As String
    <DataMember()> <XmlAttribute("Banco")> Public Property Banco As String

End Class
