' Carries one detail line as a DPUENTE element. Its thirteen values sit in private fields behind
' public pass-through properties, which XmlSerializer reads and writes as attributes and the
' data-contract serializer as members. No property checks or changes its value, and none depends
' on another, so the order in which a caller sets them does not matter.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Runtime.Serialization
<Serializable> _
<XmlRoot("DPUENTE")> _
<DataContract()> _
Public Class DetallePuente

    Private gsIdDiario As String
    Private gsIdDetalle As String
    Private gsIdCuenta As String
    Private gsMemo As String
    Private gsNombre As String
    Private gdValor As Decimal
    Private gsTDocT As String
    Private gsNDocT As String
    ''' <summary>
    ''' Despite its prefix, this field is a Date, so it can never be Nothing. An unassigned value is
    ''' Date.MinValue, and it is still serialized.
    ''' </summary>
    Private gsFechaEfectiva As Date
    Private gsNombreT As String
    Private gsCtivo As String
    Private gsDocumento As String
    Private gsIdPrestamo As String

    <DataMember()> _
      <XmlAttribute("IdPrestamo")> _
    Property IdPrestamo() As String
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal value As String)
            gsIdPrestamo = value
        End Set
    End Property


    <DataMember()> _
    <XmlAttribute("TDocT")> _
    Property TDocT() As String
        Get
            Return gsTDocT
        End Get
        Set(ByVal value As String)
            gsTDocT = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("NDocT")> _
    Property NDocT() As String
        Get
            Return gsNDocT
        End Get
        Set(ByVal value As String)
            gsNDocT = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes FechaEfectiva as an xs:dateTime string, so the time of day is kept
    ''' along with the date.
    ''' </summary>
    <DataMember()> _
      <XmlAttribute("FechaEfectiva")> _
    Property FechaEfectiva() As Date
        Get
            Return gsFechaEfectiva
        End Get
        Set(ByVal value As Date)
            gsFechaEfectiva = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("NombreT")> _
    Property NombreT() As String

        Get
            Return gsNombreT
        End Get
        Set(ByVal value As String)
            gsNombreT = value
        End Set
    End Property

    ''' <summary>
    ''' Ctivo is a String here, while the property of the same name in Transacciones is an Int32, so
    ''' copying a value between them needs an explicit conversion.
    ''' </summary>
    <DataMember()> _
            <XmlAttribute("Ctivo")> _
    Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal value As String)
            gsCtivo = value
        End Set

    End Property

    <DataMember()> _
    <XmlAttribute("Documento")> _
    Property Documento() As String
        Get
            Return gsDocumento
        End Get
        Set(ByVal value As String)
            gsDocumento = value
        End Set
    End Property

    <DataMember()> _
            <XmlAttribute("IdDiario")> _
    Property IdDiario() As String
        Get
            Return gsIdDiario
        End Get
        Set(ByVal value As String)
            gsIdDiario = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("IdDetalle")> _
    Property IdDetalle() As String
        Get
            Return gsIdDetalle
        End Get
        Set(ByVal value As String)
            gsIdDetalle = value
        End Set
    End Property

    ''' <summary>
    ''' IdCuenta has the same attribute name and String type as Cuenta.IdCuenta, so values from the
    ''' two classes can be compared directly as strings.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("IdCuenta")> _
    Property IdCuenta() As String
        Get
            Return gsIdCuenta
        End Get
        Set(ByVal value As String)
            gsIdCuenta = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Memo")> _
    Property Memo() As String
        Get
            Return gsMemo
        End Get
        Set(ByVal value As String)
            gsMemo = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Nombre")> _
    Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(ByVal value As String)
            gsNombre = value
        End Set
    End Property

    ''' <summary>
    ''' Valor is Decimal and defaults to 0, so an unset amount still appears in the XML as Valor="0"
    ''' rather than being left out.
    ''' </summary>
    <DataMember()> _
    <XmlAttribute("Valor")> _
    Property Valor() As Decimal
        Get
            Return gdValor
        End Get
        Set(ByVal value As Decimal)
            gdValor = value
        End Set
    End Property

End Class
