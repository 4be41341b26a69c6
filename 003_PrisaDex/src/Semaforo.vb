Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Limit of an account and the green and yellow thresholds (percent) of its balance.
''' </summary>
<XmlRoot("Semaforo")> <Serializable> <DataContract()> Public Class Semaforo

    <DataMember()> <XmlAttribute("IdCuenta")> Public Property IdCuenta As String
    <DataMember()> <XmlAttribute("ValorLimite")> Public Property ValorLimite As Double
    <DataMember()> <XmlAttribute("SaldoActual")> Public Property SaldoActual As Double
    <DataMember()> <XmlAttribute("Estado")> Public Property Estado As Boolean
    <DataMember()> <XmlAttribute("PLimiteVerde")> Public Property PLimiteVerde As Double
    <DataMember()> <XmlAttribute("PLimiteAmarillo")> Public Property PLimiteAmarillo As Double

End Class
