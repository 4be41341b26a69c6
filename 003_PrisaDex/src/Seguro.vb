Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Insurance policy attached to a request or loan.
''' </summary>
<XmlRoot("Seguro")> <Serializable> <DataContract()> Public Class Seguro

    <DataMember()> <XmlAttribute("IdSeguro")> Public Property IdSeguro As Integer
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As Integer
    <DataMember()> <XmlAttribute("Agencia")> Public Property Agencia As Integer
    <DataMember()> <XmlAttribute("Compania")> Public Property Compania As Integer
    <DataMember()> <XmlAttribute("FechaIni")> Public Property FechaIni As Date
    <DataMember()> <XmlAttribute("FechaFin")> Public Property FechaFin As Date
    <DataMember()> <XmlAttribute("TDocTercero")> Public Property TDocTercero As String
    <DataMember()> <XmlAttribute("NDocTercero")> Public Property NDocTercero As String
    <DataMember()> <XmlAttribute("Referencia")> Public Property Referencia As String
    <DataMember()> <XmlAttribute("ValorAsegurado")> Public Property ValorAsegurado As Decimal
    <DataMember()> <XmlAttribute("NumCuotas")> Public Property NumCuotas As Integer

End Class
