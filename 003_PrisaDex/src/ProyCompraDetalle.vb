' Holds one detail line of a purchase project as plain data: loan identifiers and names, amounts,
' a status, a count and two XML payloads kept as strings. Each property only reads and writes its
' own field, with no validation or calculation. XmlSerializer and DataContractSerializer both move
' the object through these properties. Most values go out as XML attributes, so XML text in
' XMLFlujos or XMLTrx travels escaped inside an attribute value. ShallowCopy gives a caller an
' independent duplicate to edit.
Imports System.Xml.Serialization

<XmlRoot("ProyCompraDetalle")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyCompraDetalle

    ''' <summary>
    ''' The XML attribute is the lowercase subestado, while the data contract member keeps the
    ''' property name SubEstado, so the two formats spell it differently. The value is kept in
    ''' gsConcepto.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("subestado")> Public Property SubEstado() As String
        Get
            Return gsConcepto
        End Get
        Set(ByVal value As String)
            gsConcepto = value
        End Set
    End Property
    Private gsConcepto As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("observacion")> Public Property Observacion() As String
        Get
            Return gsObservacion
        End Get
        Set(ByVal value As String)
            gsObservacion = value
        End Set
    End Property
    Private gsObservacion As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("CodCtivo")> Public Property CodCtivo() As String
        Get
            Return gsCodCtivo
        End Get
        Set(ByVal value As String)
            gsCodCtivo = value
        End Set
    End Property
    Private gsCodCtivo As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("ProductoPrestamo")> Public Property ProductoPrestamo() As String
        Get
            Return gsProductoPrestamo
        End Get
        Set(ByVal value As String)
            gsProductoPrestamo = value
        End Set
    End Property
    Private gsProductoPrestamo As String

    ''' <summary>
    ''' Integer and Double properties are value types, so XmlSerializer always writes them; a detail
    ''' that never had a count set goes out as CantidadTitulos="0".
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("CantidadTitulos")> Public Property CantidadTitulos() As Integer
        Get
            Return giCantidadTitulos
        End Get
        Set(ByVal value As Integer)
            giCantidadTitulos = value
        End Set
    End Property
    Private giCantidadTitulos As Integer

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

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("ValorCuotaTotal")> Public Property ValorCuotaTotal() As Double
        Get
            Return gdValorCuotaTotal
        End Get
        Set(ByVal value As Double)
            gdValorCuotaTotal = value
        End Set
    End Property
    Private gdValorCuotaTotal As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("VCompra")> Public Property VCompra() As Double
        Get
            Return gdValorCompra
        End Get
        Set(ByVal value As Double)
            gdValorCompra = value
        End Set
    End Property
    Private gdValorCompra As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal value As String)
            gsCtivo = value
        End Set
    End Property
    Private gsCtivo As String

    ''' <summary>
    ''' IdPrestamo is a Double here, as in ProyNovedadDetalle and ProyPagosDetalle, but
    ''' ProyPagosFDetalle holds it as a Decimal, so copying it between those types needs a
    ''' conversion.
    ''' </summary>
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
    ''' XMLFlujos and XMLTrx hold XML text as attribute values; the serializer escapes its angle
    ''' brackets and quotes on write and unescapes them on read, so the value comes back as a string
    ''' and not as parsed elements.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("XMLFlujos")> Public Property XMLFlujos() As String
        Get
            Return gsXMLFlujos
        End Get
        Set(ByVal value As String)
            gsXMLFlujos = value
        End Set
    End Property
    Private gsXMLFlujos As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("XMLTrx")> Public Property XMLTrx() As String
        Get
            Return gsXMLTrx
        End Get
        Set(ByVal value As String)
            gsXMLTrx = value
        End Set
    End Property
    Private gsXMLTrx As String

    ''' <summary>
    ''' MemberwiseClone copies every field, including the backing fields of the auto-implemented
    ''' properties below. All fields are strings, Integers or Doubles, so setting a property on the
    ''' copy leaves the original as it was.
    ''' </summary>
    Public Function ShallowCopy() As ProyCompraDetalle
        Return DirectCast(MemberwiseClone(), ProyCompraDetalle)
    End Function
    ''' <summary>
    ''' These auto-implemented properties serialize like the ones above. An unset Proyecto,
    ''' ProyVentaAsoc or SpreadRetenido is Nothing and gets no XML attribute, while StatusDetalle is
    ''' always written, as 0 by default.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Proyecto")> Public Property Proyecto As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("ProyVentaAsoc")> Public Property ProyVentaAsoc As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("SpreadRetenido")> Public Property SpreadRetenido As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("StatusDetalle")> Public Property StatusDetalle As Integer
End Class
