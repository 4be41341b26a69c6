' Holds a single code/value pair, both strings, and serves as an item of PContrato's PADCNContrato
' list. Its XmlRoot name matches the element name PContrato gives each item, so a lone pair and a
' listed pair share the same XML shape.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System
<Serializable()>
<XmlRoot("PADCNContrato")>
<DataContract()>
Public Class PDinamicasContrato
#Region "Atributos"
    Private gsValor As String
    Private gsCodigo As String
#End Region
#Region "Propiedades"
    <DataMember, XmlAttribute("Valor")>
    Public Property Valor() As String
        Get
            Return gsValor
        End Get
        Set(ByVal Value As String)
            gsValor = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Codigo")>
    Public Property Codigo() As String
        Get
            Return gsCodigo
        End Get
        Set(ByVal Value As String)
            gsCodigo = Value
        End Set
    End Property

#End Region
End Class
