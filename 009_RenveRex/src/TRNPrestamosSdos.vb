' Defines two serializable data holders, PrestamosSdos with 32 Double, Integer and Date values and
' PrstmsLiquidaciones with nine values of a single entry. Neither class computes anything, and
' each property only reads or writes its backing field. Both classes are marked for XmlSerializer,
' for binary serialization and for DataContractSerializer. An object can therefore travel as an
' XML element with one attribute per property, or as a data contract keyed by property names. The
' attribute names are part of the XML format, so renaming one changes what existing readers and
' writers expect.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Data.SqlClient
Imports PrisaDex

''' <summary>
''' XmlSerializer writes a PRSTMSSALDOS element whose values are all attributes, since every
''' property carries XmlAttribute. DataContractSerializer uses the property names instead, because
''' no DataMember here gives a Name.
''' </summary>
<XmlRoot("PRSTMSSALDOS"), Serializable(), DataContract()> _
Public Class PrestamosSdos
    Private gdBUSURA As Double        'SALDO DE CAPITAL EN USURA
    Private giCcausadas As Integer            'Cantidad de cuotas causadas hasta la fecha
    ''' <summary>
    ''' The backing fields are the only state. Binary serialization under Serializable writes these
    ''' private fields by name, so renaming a field changes that format even though the XML and data
    ''' contract forms stay the same.
    ''' </summary>
    Private gdAPAGADO As Double
    Private gdSPAGADO As Double
    Private gdIPAGADO As Double
    Private gdKPAGADO As Double
    Private gdSaldoKFondeador As Double 'SALDO CAPITAL FONDEADOR
    Private giCpagadas As Integer             'Cantidad de cuotas pagadas hasta la fecha
    Private giCvencidas As Integer          'Cantidad de cuotas vencidas hasta la fecha
    Private gddFechaUltimoPago As Date      'Fecha del último pago
    Private gdCapitalVencido As Double      'Capital vencido
    Private gdSaldoAFavor As Double                 'Saldo a favor del prestamo
    ''' <summary>
    ''' Declared Double although the SCActual property is String, so each access to the property
    ''' converts the value.
    ''' </summary>
    Private gsSCActual As Double            'Saldo Capital actual
    Private gdInteresesCapital As Double    'Intereses acumulados sobre el saldo capital
    Private gdSaldoCapital As Double         'Saldo Capital + Intereses Capital
    Private gdSCAK As Double
    Private gdSCAI As Double
    Private gdSCAS As Double
    Private gdSCAA As Double
    Private gdIMTOTAL As Double
    Private gdISTOTAL As Double
    Private gdSaldoTitulos As Double
    Private giCPFondeador As Integer
    Private gdSCAAV As Double
    Private gdSaldoEfectivo As Double
    Private gdAVPAGADO As Double
    Private gdSCAPL As Double
    Private gdSCAGAC As Double
    ''' <summary>
    ''' In VB a single As clause applies to every name in the list, so all three fields are Double.
    ''' </summary>
    Private gdPLPagado, gdFEPagado, gdGACPagado As Double
    Private gdSCAFE As Double

    ''' <summary>
    ''' The attribute name matches the property. XmlSerializer writes numbers in invariant-culture
    ''' form, whatever the machine's regional settings.
    ''' </summary>
    <XmlAttribute("SCAPL"), DataMember()> _
    Public Property SCAPL As Double
        Get
            Return gdSCAPL
        End Get
        Set(ByVal value As Double)
            gdSCAPL = value
        End Set
    End Property

    ''' <summary>
    ''' Declared without an access modifier, which makes a VB property Public, so both serializers
    ''' still pick it up like the ones marked Public.
    ''' </summary>
    <DataMember(), XmlAttribute("PLPAGADO")> _
    Property PLPAGADO As Double
        Get
            Return gdPLPagado
        End Get
        Set(ByVal value As Double)
            gdPLPagado = value
        End Set
    End Property

    <DataMember(), XmlAttribute("GACPAGADO")> _
    Property GACPAGADO As Double
        Get
            Return gdGACPagado
        End Get
        Set(ByVal value As Double)
            gdGACPagado = value
        End Set
    End Property

    <XmlAttribute("FEPAGADO"), DataMember()> _
    Property FEPAGADO As Double
        Get
            Return gdFEPagado
        End Get
        Set(ByVal value As Double)
            gdFEPagado = value
        End Set
    End Property

    <XmlAttribute("SCAGAC"), DataMember()> _
    Property SCAGAC As Double
        Get
            Return gdSCAGAC
        End Get
        Set(ByVal value As Double)
            gdSCAGAC = value
        End Set
    End Property

    ''' <summary>
    ''' Saldo capital de los fondos especiales
    ''' </summary>
    <DataMember(), XmlAttribute("SCAFE")> _
    Property SCAFE As Double
        Get
            Return gdSCAFE
        End Get
        Set(ByVal value As Double)
            gdSCAFE = value
        End Set
    End Property

    <XmlAttribute("SCAA"), DataMember()> _
    Property SCAA() As Double
        Get
            Return gdSCAA
        End Get
        Set(ByVal value As Double)
            gdSCAA = value
        End Set
    End Property

    <XmlAttribute("SCAS"), DataMember()> _
    Property SCAS() As Double
        Get
            Return gdSCAS
        End Get
        Set(ByVal value As Double)
            gdSCAS = value
        End Set
    End Property

    <XmlAttribute("SCAK"), DataMember()> _
    Property SCAK() As Double
        Get
            Return gdSCAK
        End Get
        Set(ByVal value As Double)
            gdSCAK = value
        End Set
    End Property

    <XmlAttribute("SCAI"), DataMember()> _
    Property SCAI() As Double
        Get
            Return gdSCAI
        End Get
        Set(ByVal value As Double)
            gdSCAI = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer count that was never set is 0 and is still written, for example as Ccausadas="0",
    ''' rather than left out.
    ''' </summary>
    <XmlAttribute("Ccausadas"), DataMember()> _
    Property Ccausadas() As Integer
        Get
            Return giCcausadas
        End Get
        Set(ByVal value As Integer)
            giCcausadas = value
        End Set
    End Property

    <XmlAttribute("Cpagadas"), DataMember()> _
    Public Property Cpagadas() As Integer
        Get
            Return giCpagadas
        End Get
        Set(ByVal Value As Integer)
            giCpagadas = Value
        End Set
    End Property

    <XmlAttribute("Cvencidas"), DataMember()> _
    Public Property Cvencidas() As Integer
        Get
            Return giCvencidas
        End Get
        Set(ByVal Value As Integer)
            giCvencidas = Value
        End Set
    End Property

    ''' <summary>
    ''' An unset Date is Date.MinValue and is still written as an attribute, so a reader cannot tell
    ''' it apart from an explicit minimum date.
    ''' </summary>
    <XmlAttribute("FechaUltimoPago"), DataMember()> _
    Public Property FechaUltimoPago() As Date
        Get
            Return gddFechaUltimoPago
        End Get
        Set(ByVal Value As Date)
            gddFechaUltimoPago = Value
        End Set
    End Property

    <XmlAttribute("CapitalVencido"), DataMember()> _
    Public Property CapitalVencido() As Double
        Get
            Return gdCapitalVencido
        End Get
        Set(ByVal Value As Double)
            gdCapitalVencido = Value
        End Set
    End Property

    <XmlAttribute("SaldoAFavor"), DataMember()> _
    Public Property SaldoAFavor() As Double
        Get
            Return gdSaldoAFavor
        End Get
        Set(ByVal value As Double)
            gdSaldoAFavor = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as String over a Double field, this depends on implicit conversion with Option
    ''' Strict Off. A set parses the text with the current culture and throws InvalidCastException
    ''' for non-numeric text. A get formats the number back as text, giving "0" when unset.
    ''' </summary>
    <XmlAttribute("SCActual"), DataMember()> _
    Public Property SCActual() As String
        Get
            Return gsSCActual
        End Get
        Set(ByVal Value As String)
            gsSCActual = Value
        End Set
    End Property

    <XmlAttribute("InteresesCapital"), DataMember()> _
    Public Property InteresesCapital() As Double
        Get
            Return gdInteresesCapital
        End Get
        Set(ByVal Value As Double)
            gdInteresesCapital = Value
        End Set
    End Property

    <XmlAttribute("SaldoCapital"), DataMember()> _
    Public Property SaldoCapital() As Double
        Get
            Return gdSaldoCapital
        End Get
        Set(ByVal Value As Double)
            gdSaldoCapital = Value
        End Set
    End Property


    <DataMember(), XmlAttribute("SaldoEfectivo")> _
    Public Property SaldoEfectivo() As Double
        Get
            Return gdSaldoEfectivo
        End Get
        Set(ByVal value As Double)
            gdSaldoEfectivo = value
        End Set
    End Property
    ''' <summary>
    ''' This is the only property here whose XML attribute name differs from its own. XML writes
    ''' BUSURA while the data contract member is named USURA, so the two formats name this value
    ''' differently.
    ''' </summary>
    <DataMember(), XmlAttribute("BUSURA")> _
    Public Property USURA() As Double
        Get
            Return gdBUSURA
        End Get
        Set(ByVal value As Double)
            gdBUSURA = value
        End Set
    End Property

    ''' <summary>
    ''' Saldo capital en avance de pago
    ''' </summary>
    <DataMember(), XmlAttribute("SCAAV")> _
    Public Property SCAAV() As Double
        Get
            Return gdSCAAV
        End Get
        Set(ByVal value As Double)
            gdSCAAV = value
        End Set
    End Property

    <XmlAttribute("AVPAGADO"), DataMember()> _
    Public Property AVPAGADO() As Double
        Get
            Return gdAVPAGADO
        End Get
        Set(ByVal value As Double)
            gdAVPAGADO = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by giCPFondeador, but serializers see only the property and attribute name CPagadasF.
    ''' </summary>
    <DataMember(), XmlAttribute("CPagadasF")> _
    Public Property CPagadasF() As Integer
        Get
            Return giCPFondeador
        End Get
        Set(ByVal Value As Integer)
            giCPFondeador = Value
        End Set
    End Property

    ''' <summary>
    ''' The field name differs from the property, but XML and the data contract both use
    ''' SKFondeador.
    ''' </summary>
    <XmlAttribute("SKFondeador"), DataMember()> _
    Public Property SKFondeador() As Double
        Get
            Return gdSaldoKFondeador
        End Get
        Set(ByVal Value As Double)
            gdSaldoKFondeador = Value
        End Set
    End Property

    <XmlAttribute("SaldoTitulos"), DataMember()> _
    Public Property SaldoTitulos() As Double
        Get
            Return gdSaldoTitulos
        End Get
        Set(ByVal value As Double)
            gdSaldoTitulos = value
        End Set
    End Property
    <DataMember(), XmlAttribute("APAGADO")> _
    Public Property APAGADO() As Double
        Get
            Return gdAPAGADO
        End Get
        Set(ByVal Value As Double)
            gdAPAGADO = Value
        End Set
    End Property
    <DataMember(), XmlAttribute("SPAGADO")> _
    Public Property SPAGADO() As Double
        Get
            Return gdSPAGADO
        End Get
        Set(ByVal Value As Double)
            gdSPAGADO = Value
        End Set
    End Property

    <XmlAttribute("IPAGADO"), DataMember()> _
    Public Property IPAGADO() As Double
        Get
            Return gdIPAGADO
        End Get
        Set(ByVal Value As Double)
            gdIPAGADO = Value
        End Set
    End Property
    <DataMember(), XmlAttribute("KPAGADO")> _
    Public Property KPAGADO() As Double
        Get
            Return gdKPAGADO
        End Get
        Set(ByVal Value As Double)
            gdKPAGADO = Value
        End Set
    End Property
    <DataMember(), XmlAttribute("ISTOTAL")> _
    Public Property ISTOTAL() As Double
        Get
            Return gdISTOTAL
        End Get
        Set(ByVal Value As Double)
            gdISTOTAL = Value
        End Set
    End Property

    <DataMember(), XmlAttribute("IMTOTAL")> _
    Public Property IMTOTAL() As Double
        Get
            Return gdIMTOTAL
        End Get
        Set(ByVal Value As Double)
            gdIMTOTAL = Value
        End Set
    End Property

End Class


''' <summary>
''' Written as a PRSTMSLiquidaciones element, where each attribute name is the upper-case form of
''' its property name. XML names are case sensitive, so an IDPrestamo attribute would not be read
''' into IDPRESTAMO.
''' </summary>
<XmlRoot("PRSTMSLiquidaciones"), Serializable(), DataContract()> _
Public Class PrstmsLiquidaciones

    ''' <summary>
    ''' Class-level Dim declares Private fields. gsIDPrestamo and gdValor are String fields behind
    ''' Double properties, so their values pass through implicit VB conversions on every access.
    ''' </summary>
    Dim gsIDPrestamo As String
    Dim gdFechaVencimiento As Date
    Dim gsTipo As String
    Dim gdValor As String
    Dim gsXMLValores As String
    Dim gsNdoc As String
    Dim gsTdoc As String
    Dim gsCtivo As String
    Dim gdValorCuota As Double

    ''' <summary>
    ''' A set stores the number as text and a get parses it back with the current culture; for
    ''' example, setting 12345 stores "12345" and reading returns 12345.0.
    ''' </summary>
    <DataMember(), XmlAttribute("IDPRESTAMO")> _
    Public Property IDPrestamo() As Double
        Get
            Return gsIDPrestamo
        End Get
        Set(ByVal Value As Double)
            gsIDPrestamo = Value
        End Set
    End Property
    ''' <summary>
    ''' Written in the XML date-time form, with Date.MinValue when never set.
    ''' </summary>
    <DataMember(), XmlAttribute("FECHAVENCIMIENTO")> _
    Public Property FechaVencimiento() As Date
        Get
            Return gdFechaVencimiento
        End Get
        Set(ByVal Value As Date)
            gdFechaVencimiento = Value
        End Set
    End Property
    <DataMember(), XmlAttribute("TIPO")> _
    Public Property Tipo() As String
        Get
            Return gsTipo
        End Get
        Set(ByVal Value As String)
            gsTipo = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same conversion as IDPrestamo. A value such as 1500.75 is stored as text with the
    ''' current culture's decimal separator and parsed back with that culture, so the Double
    ''' round-trips on one machine while the stored text depends on regional settings.
    ''' </summary>
    <DataMember(), XmlAttribute("VALOR")> _
    Public Property Valor() As Double
        Get
            Return gdValor
        End Get
        Set(ByVal Value As Double)
            gdValor = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds XML as plain text inside an attribute; XmlSerializer escapes its markup characters on
    ''' write and restores them on read.
    ''' </summary>
    <DataMember(), XmlAttribute("XMLVALORES")> _
    Public Property XMLValores() As String
        Get
            Return gsXMLValores
        End Get
        Set(ByVal Value As String)
            gsXMLValores = Value
        End Set
    End Property

    <DataMember(), XmlAttribute("NDOC")> _
    Public Property Ndoc() As String
        Get
            Return gsNdoc
        End Get
        Set(ByVal Value As String)
            gsNdoc = Value
        End Set
    End Property
    <DataMember(), XmlAttribute("TDOC")> _
    Public Property Tdoc() As String
        Get
            Return gsTdoc
        End Get
        Set(ByVal Value As String)
            gsTdoc = Value
        End Set
    End Property


    <DataMember(), XmlAttribute("CTIVO")> _
    Public Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal Value As String)
            gsCtivo = Value
        End Set
    End Property

    ''' <summary>
    ''' ValorCuota is the only amount here stored directly as Double, so it needs no conversion.
    ''' </summary>
    <DataMember(), XmlAttribute("VALORCUOTA")> _
    Public Property ValorCuota() As Double
        Get
            Return gdValorCuota
        End Get
        Set(ByVal Value As Double)
            gdValorCuota = Value
        End Set
    End Property

End Class
