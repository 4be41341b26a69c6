' Holds one detail entry of the kind ProyNovedadV2 lists: loan identifiers and name, a comment, an
' amount and an integer TipoNovedad. Each property only stores into its own private field.
' ProyNovedadV2 writes one ProyNovedadDetalle element for each entry. ShallowCopy lets a caller
' edit a duplicate without touching the entry in the list.
Imports System.Xml.Serialization

<XmlRoot("ProyNovedadDetalle")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyNovedadDetalle
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("LIncorporada")> Public Property LIncorporada() As String
        Get
            Return gsLIncorporada
        End Get
        Set(ByVal value As String)
            gsLIncorporada = value
        End Set
    End Property
    Private gsLIncorporada As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("CodCtivo")> Public Property CodCtivo() As String
        Get
            Return gsCodCtivo
        End Get
        Set(ByVal value As String)
            gsCodCtivo = value
        End Set
    End Property
    Private gsCodCtivo As String

    ''' <summary>
    ''' Comentario is written as an attribute; a Nothing value is left out of the XML and stays
    ''' Nothing after reading.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Comentario")> Public Property Comentario() As String
        Get
            Return gsComentario
        End Get
        Set(ByVal value As String)
            gsComentario = value
        End Set
    End Property
    Private gsComentario As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NombrePrestamo")> Public Property NombrePrestamo() As String
        Get
            Return gsNombrePrestamo
        End Get
        Set(ByVal value As String)
            gsNombrePrestamo = value
        End Set
    End Property
    Private gsNombrePrestamo As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("CtivoPrestamo")> Public Property CtivoPrestamo() As String
        Get
            Return gsCtivoPrestamo
        End Get
        Set(ByVal value As String)
            gsCtivoPrestamo = value
        End Set
    End Property
    Private gsCtivoPrestamo As String

    ''' <summary>
    ''' Valor is a Double, so amounts carry binary floating-point rounding and sums over many
    ''' entries may differ slightly from an exact decimal total.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Valor")> Public Property Valor() As Double
        Get
            Return gdValor
        End Get
        Set(ByVal value As Double)
            gdValor = value
        End Set
    End Property
    Private gdValor As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal value As String)
            gsCtivo = value
        End Set
    End Property
    Private gsCtivo As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdPrestamo")> Public Property IdPrestamo() As Double
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal value As Double)
            gsIdPrestamo = value
        End Set
    End Property
    Private gsIdPrestamo As Double

    ''' <summary>
    ''' TipoNovedad is a plain Integer with no range check here; 0 is both its default and what it
    ''' holds when the attribute is absent on read.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("TipoNovedad")> Public Property TipoNovedad() As Integer
        Get
            Return giTipoNovedad
        End Get
        Set(ByVal value As Integer)
            giTipoNovedad = value
        End Set
    End Property
    Private giTipoNovedad As Integer

    ''' <summary>
    ''' Every field is a string, Integer or Double, so after MemberwiseClone a setter on one object
    ''' never changes the other.
    ''' </summary>
    Public Function ShallowCopy() As ProyNovedadDetalle
        Return DirectCast(MemberwiseClone(), ProyNovedadDetalle)
    End Function

End Class
