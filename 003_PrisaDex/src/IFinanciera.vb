' Holds a person's financial figures: income, expenses, assets, liabilities, fees, leases and
' several itemised income, expense and liability amounts, plus a declaration text. Every amount is
' a Decimal stored as given, including negatives, with no totals, signs or ranges enforced between
' them, and is serialized as an attribute of a FINANCIERO element. Because Decimal is a value
' type, XmlSerializer always writes every amount, so a figure never set reads back as 0 and cannot
' be told from a real zero.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Xml

<Serializable()>
<XmlRoot("FINANCIERO")>
<DataContract()>
Public Class IFinanciera
    ''' <summary>
    ''' Decimal keeps exact base-10 amounts, so money values such as 0.1 add up without binary
    ''' rounding error.
    ''' </summary>
    Private gdIngresos As Decimal
    Private gdGastos As Decimal
    Private gdActivos As Decimal
    Private gdPasivos As Decimal
    Private gsDeclaracion As String
    Private gdHonorarios As Decimal
    Private gdArrendamientos As Decimal
    Private gdIFinancieros As Decimal
    Private gdIGastos As Decimal
    Private gdIGCVehiculo As Decimal
    Private gdIGTC As Decimal

    Private gdGOCuotas As Decimal
    Private gdGGFamiliares As Decimal

    ''' <summary>
    ''' OtrosPasivos and OtrosIngresos are separate from Pasivos and Ingresos, and no property here
    ''' adds one into the other.
    ''' </summary>
    Private gdOtrosPasivos As Decimal
    Private gdOtrosIngresos As Decimal

    Private gdGOGastos As Decimal

    ''' <summary>
    ''' XmlSerializer formats these Decimals with the invariant culture and keeps their scale, so
    ''' 1234.50 is written as "1234.50" with a dot on any server locale and parsed back the same
    ''' way.
    ''' </summary>
    <XmlAttribute("GOGastos")>
    <DataMember()>
    Public Property GOGastos() As Decimal
        Get
            Return Me.gdGOGastos
        End Get
        Set(ByVal value As Decimal)
            Me.gdGOGastos = value
        End Set
    End Property

    <XmlAttribute("OtrosIngresos")>
    <DataMember()>
    Public Property OtrosIngresos() As Decimal
        Get
            Return Me.gdOtrosIngresos
        End Get
        Set(ByVal value As Decimal)
            Me.gdOtrosIngresos = value
        End Set
    End Property

    <XmlAttribute("OtrosPasivos")>
    <DataMember()>
    Public Property OtrosPasivos() As Decimal
        Get
            Return Me.gdOtrosPasivos
        End Get
        Set(ByVal value As Decimal)
            Me.gdOtrosPasivos = value
        End Set
    End Property

    <XmlAttribute("GGFamiliares")>
    <DataMember()>
    Public Property GGFamiliares() As Decimal
        Get
            Return Me.gdGGFamiliares
        End Get
        Set(ByVal value As Decimal)
            Me.gdGGFamiliares = value
        End Set
    End Property

    <XmlAttribute("GOCuotas")>
    <DataMember()>
    Public Property GOCuotas() As Decimal
        Get
            Return Me.gdGOCuotas
        End Get
        Set(ByVal value As Decimal)
            Me.gdGOCuotas = value
        End Set
    End Property

    <XmlAttribute("IGTC")>
    <DataMember()>
    Public Property IGTC() As Decimal
        Get
            Return Me.gdIGTC
        End Get
        Set(ByVal value As Decimal)
            Me.gdIGTC = value
        End Set
    End Property

    <XmlAttribute("IGCVehiculo")>
    <DataMember()>
    Public Property IGCVehiculo() As Decimal
        Get
            Return Me.gdIGCVehiculo
        End Get
        Set(ByVal value As Decimal)
            Me.gdIGCVehiculo = value
        End Set
    End Property

    ''' <summary>
    ''' IGastos, IFinancieros and IGCVehiculo each map to their own field and to an XML attribute of
    ''' the same name; Gastos is not derived from any of them.
    ''' </summary>
    <XmlAttribute("IGastos")>
    <DataMember()>
    Public Property IGastos() As Decimal
        Get
            Return Me.gdIGastos
        End Get
        Set(ByVal value As Decimal)
            Me.gdIGastos = value
        End Set
    End Property

    <XmlAttribute("IFinancieros")>
    <DataMember()>
    Public Property IFinancieros() As Decimal
        Get
            Return Me.gdIFinancieros
        End Get
        Set(ByVal value As Decimal)
            Me.gdIFinancieros = value
        End Set
    End Property

    <XmlAttribute("Arrendamientos")>
    <DataMember()>
    Public Property Arrendamientos() As Decimal
        Get
            Return Me.gdArrendamientos
        End Get
        Set(ByVal value As Decimal)
            Me.gdArrendamientos = value
        End Set
    End Property

    <XmlAttribute("Honorarios")>
    <DataMember()>
    Public Property Honorarios() As Decimal
        Get
            Return Me.gdHonorarios
        End Get
        Set(ByVal value As Decimal)
            Me.gdHonorarios = value
        End Set
    End Property

    <XmlAttribute("Gastos")>
    <DataMember()>
    Public Property Gastos() As Decimal
        Get
            Return Me.gdGastos
        End Get
        Set(ByVal value As Decimal)
            Me.gdGastos = value
        End Set
    End Property

    <XmlAttribute("Activos")>
    <DataMember()>
    Public Property Activos() As Decimal
        Get
            Return Me.gdActivos
        End Get
        Set(ByVal value As Decimal)
            Me.gdActivos = value
        End Set
    End Property

    <XmlAttribute("Pasivos")>
    <DataMember()>
    Public Property Pasivos() As Decimal
        Get
            Return Me.gdPasivos
        End Get
        Set(ByVal value As Decimal)
            Me.gdPasivos = value
        End Set
    End Property

    <XmlAttribute("Ingresos")>
    <DataMember()>
    Public Property Ingresos() As Decimal
        Get
            Return Me.gdIngresos
        End Get
        Set(ByVal value As Decimal)
            Me.gdIngresos = value
        End Set
    End Property


    ''' <summary>
    ''' Declaracion is the only non-numeric member. Left Nothing, it is omitted from the XML, unlike
    ''' the amounts, which are always written.
    ''' </summary>
    <XmlAttribute("Declaracion")>
    <DataMember()>
    Public Property Declaracion() As String
        Get
            Return Me.gsDeclaracion
        End Get
        Set(ByVal value As String)
            Me.gsDeclaracion = value
        End Set
    End Property

End Class
