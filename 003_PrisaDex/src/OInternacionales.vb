' Holds one record of international-operation data: thirteen Integer indicators, a Decimal amount
' and seven strings for entity, currency, product, city, country and the "Maneja" value. There is
' no behaviour beyond storing values. Every property passes straight through to its private field,
' and no setter checks or normalises input, so any Integer or Nothing string is kept as given. The
' same object can pass through three serializers. The binary formatter copies the private fields.
' The DataContract serializer uses the DataMember properties under their property names.
' XmlSerializer writes every property as an attribute of the "OInternacionales" element, using the
' names given in XmlAttribute.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System
<Serializable()>
<DataContract()>
<XmlRoot("OInternacionales")>
Public Class OInternacionales
    ''' <summary>
    ''' Spelled bOInternaciolaes; property b is the only member that reads or writes it.
    ''' </summary>
    Private bOInternaciolaes As Integer
    Private bTransferencias As Integer
    Private bimportacion As Integer
    Private bexportacion As Integer
    Private bInversiones As Integer
    Private bCapital As Integer
    Private bCobranzas As Integer
    Private bGiros As Integer
    Private bStandby As Integer
    Private bGarantias As Integer
    Private bAdministra As Integer
    Private bEjerce As Integer
    Private bOstenta As Integer
    Private sentidad As String
    Private dmonto As Decimal
    Private smoneda As String
    Private sidentificacionP As String
    Private stipoP As String
    Private sciudad As String
    Private spais As String
    Private sManeja As String
    ''' <summary>
    ''' The XML attribute is "Maneja" but the property is Meneja, so XmlSerializer uses "Maneja"
    ''' while the DataContract serializer names the member "Meneja". A rename has to keep both
    ''' formats in step.
    ''' </summary>
    <XmlAttribute("Maneja"), DataMember>
    Public Property Meneja As String
        Get
            Return sManeja
        End Get
        Set(value As String)
            sManeja = value
        End Set
    End Property


    ''' <summary>
    ''' The root element and this attribute share the name OInternacionales, so a document looks
    ''' like &lt;OInternacionales OInternacionales="1" Transferencias="0" .../&gt;. The DataContract
    ''' member is named b.
    ''' </summary>
    <DataMember, XmlAttribute("OInternacionales")>
    Public Property b As Integer
        Get
            Return bOInternaciolaes
        End Get
        Set(value As Integer)
            bOInternaciolaes = value
        End Set
    End Property


    <DataMember, XmlAttribute("Transferencias")>
    Public Property Transferencias As Integer
        Get
            Return bTransferencias
        End Get
        Set(value As Integer)
            bTransferencias = value
        End Set
    End Property


    ''' <summary>
    ''' An unset indicator reads 0 and is still written as "0". A missing attribute also
    ''' deserializes to 0, so after a round trip an explicit 0 cannot be told apart from an omitted
    ''' value.
    ''' </summary>
    <DataMember, XmlAttribute("Importacion")>
    Public Property Importacion As Integer
        Get
            Return bimportacion
        End Get
        Set(value As Integer)
            bimportacion = value
        End Set
    End Property


    <DataMember, XmlAttribute("Exportacion")>
    Public Property Exportacion As Integer
        Get
            Return bexportacion
        End Get
        Set(value As Integer)
            bexportacion = value
        End Set
    End Property


    <DataMember, XmlAttribute("Inversiones")>
    Public Property Inversiones As Integer
        Get
            Return bInversiones
        End Get
        Set(value As Integer)
            bInversiones = value
        End Set
    End Property


    <DataMember, XmlAttribute("Capital")>
    Public Property Capital As Integer
        Get
            Return bCapital
        End Get
        Set(value As Integer)
            bCapital = value
        End Set
    End Property


    <DataMember, XmlAttribute("Cobranzas")>
    Public Property Cobranzas As Integer
        Get
            Return bCobranzas
        End Get
        Set(value As Integer)
            bCobranzas = value
        End Set
    End Property


    <DataMember, XmlAttribute("Giros")>
    Public Property Giros As Integer
        Get
            Return bGiros
        End Get
        Set(value As Integer)
            bGiros = value
        End Set
    End Property


    <DataMember, XmlAttribute("Standby")>
    Public Property Standby As Integer
        Get
            Return bStandby
        End Get
        Set(value As Integer)
            bStandby = value
        End Set
    End Property


    <DataMember, XmlAttribute("GarantiasBancarias")>
    Public Property GarantiasBancarias As Integer
        Get
            Return bGarantias
        End Get
        Set(value As Integer)
            bGarantias = value
        End Set
    End Property


    <DataMember, XmlAttribute("AdministraRecursos")>
    Public Property AdministraRecursos As Integer
        Get
            Return bAdministra
        End Get
        Set(value As Integer)
            bAdministra = value
        End Set
    End Property


    <DataMember, XmlAttribute("EjercePoder")>
    Public Property EjercePoder As Integer
        Get
            Return bEjerce
        End Get
        Set(value As Integer)
            bEjerce = value
        End Set
    End Property


    <DataMember, XmlAttribute("OstentaReconocimiento")>
    Public Property OstentaReconocimiento As Integer
        Get
            Return bOstenta
        End Get
        Set(value As Integer)
            bOstenta = value
        End Set
    End Property


    <DataMember, XmlAttribute("Entidad")>
    Public Property Entidad As String
        Get
            Return sentidad
        End Get
        Set(value As String)
            sentidad = value
        End Set
    End Property


    ''' <summary>
    ''' XmlSerializer writes a Decimal attribute in invariant form, such as Monto="1500.25",
    ''' whatever the machine's culture. An unset amount is 0 and is still written, unlike a Nothing
    ''' string attribute, which is left out of the element.
    ''' </summary>
    <DataMember, XmlAttribute("Monto")>
    Public Property Monto As Decimal
        Get
            Return dmonto
        End Get
        Set(value As Decimal)
            dmonto = value
        End Set
    End Property


    ''' <summary>
    ''' Free text with no link to Monto; any string, including Nothing, is stored as given.
    ''' </summary>
    <DataMember, XmlAttribute("Moneda")>
    Public Property Moneda As String

        Get
            Return smoneda
        End Get
        Set(value As String)
            smoneda = value
        End Set
    End Property


    <DataMember, XmlAttribute("identificacionProducto")>
    Public Property identificacionProducto As String
        Get
            Return sidentificacionP
        End Get
        Set(value As String)
            sidentificacionP = value
        End Set
    End Property


    <DataMember, XmlAttribute("tipoProducto")>
    Public Property tipoProducto As String
        Get
            Return stipoP
        End Get
        Set(value As String)
            stipoP = value
        End Set
    End Property


    <DataMember, XmlAttribute("Ciudad")>
    Public Property Ciudad As String
        Get
            Return sciudad
        End Get
        Set(value As String)
            sciudad = value
        End Set
    End Property


    <DataMember, XmlAttribute("Pais")>
    Public Property Pais As String
        Get
            Return spais
        End Get
        Set(value As String)
            spais = value
        End Set
    End Property

End Class
