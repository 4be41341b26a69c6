' Holds a credit record's five values as plain get/set properties, so one instance can be written
' as a CREDITO XML element with each value as an attribute, or passed through data-contract or
' binary serialization. Nothing is computed or validated, and each property reads and writes only
' its own private field.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Runtime.Serialization



<Serializable> _
<XmlRoot("CREDITO")> _
<DataContract()> _
Public Class Credito


    Private gsXMLPlan As String
    Private gbIncorporacion As Boolean
    Private gsCuota As String
    Private gsAdministrativos As String
    Private gsURLStorage As String

    <DataMember()> _
            <XmlAttribute("XMLPlan")> _
    Property XMLPlan() As String
        Get
            Return gsXMLPlan
        End Get
        Set(ByVal value As String)
            gsXMLPlan = value
        End Set
    End Property

    <DataMember()> _
            <XmlAttribute("Cuota")> _
    Property Cuota() As String
        Get
            Return gsCuota
        End Get
        Set(ByVal value As String)
            gsCuota = value
        End Set
    End Property

    <DataMember()> _
      <XmlAttribute("URLStorage")> _
    Property URLStorage() As String
        Get
            Return gsURLStorage
        End Get
        Set(ByVal value As String)
            gsURLStorage = value
        End Set
    End Property

    <DataMember()> _
<XmlAttribute("Administrativos")> _
    Property Administrativos() As String
        Get
            Return gsAdministrativos
        End Get
        Set(ByVal value As String)
            gsAdministrativos = value
        End Set
    End Property

   ''' <summary>
   ''' Incorporacion is the only member that is not a string. It is a Boolean that starts False, and
   ''' XmlSerializer writes it as the attribute text true or false.
   ''' </summary>
   <DataMember()> _
<XmlAttribute("Incorporacion")> _
    Property Incorporacion() As Boolean
        Get
            Return gbIncorporacion
        End Get
        Set(ByVal value As Boolean)
            gbIncorporacion = value
        End Set
    End Property



End Class
