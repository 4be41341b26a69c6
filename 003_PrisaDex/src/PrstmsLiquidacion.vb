Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Settlement (liquidación) of a loan for a period, with its concept lines.
''' </summary>
<XmlRoot("PrstmsLiquidacion")> <Serializable> <DataContract()> Public Class PrstmsLiquidacion

    <DataMember()> <XmlAttribute("IdLiquidacion")> Public Property Liquidacion As String
    <DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo As String
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String
    <DataMember()> <XmlAttribute("Valor")> Public Property Valor As Decimal
    <DataMember()> <XmlAttribute("Condonacion")> Public Property Condonacion As Decimal
    <DataMember()> <XmlAttribute("Referencia")> Public Property Referencia As String
    <DataMember()> <XmlAttribute("FechaInicio")> Public Property FechaInicio As Date
    <DataMember()> <XmlAttribute("FechaFin")> Public Property FechaFin As Date
    <DataMember()> <XmlElement("PrstmsLiquidacionDetalle")> Public Property LiquidacionDetalle As New List(Of PrstmsLiquidacionDetalle)

End Class

''' <summary>
''' One concept of a PrstmsLiquidacion.
''' </summary>
<XmlRoot("PrstmsLiquidacionDetalle")> <Serializable> <DataContract()> Public Class PrstmsLiquidacionDetalle

    <DataMember()> <XmlAttribute("IdLiquidacion")> Public Property IdLiquidacion As String
    <DataMember()> <XmlAttribute("Concepto")> Public Property Concepto As String
    <DataMember()> <XmlAttribute("Valor")> Public Property Valor As Decimal
    <DataMember()> <XmlAttribute("Condonacion")> Public Property Condonacion As Decimal
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String

End Class
