Imports System.Runtime.Serialization
Imports System.Xml.Serialization

''' <summary>
''' Un detalle (M3DET) de un registro M3: nombre del concepto y su valor como texto. Es lo que
''' RNGeneral.serializarClase lee para el proceso "PDETALLE3".
''' </summary>
<Serializable()>
<XmlRoot("M3DET")>
<DataContract()>
Public Class PDetalleM3

    <DataMember()>
    <XmlAttribute("NombreConcepto")>
    Public Property NombreConcepto As String

    <DataMember()>
    <XmlAttribute("Valor")>
    Public Property Valor As String

End Class
