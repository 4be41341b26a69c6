Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Custody project: loans (titles) a funder holds in custody between FIngreso and FSalida.
''' </summary>
<XmlRoot("ProyCustodio")> <Serializable> <DataContract()> Public Class ProyCustodio
    Inherits Proyecto

    <DataMember()> <XmlAttribute("Proyecto")> Public Property Proyecto As String
    <DataMember()> <XmlAttribute("TDocFondeador")> Public Property TDocFondeador As String
    <DataMember()> <XmlAttribute("NDocFondeador")> Public Property NDocFondeador As String
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String
    <DataMember()> <XmlAttribute("Observacion")> Public Property Observacion As String
    <DataMember()> <XmlAttribute("FIngreso")> Public Property FIngreso As Date
    <DataMember()> <XmlAttribute("FSalida")> Public Property FSalida As Date
    <DataMember()> <XmlElement("ProYCustodioDetalle")> Public Property Detalle As New List(Of ProYCustodioDetalle)

End Class

''' <summary>
''' One loan of a ProyCustodio project.
''' </summary>
<XmlRoot("ProYCustodioDetalle")> <Serializable> <DataContract()> Public Class ProYCustodioDetalle

    <DataMember()> <XmlAttribute("Proyecto")> Public Property Proyecto As String
    <DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo As String
    <DataMember()> <XmlAttribute("CodCtivo")> Public Property CodCtivo As Decimal
    <DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo As Double
    <DataMember()> <XmlAttribute("CtivoPrestamo")> Public Property CtivoPrestamo As String
    <DataMember()> <XmlAttribute("NombrePrestamo")> Public Property NombrePrestamo As String
    <DataMember()> <XmlAttribute("ProductoPrestamo")> Public Property ProductoPrestamo As String
    <DataMember()> <XmlAttribute("CantidadTitulos")> Public Property CantidadTitulos As Integer
    <DataMember()> <XmlAttribute("SubEstado")> Public Property SubEstado As String

End Class
