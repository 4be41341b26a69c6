Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Accrual (causación) project: the month's installments of its loans, booked as one journal entry.
''' </summary>
<XmlRoot("ProyCausar")> <Serializable> <DataContract()> Public Class ProyCausar
    Inherits Proyecto

    <DataMember()> <XmlAttribute("Proyecto")> Public Property Proyecto As String
    <DataMember()> <XmlAttribute("IdDiario")> Public Property IdDiario As Long
    <DataMember()> <XmlAttribute("FCausar")> Public Property FCausar As Date
    <DataMember()> <XmlAttribute("ValorCuota")> Public Property ValorCuota As Decimal
    <DataMember()> <XmlAttribute("ValorCapital")> Public Property ValorCapital As Decimal
    <DataMember()> <XmlAttribute("ValorInteres")> Public Property ValorInteres As Decimal
    <DataMember()> <XmlElement("ProyCausarDetalle")> Public Property Detalle As New List(Of ProyCausarDetalle)

End Class

''' <summary>
''' One installment of one loan in a ProyCausar project.
''' </summary>
<XmlRoot("ProyCausarDetalle")> <Serializable> <DataContract()> Public Class ProyCausarDetalle

    <DataMember()> <XmlAttribute("Proyecto")> Public Property Proyecto As String
    <DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo As Double
    <DataMember()> <XmlAttribute("NoCuota")> Public Property NoCuota As Integer
    <DataMember()> <XmlAttribute("ValorCuota")> Public Property ValorCuota As Decimal
    <DataMember()> <XmlAttribute("ValorCapital")> Public Property ValorCapital As Decimal
    <DataMember()> <XmlAttribute("ValorInteres")> Public Property ValorInteres As Decimal
    <DataMember()> <XmlAttribute("XmlCuota")> Public Property XmlCuota As String
    <DataMember()> <XmlAttribute("StatusDetalle")> Public Property StatusDetalle As Integer

End Class
