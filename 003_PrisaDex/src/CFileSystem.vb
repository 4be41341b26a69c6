Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Where and how an uploaded file is filed in the document store (its owner, product, folder,
''' name and kind), as Documentos fills it for FRNGenerales.saveFileToSystem.
''' </summary>
<XmlRoot("CFileSystem")> <Serializable> <DataContract()> Public Class CFileSystem

    <DataMember()> <XmlAttribute("NDoc")> Public Property NDoc As String
    <DataMember()> <XmlAttribute("TDoc")> Public Property TDoc As String
    <DataMember()> <XmlAttribute("Tipo")> Public Property Tipo As String
    <DataMember()> <XmlAttribute("Memo")> Public Property Memo As String
    <DataMember()> <XmlAttribute("Fecha")> Public Property Fecha As String
    <DataMember()> <XmlAttribute("Path")> Public Property Path As String
    <DataMember()> <XmlAttribute("PathLocal")> Public Property PathLocal As String
    <DataMember()> <XmlAttribute("CarpetaRaiz")> Public Property CarpetaRaiz As String
    <DataMember()> <XmlAttribute("NInterno")> Public Property NInterno As String
    <DataMember()> <XmlAttribute("Extension")> Public Property Extension As String
    <DataMember()> <XmlAttribute("FechaModificacion")> Public Property FechaModificacion As String
    <DataMember()> <XmlAttribute("Nombre")> Public Property Nombre As String
    <DataMember()> <XmlAttribute("NombreOriginal")> Public Property NombreOriginal As String
    <DataMember()> <XmlAttribute("Tag")> Public Property Tag As String
    <DataMember()> <XmlAttribute("TipoProducto")> Public Property TipoProducto As String
    <DataMember()> <XmlAttribute("IdProducto")> Public Property IdProducto As String
    <DataMember()> <XmlAttribute("Origen")> Public Property Origen As String
    <DataMember()> <XmlAttribute("TipoEjecucion")> Public Property TipoEjecucion As String
    <DataMember()> <XmlAttribute("KAsociada")> Public Property KAsociada As String
    <DataMember()> <XmlAttribute("TipoArchivo")> Public Property TipoArchivo As String = "1"

End Class
