Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' A charge of a sale project (ProyVentas.CargosLista).
''' </summary>
<XmlType("CARGO")> <Serializable> <DataContract()> Public Class ventaCargos

    <DataMember()> <XmlAttribute("ID")> Public Property ID As String
    <DataMember()> <XmlAttribute("Descripcion")> Public Property Descripcion As String
    <DataMember()> <XmlAttribute("Valor")> Public Property ValorNumeric As Decimal
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String

End Class

''' <summary>
''' A range of a loan charge (PrestamosCargos.IntervalosCargos).
''' </summary>
<Serializable> <DataContract()> Public Class PrstmsCargoIntervalo

    <DataMember()> <XmlAttribute("INICIO")> Public Property Inicio As Integer
    <DataMember()> <XmlAttribute("FIN")> Public Property Fin As Integer
    <DataMember()> <XmlAttribute("VALOR")> Public Property Valor As Decimal

End Class
