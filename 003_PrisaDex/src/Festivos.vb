Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' A holiday.
''' </summary>
<XmlRoot("Festivos")> <Serializable> <DataContract()> Public Class Festivos

    <DataMember()> <XmlAttribute("Fecha")> Public Property Fecha As Date
    <DataMember()> <XmlAttribute("Anio")> Public Property Anio As String
    <DataMember()> <XmlAttribute("Mes")> Public Property Mes As String
    <DataMember()> <XmlAttribute("Dia")> Public Property Dia As String
    <DataMember()> <XmlAttribute("Descripcion")> Public Property Descripcion As String

End Class

''' <summary>
''' A total of one type on a date (CANTIDAD items adding up to Valor).
''' </summary>
<XmlRoot("Totales")> <Serializable> <DataContract()> Public Class Totales

    <DataMember()> <XmlAttribute("Fecha")> Public Property Fecha As Date
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String
    <DataMember()> <XmlAttribute("Descripcion")> Public Property Descripcion As String
    <DataMember()> <XmlAttribute("Valor")> Public Property Valor As Double
    <DataMember()> <XmlAttribute("CANTIDAD")> Public Property CANTIDAD As Decimal

End Class
