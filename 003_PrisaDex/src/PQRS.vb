Imports System.Xml.Serialization
''' <summary>
''' A petition, complaint or claim (PQR) of a company, kept in OBVANEX_PQRS under its IdLorrinix
''' and consecutive number. Each property is an XML attribute under the PQRS root.
''' </summary>
<Serializable()> _
<XmlRoot("PQRS")> _
<System.Runtime.Serialization.DataContract()> _
Public Class PQRS
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdLorrinix")> Public Property IdLorrinix As String
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Consecutivo")> Public Property Consecutivo As String
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("TDoc")> Public Property TDoc As String
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NDoc")> Public Property NDoc As String
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Tema")> Public Property Tema As String
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Descripcion")> Public Property Descripcion As String
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NumeroFactura")> Public Property NumeroFactura As String
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Estado")> Public Property Estado As String
End Class
