Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' One ITEMDETALLEE of an Estructura: its name and its DETALLEE children.
''' </summary>
<Serializable(), DataContract()> Public Class ItemEstructura

    <XmlAttribute("DEItem"), DataMember()> Public Property DEItem As String

    <XmlElement("DETALLEE"), DataMember()> Public Property DEDetalle As DetalleItemEstructura()

End Class
