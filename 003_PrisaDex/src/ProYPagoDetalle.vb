Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Payment detail line of a ProyPagos project (ProyPagos.Detalle): the ProyPagosDetalle members
''' and the payment data of one loan.
''' </summary>
<XmlRoot("ProyPagosDetalle")> <Serializable> <DataContract()> Public Class ProYPagoDetalle
    Inherits ProyPagosDetalle

    <DataMember()> <XmlAttribute("ID")> Public Property ID As Integer
    <DataMember()> <XmlAttribute("Proyecto")> Public Property Proyecto As String
    <DataMember()> <XmlAttribute("CantidadTitulos")> Public Property CantidadTitulos As Integer
    <DataMember()> <XmlAttribute("FPago")> Public Property FPago As Date
    <DataMember()> <XmlAttribute("ValorPago")> Public Property ValorPago As Decimal
    <DataMember()> <XmlAttribute("Memo")> Public Property Memo As String
    <DataMember()> <XmlAttribute("AplicaMora")> Public Property AplicaMora As String
    <DataMember()> <XmlAttribute("Referencia")> Public Property Referencia As String
    <DataMember()> <XmlAttribute("StatusDetalle")> Public Property StatusDetalle As Integer
    <DataMember()> <XmlAttribute("DescripcionStatus")> Public Property DescripcionStatus As String

End Class
