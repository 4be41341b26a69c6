Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' A contact means (phone, e-mail...) of a person.
''' </summary>
<XmlRoot("PContacto")> <Serializable> <DataContract()> Public Class PContacto

    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String
    <DataMember()> <XmlAttribute("Nombre")> Public Property Nombre As String
    <DataMember()> <XmlAttribute("Pais")> Public Property Pais As String
    <DataMember()> <XmlAttribute("CodArea")> Public Property CodArea As String
    <DataMember()> <XmlAttribute("Valor")> Public Property Valor As String
    <DataMember()> <XmlAttribute("Valor2")> Public Property Valor2 As String
    <DataMember()> <XmlAttribute("Principal")> Public Property Principal As Boolean
    <DataMember()> <XmlAttribute("FechaCreacion")> Public Property FechaCreacion As Date
    <DataMember()> <XmlAttribute("FechaAct")> Public Property FechaAct As Date

End Class
