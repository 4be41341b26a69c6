Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Adjustment project: journal movements of its loans (IdDiarioTRX) to be removed and booked again.
''' </summary>
<XmlRoot("ProyAjustes")> <Serializable> <DataContract()> Public Class ProyAjustes
    Inherits Proyecto

    <DataMember()> <XmlAttribute("Proyecto")> Public Property Proyecto As String
    <DataMember()> <XmlAttribute("IdDiario")> Public Property IdDiario As Long
    <DataMember()> <XmlAttribute("FProceso")> Public Property FProceso As Date
    <DataMember()> <XmlAttribute("RCaja")> Public Property RCaja As Decimal
    <DataMember()> <XmlAttribute("TipoPago")> Public Property TipoPago As String
    <DataMember()> <XmlElement("ProyAjustesDetalle")> Public Property Detalle As New List(Of ProyAjustesDetalle)

End Class

''' <summary>
''' One loan movement of a ProyAjustes project.
''' </summary>
<XmlRoot("ProyAjustesDetalle")> <Serializable> <DataContract()> Public Class ProyAjustesDetalle

    <DataMember()> <XmlAttribute("ID")> Public Property ID As Integer
    <DataMember()> <XmlAttribute("Proyecto")> Public Property Proyecto As String
    <DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo As String
    <DataMember()> <XmlAttribute("CodCtivo")> Public Property CodCtivo As Decimal
    <DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo As Double
    <DataMember()> <XmlAttribute("IdDiarioTRX")> Public Property IdDiarioTRX As String
    <DataMember()> <XmlAttribute("Memo")> Public Property Memo As String

End Class
