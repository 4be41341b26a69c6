' Carries a payment project for XML and data-contract transfer: the shared Proyecto fields,
' payment amounts and a process date, several identifiers and two lists of child records.
' Properties that repeat a Proyecto name read and write through MyBase. The rest keep their own
' fields or auto-implemented storage. XmlConceptos and XmlDescuentos carry further XML as
' attribute text. No member here computes or validates anything; values come from the caller or a
' serializer.
Imports System.Collections.Generic
Imports System.Xml.Serialization

''' <summary>
''' Payment project. It inherits Proyecto; the Proyecto members it repeats keep their values in
''' Proyecto, so code holding it as a Proyecto reads the same project. CodCtivo is a Decimal here
''' and is stored as the Int32 Proyecto.CodCtivo, which carries it in XML.
''' </summary>
<XmlRoot("ProyPagos")> <Serializable> <System.Runtime.Serialization.DataContract()> Public Class ProyPagos
    Inherits Proyecto

    ''' <summary>
    ''' Has no DataMember here: the data contract carries Proyecto.EstadoGeneral, and in XML it is
    ''' the same EstadoGeneral attribute.
    ''' </summary>
    <XmlAttribute("EstadoGeneral")> Public Property EstadoGeneral() As String
        Get
            Return MyBase.EstadoGeneral
        End Get
        Set(ByVal value As String)
            MyBase.EstadoGeneral = value
        End Set
    End Property

    ''' <summary>
    ''' Redeclaring a base member with the same name hides it implicitly, as if Shadows were
    ''' written, so which property a caller reaches depends on whether it holds a ProyPagos or a
    ''' Proyecto.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoPA")> Public Property EstadoPA() As String
        Get
            Return MyBase.EstadoPA
        End Get
        Set(ByVal value As String)
            MyBase.EstadoPA = value
        End Set
    End Property

    ''' <summary>
    ''' The getter widens Int32 to Decimal without loss. The setter uses CInt, which rounds to the
    ''' nearest integer with ties to even: 12.5 stores 12, 13.5 stores 14 and 12.7 stores 13, so any
    ''' fraction is lost. A value outside the Int32 range throws OverflowException and leaves the
    ''' stored code unchanged.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlIgnore()> Public Property CodCtivo() As Decimal
        Get
            Return MyBase.CodCtivo
        End Get
        Set(ByVal value As Decimal)
            MyBase.CodCtivo = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' RCaja has its own field; as a Decimal it keeps exact decimal digits, unlike the Double
    ''' ValorPago and ValorPagaduria.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("RCaja")> Public Property RCaja() As Decimal
        Get
            Return gdRCaja
        End Get
        Set(ByVal value As Decimal)
            gdRCaja = value
        End Set
    End Property
    Private gdRCaja As Decimal

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoA")> Public Property EstadoA() As String
        Get
            Return MyBase.EstadoA
        End Get
        Set(ByVal value As String)
            MyBase.EstadoA = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("EstadoP")> Public Property EstadoP() As String
        Get
            Return MyBase.EstadoP
        End Get
        Set(ByVal value As String)
            MyBase.EstadoP = value
        End Set
    End Property

    ''' <summary>
    ''' Each DPago item is written as an upper-case DPAGO element directly under the root, with no
    ''' wrapping element.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("DPAGO")> Public Property DPago() As List(Of DPago)
        Get
            Return goPago
        End Get
        Set(ByVal value As List(Of DPago))
            goPago = value
        End Set
    End Property
    Private goPago As List(Of DPago)

    ''' <summary>
    ''' Items are of type ProYPagoDetalle, and each is written as a ProyPagosDetalle element
    ''' directly under the root.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlElement("ProyPagosDetalle")> Public Property Detalle() As List(Of ProYPagoDetalle)
        Get
            Return goDetalle
        End Get
        Set(ByVal value As List(Of ProYPagoDetalle))
            goDetalle = value
        End Set
    End Property
    Private goDetalle As List(Of ProYPagoDetalle)

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Nombre")> Public Property Nombre() As String
        Get
            Return MyBase.Nombre
        End Get
        Set(ByVal value As String)
            MyBase.Nombre = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("IdLorrinix")> Public Property IdLorrinix() As String
        Get
            Return MyBase.IdLorrinix
        End Get
        Set(ByVal value As String)
            MyBase.IdLorrinix = value
        End Set
    End Property

    ''' <summary>
    ''' The data contract uses the property name TDocPagaduria while XML uses TDocPag; NDocPagaduria
    ''' and NDocPag split the same way.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("TDocPag")> Public Property TDocPagaduria() As String
        Get
            Return gsTDocPag
        End Get
        Set(ByVal value As String)
            gsTDocPag = value
        End Set
    End Property
    Private gsTDocPag As String

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NDocPag")> Public Property NDocPagaduria() As String
        Get
            Return gsNDocPag
        End Get
        Set(ByVal value As String)
            gsNDocPag = value
        End Set
    End Property
    Private gsNDocPag As String


    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Ctivo")> Public Property Ctivo() As String
        Get
            Return MyBase.Ctivo
        End Get
        Set(ByVal value As String)
            MyBase.Ctivo = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("FCreacion")> Public Property FCreacion() As Date
        Get
            Return MyBase.FCreacion
        End Get
        Set(ByVal value As Date)
            MyBase.FCreacion = value
        End Set
    End Property

    ''' <summary>
    ''' FProceso has its own field, separate from the inherited FCreacion. An unset value is
    ''' DateTime.MinValue, and as a value type it is still written to XML.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("FProceso")> Public Property FProceso() As Date
        Get
            Return gsFProceso
        End Get
        Set(ByVal value As Date)
            gsFProceso = value
        End Set
    End Property
    Private gsFProceso As Date

    ''' <summary>
    ''' Proyecto stores this as an Integer, so a value set here reads back in normalised form: "007"
    ''' reads as "7".
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("NoOperaciones")> Public Property NoOperaciones() As String
        Get
            Return MyBase.NoOperaciones
        End Get
        Set(ByVal value As String)
            MyBase.NoOperaciones = value
        End Set
    End Property

    ''' <summary>
    ''' ValorPago and ValorPagaduria are independent Doubles; nothing here checks them against each
    ''' other or against the detail lists.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <XmlAttribute("ValorPago")> Public Property ValorPago() As Double
        Get
            Return gsValorPago
        End Get
        Set(ByVal value As Double)
            gsValorPago = value
        End Set
    End Property
    Private gsValorPago As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("ValorPagaduria")> Public Property ValorPagaduria() As Double
        Get
            Return gsValorPagaduria
        End Get
        Set(ByVal value As Double)
            gsValorPagaduria = value
        End Set
    End Property
    Private gsValorPagaduria As Double

    <System.Runtime.Serialization.DataMember()> <XmlAttribute("Estado")> Public Property Estado() As String
        Get
            Return MyBase.Estado
        End Get
        Set(ByVal value As String)
            MyBase.Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Inside this class the name Proyecto now resolves to this String property, so any reference
    ''' to the base type here has to be qualified.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Proyecto")> Public Property Proyecto As String
    ''' <summary>
    ''' IdDiario, IdCuenta and ValorReferencia are value types and are always written, as 0 when
    ''' unset; the String properties are left out while they are Nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdDiario")> Public Property IdDiario As Long
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdKatios")> Public Property IdKatios As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdCuenta")> Public Property IdCuenta As Decimal
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CodPagaduria")> Public Property CodPagaduria As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("ValorReferencia")> Public Property ValorReferencia As Decimal
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("TipoPago")> Public Property TipoPago As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdDetallePuente")> Public Property IdDetallePuente As String
    ''' <summary>
    ''' XmlConceptos and XmlDescuentos hold XML text as attribute strings; the serializer escapes it
    ''' on write, and a reader gets back a string it must parse itself.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("XmlConceptos")> Public Property XmlConceptos As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("XmlDescuentos")> Public Property XmlDescuentos As String
End Class
