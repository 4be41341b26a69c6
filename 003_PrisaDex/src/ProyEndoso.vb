Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Endorsement project: loans endorsed to the third party TDoc-NDoc on Fecha.
''' </summary>
<XmlRoot("ProyEndoso")> <Serializable> <DataContract()> Public Class ProyEndoso
    Inherits Proyecto

    <DataMember()> <XmlAttribute("TDoc")> Public Property TDoc As String
    <DataMember()> <XmlAttribute("NDoc")> Public Property NDoc As String
    <DataMember()> <XmlAttribute("Fecha")> Public Property Fecha As Date
    <DataMember()> <XmlAttribute("Descripcion")> Public Property Descripcion As String
    <DataMember()> <XmlAttribute("Observacion")> Public Property Observacion As String
    <DataMember()> <XmlElement("ProyEndosoDetalle")> Public Property Detalle As New List(Of ProyEndosoDetalle)

End Class

''' <summary>
''' One loan of a ProyEndoso project.
''' </summary>
<XmlRoot("ProyEndosoDetalle")> <Serializable> <DataContract()> Public Class ProyEndosoDetalle

    <DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo As String
    <DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo As Double
    <DataMember()> <XmlAttribute("CtivoPrestamo")> Public Property CtivoPrestamo As String
    <DataMember()> <XmlAttribute("NombrePrestamo")> Public Property NombrePrestamo As String

End Class
