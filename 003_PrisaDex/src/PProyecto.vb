Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' State of the project (solicitud) the session works on; Parametros.DataProyecto holds it.
''' </summary>
<Serializable(), DataContract(), XmlRoot("PPROYECTO")> Public Class pProyecto

    <XmlAttribute("Estado"), DataMember()> Public Property Estado As String
    <XmlAttribute("EstadoA"), DataMember()> Public Property EstadoA As String
    <XmlAttribute("EstadoGeneral"), DataMember()> Public Property EstadoGeneral As String
    <XmlAttribute("EstadoP"), DataMember()> Public Property EstadoP As String
    <XmlAttribute("EstadoPA"), DataMember()> Public Property EstadoPA As String
    <XmlAttribute("IdSolicitud"), DataMember()> Public Property IdSolicitud As String
    <XmlAttribute("Observacion"), DataMember()> Public Property Observacion As String
    <XmlAttribute("TRX"), DataMember()> Public Property TRX As String

End Class
