' Holds one payment detail line with IdPrestamo, CuotaPagar, ValorAPagar, a description, Ctivo, an
' XML payload and a Proyecto number, each a plain stored property. Unlike the other detail
' classes, most members are written as child elements. Only the three auto-implemented properties
' at the end are attributes.
Imports System.Xml.Serialization

<XmlRoot("ProyPagosFDetalle")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyPagosFDetalle
    ''' <summary>
    ''' IdPrestamo, CuotaPagar and ValorAPagar are Decimals and hold exact decimal values, unlike
    ''' the Double amounts in the other detail classes.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("IdPrestamo")> Public Property IdPrestamo() As Decimal
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal value As Decimal)
            gsIdPrestamo = value
        End Set
    End Property
    Private gsIdPrestamo As Decimal

    <System.Runtime.Serialization.DataMember()> <XmlElement("CuotaPagar")> Public Property CuotaPagar() As Decimal
        Get
            Return gdCuotaPagar
        End Get
        Set(ByVal value As Decimal)
            gdCuotaPagar = value
        End Set
    End Property
    Private gdCuotaPagar As Decimal

    <System.Runtime.Serialization.DataMember()> <XmlElement("ValorAPagar")> Public Property ValorAPagar() As Decimal
        Get
            Return gsValorPagar
        End Get
        Set(ByVal value As Decimal)
            gsValorPagar = value
        End Set
    End Property
    Private gsValorPagar As Decimal

    ''' <summary>
    ''' XmlTrx is an element, so XML text set here is escaped into the element content and comes
    ''' back as a string on read.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("XmlTrx")> Public Property XmlTrx() As String
        Get
            Return gxXmlTrx
        End Get
        Set(ByVal value As String)
            gxXmlTrx = value
        End Set
    End Property
    Private gxXmlTrx As String

    <System.Runtime.Serialization.DataMember()> <XmlElement("Descripcion")> Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal value As String)
            gsDescripcion = value
        End Set
    End Property
    Private gsDescripcion As String

    <System.Runtime.Serialization.DataMember()> <XmlElement("Ctivo")> Public Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal value As String)
            gsCtivo = value
        End Set
    End Property
    Private gsCtivo As String

    ''' <summary>
    ''' Inside this class the name Proyecto resolves to this Decimal property. The PrisaDex.Proyecto
    ''' type has to be qualified if it is referenced here.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("Proyecto")> Public Property Proyecto() As Decimal
        Get
            Return gsProyecto
        End Get
        Set(ByVal value As Decimal)
            gsProyecto = value
        End Set
    End Property
    Private gsProyecto As Decimal

    ''' <summary>
    ''' CodCtivo here is a String, while ProyPagosDetalle holds a Decimal and Proyecto an Int32, so
    ''' moving it between these types needs a conversion; a value such as "12A" would not convert to
    ''' either. StatusDetalle is always written, as 0 when unset.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("ProyectoPF")> Public Property ProyectoPF As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("StatusDetalle")> Public Property StatusDetalle As Integer
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CodCtivo")> Public Property CodCtivo As String
End Class
