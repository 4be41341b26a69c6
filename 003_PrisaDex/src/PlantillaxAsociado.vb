Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System
''' <summary>
''' One template row: a Campo with its Descripcion, tagged with IdLorrinix and TipoAsociado. The XML
''' root is spelled "PlatillaxAsociado", unlike the class name, and documents must use that
''' spelling.
''' </summary>
<Serializable()>
<XmlRoot("PlatillaxAsociado")>
<DataContract>
Public Class PlantillaxAsociado

#Region "Atributos"
    ''' <summary>
    ''' Uses the same attribute name, IdLorrinix, as Persona.IdLorrinix. Nothing in this class links
    ''' the two.
    ''' </summary>
    Private gsIdLorrinix As String
    Private gsTipoAsociado As String
    Private gsCampo As String
    Private gsDescripcion As String
#End Region

#Region "Propiedades"
    <DataMember, XmlAttribute("IdLorrinix")>
    Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal Value As String)
            gsIdLorrinix = Value
        End Set
    End Property

    <DataMember, XmlAttribute("TipoAsociado")>
    Public Property TipoAsociado() As String
        Get
            Return gsTipoAsociado
        End Get
        Set(ByVal Value As String)
            gsTipoAsociado = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Campo")>
    Public Property Campo() As String
        Get
            Return gsCampo
        End Get
        Set(ByVal Value As String)
            gsCampo = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Descripcion")>
    Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal Value As String)
            gsDescripcion = Value
        End Set
    End Property

#End Region

End Class
