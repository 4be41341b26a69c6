' Holds a record that pairs a Long account identifier with a string transaction identifier, IdTRX,
' along with its own Long IdPuente, Tipo, Seccion, Multiple and Memo. It is serialized under the
' PUENTE root, and each property is an XML attribute and a data contract member.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

<Serializable(), DataContract(), XmlRoot("PUENTE")> Public Class Puente

    Dim gsIdPuente As Long
    Dim gsIdCuenta As Long
    Dim gsIdTRX As String
    Dim gsTipo As String
    Dim gsSeccion As Integer
    Dim gbMultiple As Boolean
    Dim gsMemo As String


    <XmlAttribute("Memo"), DataMember()>
    Public Property Memo As String
        Get
            Return gsMemo
        End Get
        Set(value As String)
            gsMemo = value
        End Set
    End Property

    <XmlAttribute("IdPuente"), DataMember()>
    Public Property IdPuente As Long
        Get
            Return gsIdPuente
        End Get
        Set(value As Long)
            gsIdPuente = value
        End Set
    End Property

    <XmlAttribute("IdCuenta"), DataMember()>
    Public Property IdCuenta As Long
        Get
            Return gsIdCuenta
        End Get
        Set(value As Long)
            gsIdCuenta = value
        End Set
    End Property

    <XmlAttribute("IdTRX"), DataMember()>
    Public Property IdTRX As String
        Get
            Return gsIdTRX
        End Get
        Set(value As String)
            gsIdTRX = value
        End Set
    End Property


    <XmlAttribute("Tipo"), DataMember()>
    Public Property Tipo As String
        Get
            Return gsTipo
        End Get
        Set(value As String)
            gsTipo = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer always writes value-type attributes, so an unset Seccion appears as 0 and an
    ''' unset Multiple as false, and neither can be told apart from values set on purpose.
    ''' </summary>
    <XmlAttribute("Seccion"), DataMember()>
    Public Property Seccion As Integer
        Get
            Return gsSeccion
        End Get
        Set(value As Integer)
            gsSeccion = value
        End Set
    End Property

    ''' <summary>
    ''' Boolean attributes use the XML Schema form: XmlSerializer writes "true" or "false" and also
    ''' accepts "1" or "0" when reading.
    ''' </summary>
    <XmlAttribute("Multiple"), DataMember()>
    Public Property Multiple As Boolean
        Get
            Return gbMultiple
        End Get
        Set(value As Boolean)
            gbMultiple = value
        End Set
    End Property

End Class
