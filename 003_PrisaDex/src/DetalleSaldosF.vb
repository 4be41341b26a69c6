' Holds a record keyed by journal, detail and account identifiers that carries a Decimal amount, a
' memo, an effective date and the text fields TDocT, NDocT, Ctivo and IdPrestamo. Each property
' simply passes through to its field, and each is exposed as an XML attribute under the DSALDOSF
' root and as a data contract member. Unlike DetTRX, these identifiers are stored as strings, so
' leading zeros and non-numeric text survive a round trip unchanged.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization



<Serializable(), DataContract(), XmlRoot("DSALDOSF")> Public Class DetalleSaldosF

    Dim gsIdDiario As String
    Dim gsIdDetalle As String
    Dim gsIdCuenta As String
    Dim gsMemo As String
    Dim gdValor As Decimal
    Dim gsTDocT As String
    Dim gsNDocT As String
    Dim gsFechaEfectiva As Date
    Dim gsCtivo As String
    Dim gsIdPrestamo As String


    ''' <summary>
    ''' With no Order given, DataContractSerializer writes members alphabetically, so Ctivo comes
    ''' first and Valor last whatever the declaration order here.
    ''' </summary>
    <XmlAttribute("IdPrestamo"), DataMember()>
    Public Property IdPrestamo As String
        Get
            Return gsIdPrestamo
        End Get
        Set(value As String)
            gsIdPrestamo = value
        End Set
    End Property

    <XmlAttribute("TDocT"), DataMember()>
    Public Property TDocT As String
        Get
            Return gsTDocT
        End Get
        Set(value As String)
            gsTDocT = value
        End Set
    End Property

    <XmlAttribute("NDocT"), DataMember()>
    Public Property NDocT As String
        Get
            Return gsNDocT
        End Get
        Set(value As String)
            gsNDocT = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes a Date attribute in xs:dateTime form and always writes it, so an unset
    ''' FechaEfectiva appears as 0001-01-01T00:00:00.
    ''' </summary>
    <XmlAttribute("FechaEfectiva"), DataMember()>
    Public Property FechaEfectiva As Date
        Get
            Return gsFechaEfectiva
        End Get
        Set(value As Date)
            gsFechaEfectiva = value
        End Set
    End Property

    <XmlAttribute("Ctivo"), DataMember()>
    Public Property Ctivo As String
        Get
            Return gsCtivo
        End Get
        Set(value As String)
            gsCtivo = value
        End Set
    End Property

    <XmlAttribute("IdDiario"), DataMember()>
    Public Property IdDiario As String
        Get
            Return gsIdDiario
        End Get
        Set(value As String)
            gsIdDiario = value
        End Set
    End Property


    <XmlAttribute("IdDetalle"), DataMember()>
    Public Property IdDetalle As String
        Get
            Return gsIdDetalle
        End Get
        Set(value As String)
            gsIdDetalle = value
        End Set
    End Property


    <XmlAttribute("IdCuenta"), DataMember()>
    Public Property IdCuenta As String
        Get
            Return gsIdCuenta
        End Get
        Set(value As String)
            gsIdCuenta = value
        End Set
    End Property

    <XmlAttribute("Memo"), DataMember()>
    Public Property Memo As String
        Get
            Return gsMemo
        End Get
        Set(value As String)
            gsMemo = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer always writes this Decimal attribute as well, so an unset amount appears as 0
    ''' and cannot be told apart from a real zero.
    ''' </summary>
    <XmlAttribute("Valor"), DataMember()>
    Public Property Valor As Decimal
        Get
            Return gdValor
        End Get
        Set(value As Decimal)
            gdValor = value
        End Set
    End Property

End Class
