' Describes a funding party as a Persona subtype that adds rate, annuity, reserve, account,
' template, process, contact and methodology settings. Each setting is a private field behind a
' plain read/write property, with no checks and no links between properties. XmlSerializer writes
' each property as an attribute of a FONDEADOR element under its XmlAttribute name,
' DataContractSerializer writes the property names, and runtime serialization copies the fields.
' Value-type properties are always emitted, so an unset number goes out as 0, an unset flag as
' false and an unset FechaLimiteVTA as the minimum date.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Xml

<Serializable()>
<DataContract()>
<XmlRoot("FONDEADOR")>
Public Class Fondeador
    Inherits Persona
    Private giAnualidad As Integer
    Private gdTasa As Decimal
    Private gbHabiles As Boolean
    Private gdFReserva As Decimal
    Private gdFReserva2 As Decimal
    Private gbAplicaIva As Boolean
    Private gbISeguros As Boolean
    ''' <summary>
    ''' PRetenida is a Double, while Tasa, FReserva and FReserva2 are Decimals, so this value
    ''' carries binary floating-point rounding (0.1 + 0.2 is not exactly 0.3).
    ''' </summary>
    Private gdPRetenida As Double
    Private gsProcesoFR As String
    Private gsProcesoFRDesc As String
    Private gsPlantillaE As String
    Private gsPlantillaT As String
    Private gsPlantilla As String
    Private gsPlantillaDesc As String
    Private gsPlantillaN1 As String
    ''' <summary>
    ''' Account identifiers are Longs. An account that was never set serializes as 0, and readers
    ''' cannot tell that apart from an explicit 0.
    ''' </summary>
    Private glCuentaFR As Long
    Private glCuentaFR2 As Long
    Private gsDAnualidad As String
    Private gsNombreContacto As String
    Private gsCargo As String
    Private gsFDCuentaRecaudo As String
    Private gbXMilContable As Boolean
    Private gbIncrementaDTF As Boolean
    Private gdFechaLimiteVTA As Date
    Private gstipoCtivo As String
    Private gdCodCtivo As Decimal
    Private gsValidaciones As String
    Private gsFDMetodologiaPago As String
    Private gsCondicionesOperacion As String
    ''' <summary>
    ''' This field is a Boolean whatever its prefix suggests; AplicaReCompraParcial reads and writes
    ''' it as a flag.
    ''' </summary>
    Private gsAplicaReCompraParcial As Boolean
    ''' <summary>
    ''' Holds XML markup as one string, exposed through XMLATRIBUTOS.
    ''' </summary>
    Private xmlAtributosProyectos As String

    ''' <summary>
    ''' A Double, so ValorFondeador keeps fractional amounts even though the prefix suggests an
    ''' integer.
    ''' </summary>
    Private giValorFondeador As Double
    Private gsMetodologia As String
    Private gbDiasExactos As Boolean
    Private gsMetodologiaSpread As String

    ''' <summary>
    ''' DataContractSerializer orders members alphabetically, with Persona's members first, so the
    ''' declaration order here does not affect that output.
    ''' </summary>
    <XmlAttribute("MetodologiaSpread")>
    <DataMember()>
    Public Property MetodologiaSpread() As String
        Get
            Return Me.gsMetodologiaSpread
        End Get
        Set(ByVal value As String)
            Me.gsMetodologiaSpread = value
        End Set
    End Property

    <XmlAttribute("PRetenida")>
    <DataMember()>
    Public Property PRetenida() As Double
        Get
            Return Me.gdPRetenida
        End Get
        Set(ByVal value As Double)
            Me.gdPRetenida = value
        End Set
    End Property

    <XmlAttribute("Metodologia")>
    <DataMember()>
    Public Property Metodologia() As String
        Get
            Return Me.gsMetodologia
        End Get
        Set(ByVal value As String)
            Me.gsMetodologia = value
        End Set
    End Property

    <XmlAttribute("DiasExactos")>
    <DataMember()>
    Public Property DiasExactos() As Boolean
        Get
            Return Me.gbDiasExactos
        End Get
        Set(ByVal value As Boolean)
            Me.gbDiasExactos = value
        End Set
    End Property

    <XmlAttribute("ValorFondeador")>
    <DataMember()>
    Public Property ValorFondeador() As Double
        Get
            Return Me.giValorFondeador
        End Get
        Set(ByVal value As Double)
            Me.giValorFondeador = value
        End Set
    End Property

    ''' <summary>
    ''' As an attribute value, the embedded XML text is escaped (&lt; becomes &amp;lt;, &amp;
    ''' becomes &amp;amp;). It comes back on deserialization as the same string, not as child
    ''' elements, so any parsing is left to the caller.
    ''' </summary>
    <XmlAttribute("XMLATRIBUTOS")>
    <DataMember()>
    Public Property XMLATRIBUTOS() As String
        Get
            Return Me.xmlAtributosProyectos
        End Get
        Set(ByVal value As String)
            Me.xmlAtributosProyectos = value
        End Set
    End Property

    <XmlAttribute("CondicionesOperacion")>
    <DataMember()>
    Public Property CondicionesOperacion() As String
        Get
            Return Me.gsCondicionesOperacion
        End Get
        Set(ByVal value As String)
            Me.gsCondicionesOperacion = value
        End Set
    End Property

    <XmlAttribute("AplicaReCompraParcial")>
    <DataMember()>
    Public Property AplicaReCompraParcial() As Boolean
        Get
            Return Me.gsAplicaReCompraParcial
        End Get
        Set(ByVal value As Boolean)
            Me.gsAplicaReCompraParcial = value
        End Set
    End Property


    <XmlAttribute("FDMetodologiaPago")>
    <DataMember()>
    Public Property FDMetodologiaPago() As String
        Get
            Return Me.gsFDMetodologiaPago
        End Get
        Set(ByVal value As String)
            Me.gsFDMetodologiaPago = value
        End Set
    End Property

    ''' <summary>
    ''' XMLValidaciones has the same shape as XMLATRIBUTOS: XML text carried inside one escaped
    ''' attribute.
    ''' </summary>
    <XmlAttribute("XMLValidaciones")>
    <DataMember()>
    Public Property XMLValidaciones() As String
        Get
            Return Me.gsValidaciones
        End Get
        Set(ByVal value As String)
            Me.gsValidaciones = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes this Decimal with the invariant culture, so the decimal separator is a
    ''' dot on any server locale.
    ''' </summary>
    <XmlAttribute("CodCtivo")>
    <DataMember()>
    Public Property CodCtivo() As Decimal
        Get
            Return Me.gdCodCtivo
        End Get
        Set(ByVal value As Decimal)
            Me.gdCodCtivo = value
        End Set
    End Property
    <XmlAttribute("tipoCtivo")>
    <DataMember()>
    Public Property tipoCtivo() As String
        Get
            Return Me.gstipoCtivo
        End Get
        Set(ByVal value As String)
            Me.gstipoCtivo = value
        End Set
    End Property

    ''' <summary>
    ''' Dates are written in xs:dateTime form. An unset value still goes out, as
    ''' 0001-01-01T00:00:00, because value types are never skipped.
    ''' </summary>
    <XmlAttribute("FechaLimiteVTA")>
    <DataMember()>
    Public Property FechaLimiteVTA() As Date
        Get
            Return Me.gdFechaLimiteVTA
        End Get
        Set(ByVal value As Date)
            Me.gdFechaLimiteVTA = value
        End Set
    End Property

    ''' <summary>
    ''' FDPlantillasDesc, FDPlantillas and FDPlantillasN1 are backed by gsPlantillaDesc, gsPlantilla
    ''' and gsPlantillaN1. PlantillaE and PlantillaT further down are separate fields.
    ''' </summary>
    <XmlAttribute("FDPlantillasDesc")>
    <DataMember()>
    Public Property FDPlantillasDesc() As String
        Get
            Return Me.gsPlantillaDesc
        End Get
        Set(ByVal value As String)
            Me.gsPlantillaDesc = value
        End Set
    End Property

    <XmlAttribute("FDPlantillas")>
    <DataMember()>
    Public Property FDPlantillas() As String
        Get
            Return Me.gsPlantilla
        End Get
        Set(ByVal value As String)
            Me.gsPlantilla = value
        End Set
    End Property

    <XmlAttribute("FDPlantillasN1")>
    <DataMember()>
    Public Property FDPlantillasN1() As String
        Get
            Return Me.gsPlantillaN1
        End Get
        Set(ByVal value As String)
            Me.gsPlantillaN1 = value
        End Set
    End Property

    <XmlAttribute("IncrementaDTF")>
    <DataMember()>
    Public Property IncrementaDTF() As Boolean
        Get
            Return Me.gbIncrementaDTF
        End Get
        Set(ByVal value As Boolean)
            Me.gbIncrementaDTF = value
        End Set
    End Property

    <XmlAttribute("XMilContable")>
    <DataMember()>
    Public Property XMilContable() As Boolean
        Get
            Return Me.gbXMilContable
        End Get
        Set(ByVal value As Boolean)
            Me.gbXMilContable = value
        End Set
    End Property

    <XmlAttribute("FDCuentaRecaudo")>
    <DataMember()>
    Public Property FDCuentaRecaudo() As String
        Get
            Return Me.gsFDCuentaRecaudo
        End Get
        Set(ByVal value As String)
            Me.gsFDCuentaRecaudo = value
        End Set
    End Property

    <XmlAttribute("NombreContacto")>
    <DataMember()>
    Public Property NombreContacto() As String
        Get
            Return Me.gsNombreContacto
        End Get
        Set(ByVal value As String)
            Me.gsNombreContacto = value
        End Set
    End Property
    ''' <summary>
    ''' Cargo is written as CargoContacto in XML but as Cargo by DataContractSerializer, so renaming
    ''' either side changes that format's payloads.
    ''' </summary>
    <XmlAttribute("CargoContacto")>
    <DataMember()>
    Public Property Cargo() As String
        Get
            Return Me.gsCargo
        End Get
        Set(ByVal value As String)
            Me.gsCargo = value
        End Set
    End Property

    ''' <summary>
    ''' CuentaFR2 and CuentaFR appear in XML as IdCuentaFR2 and IdCuentaFR.
    ''' </summary>
    <XmlAttribute("IdCuentaFR2")>
    <DataMember()>
    Public Property CuentaFR2() As Long
        Get
            Return Me.glCuentaFR2
        End Get
        Set(ByVal value As Long)
            Me.glCuentaFR2 = value
        End Set
    End Property

    <XmlAttribute("IdCuentaFR")>
    <DataMember()>
    Public Property CuentaFR() As Long
        Get
            Return Me.glCuentaFR
        End Get
        Set(ByVal value As Long)
            Me.glCuentaFR = value
        End Set
    End Property

    <XmlAttribute("PlantillaE")>
    <DataMember()>
    Public Property PlantillaE() As String
        Get
            Return Me.gsPlantillaE
        End Get
        Set(ByVal value As String)
            Me.gsPlantillaE = value
        End Set
    End Property

    <XmlAttribute("PlantillaT")>
    <DataMember()>
    Public Property PlantillaT() As String
        Get
            Return Me.gsPlantillaT
        End Get
        Set(ByVal value As String)
            Me.gsPlantillaT = value
        End Set
    End Property

    <XmlAttribute("ProcesoFR")>
    <DataMember()>
    Public Property ProcesoFR() As String
        Get
            Return Me.gsProcesoFR
        End Get
        Set(ByVal value As String)
            Me.gsProcesoFR = value
        End Set
    End Property

    <XmlAttribute("ProcesoFRDesc")>
    <DataMember()>
    Public Property ProcesoFRDesc() As String
        Get
            Return Me.gsProcesoFRDesc
        End Get
        Set(ByVal value As String)
            Me.gsProcesoFRDesc = value
        End Set
    End Property

    <XmlAttribute("ISeguros")>
    <DataMember()>
    Public Property ISeguros() As Boolean
        Get
            Return Me.gbISeguros
        End Get
        Set(ByVal value As Boolean)
            Me.gbISeguros = value
        End Set
    End Property

    <XmlAttribute("AplicaIva")>
    <DataMember()>
    Public Property AplicaIva() As Boolean
        Get
            Return Me.gbAplicaIva
        End Get
        Set(ByVal value As Boolean)
            Me.gbAplicaIva = value
        End Set
    End Property

    <XmlAttribute("Habiles")>
    <DataMember()>
    Public Property Habiles() As Boolean
        Get
            Return Me.gbHabiles
        End Get
        Set(ByVal value As Boolean)
            Me.gbHabiles = value
        End Set
    End Property

    <XmlAttribute("DAnualidad")>
    <DataMember()>
    Public Property DAnualidad() As String
        Get
            Return Me.gsDAnualidad
        End Get
        Set(ByVal value As String)
            Me.gsDAnualidad = value
        End Set
    End Property

    ''' <summary>
    ''' Anualidad is an Integer, while DAnualidad just above is a separate free-text field; the
    ''' class does not keep the two consistent.
    ''' </summary>
    <XmlAttribute("Anualidad")>
    <DataMember()>
    Public Property Anualidad() As Integer
        Get
            Return Me.giAnualidad
        End Get
        Set(ByVal value As Integer)
            Me.giAnualidad = value
        End Set
    End Property

    <XmlAttribute("Tasa")>
    <DataMember()>
    Public Property Tasa() As Decimal
        Get
            Return Me.gdTasa
        End Get
        Set(ByVal value As Decimal)
            Me.gdTasa = value
        End Set
    End Property

    ''' <summary>
    ''' FReserva and FReserva2 are independent Decimals, and nothing here enforces a range or an
    ''' ordering between them.
    ''' </summary>
    <XmlAttribute("FReserva")>
    <DataMember()>
    Public Property FReserva() As Decimal
        Get
            Return Me.gdFReserva
        End Get
        Set(ByVal value As Decimal)
            Me.gdFReserva = value
        End Set
    End Property

    <XmlAttribute("FReserva2")>
    <DataMember()>
    Public Property FReserva2() As Decimal
        Get
            Return Me.gdFReserva2
        End Get
        Set(ByVal value As Decimal)
            Me.gdFReserva2 = value
        End Set
    End Property

    ''' <summary>
    ''' These three are auto-implemented, so their values live in the hidden fields _CuotaTotal,
    ''' _TipoFondeador and _Cantidad, which are the names runtime field serialization records.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CuotaTotal")> Public Property CuotaTotal As Boolean
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("TipoFondeador")> Public Property TipoFondeador As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Cantidad")> Public Property Cantidad As Integer
End Class
