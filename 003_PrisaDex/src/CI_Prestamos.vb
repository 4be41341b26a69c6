' Holds the data of one grouped operation: a header (ProyVentas) with dates, amounts, flags and
' accounts, a list of per-item records (ProyVentasDetalle) and a flat record type (PrstmsCC).
' Every class is set up for three serializers at once: XmlSerializer through the Xml attributes,
' DataContractSerializer through DataMember, and runtime serialization of private fields through
' Serializable. Nearly all members only store and return a value. The few with real logic are the
' Cargos text built from CargosLista, the FProceso property that keeps a Date behind a String,
' ShallowCopy, and two detail properties whose field type differs from their public type.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' The XML root is named ProyVentas. Detail items nest inside it as child elements, and the scalar
''' values are written as attributes of that root. DataContractSerializer writes only the
''' DataMember-marked members, so CargosLista is carried only through the Cargos text.
''' </summary>
<Serializable()>
<XmlRoot("ProyVentas")>
<DataContract()>
Public Class ProyVentas
    Inherits Proyecto
    ''' <summary>
    ''' Kept as a Date while FProceso exposes it as String. Any text assigned must be convertible by
    ''' Visual Basic's Date conversion.
    ''' </summary>
    Private gsFProceso As Date
    Private gsValorFacial, gsValorNegociado As Double
    Private gsAnualidad As Integer
    Private gsFhabiles As Boolean
    Private gsFseguro As Boolean
    Private gsF4xmilNeg As Boolean
    Private gsF4xmilCont As Boolean
    Private gsPFR1, gsPFR2, gsPTasa As Double
    Private gsProceso As Integer
    Private gsObservacion As String
    Private gsFCompra As Date
    Private gsFPPago As Date
    Private gsFechaLimiteVTA As Date
    Private giValorAnualidad As Integer
    ''' <summary>
    ''' No constructor creates this list, so Detalle returns Nothing on a new object until a caller
    ''' or the XML reader assigns a list.
    ''' </summary>
    Private goDetalle As List(Of ProyVentasDetalle)
    Private gsTDocFondeador As String
    Private gsNDocFondeador As String
    ''' <summary>
    ''' This initializer and the ones on gbAplicaAjuste and gdIdCuentaDes give the runtime defaults
    ''' anyway. Objects built by DataContractSerializer, which skips field initializers, therefore
    ''' end up with the same values.
    ''' </summary>
    Private gsIdSeguimiento As Double = 0
    Private gsTipo As String
    Private glCuentaFR As Long
    Private glCuentaFR2 As Long
    Private gdPuntodDTF As Decimal
    Private gbAplicaAjuste As Boolean = False
    Private gdIdCuentaDes As Decimal = 0
    Private gsProyecto As String
    Private gdPrimaRetenida As Decimal
    ''' <summary>
    ''' Each property below stores and returns its field unchanged. Unless noted, the XML attribute
    ''' name equals the property name, so XML and data-contract payloads use the same names.
    ''' </summary>
    <DataMember()> <XmlAttribute("PRetenida")>
    Public Property PRetenida() As Decimal
        Get
            Return gdPrimaRetenida
        End Get
        Set(ByVal value As Decimal)
            gdPrimaRetenida = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("Proyecto")>
    Public Property Proyecto() As String
        Get
            Return gsProyecto
        End Get
        Set(ByVal value As String)
            gsProyecto = value
        End Set
    End Property
    ''' <summary>
    ''' Decimal here, while the detail IdCuentaDestino is a Long. A value with a fractional part
    ''' cannot be copied to a detail without an explicit conversion.
    ''' </summary>
    <DataMember()> <XmlAttribute("idcuentaDestino")>
    Public Property idcuentaDestino() As Decimal
        Get
            Return gdIdCuentaDes
        End Get
        Set(ByVal value As Decimal)
            gdIdCuentaDes = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("AplicaAjuste")>
    Public Property AplicaAjuste() As Boolean
        Get
            Return gbAplicaAjuste
        End Get
        Set(ByVal value As Boolean)
            gbAplicaAjuste = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("PuntosDTF")>
    Public Property PuntosDTF() As Decimal
        Get
            Return gdPuntodDTF
        End Get
        Set(ByVal value As Decimal)
            gdPuntodDTF = value
        End Set
    End Property

    <XmlAttribute("CuentaFR2")> <DataMember()>
    Public Property CuentaFR2() As Long
        Get
            Return glCuentaFR2
        End Get
        Set(ByVal Value As Long)
            glCuentaFR2 = Value
        End Set
    End Property
    <XmlAttribute("CuentaFR")> <DataMember()>
    Public Property CuentaFR() As Long
        Get
            Return glCuentaFR
        End Get
        Set(ByVal Value As Long)
            glCuentaFR = Value
        End Set
    End Property

    <XmlAttribute("Tipo")> <DataMember()>
    Public Property Tipo() As String
        Get
            Return gsTipo
        End Get
        Set(ByVal Value As String)
            gsTipo = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Double, so whole-number identifiers are exact only up to 2^53
    ''' (9007199254740992).
    ''' </summary>
    <DataMember()> <XmlAttribute("IdSeguimiento")>
    Public Property IdSeguimiento() As Double
        Get
            Return gsIdSeguimiento
        End Get
        Set(ByVal Value As Double)
            gsIdSeguimiento = Value
        End Set
    End Property


    ''' <summary>
    ''' Because of XmlElement, each list item is written as its own ProyVentasDetalle child element
    ''' directly under the root, with no wrapping element. A Nothing list writes no children. The
    ''' data contract names this member Detalle.
    ''' </summary>
    <XmlElement("ProyVentasDetalle")> <DataMember()>
    Public Property Detalle() As List(Of ProyVentasDetalle)
        Get
            Return goDetalle
        End Get
        Set(ByVal Value As List(Of ProyVentasDetalle))
            goDetalle = Value
        End Set
    End Property


    <DataMember()> <XmlAttribute("TDocFondeador")>
    Public Property TDocFondeador() As String
        Get
            Return gsTDocFondeador
        End Get
        Set(ByVal Value As String)
            gsTDocFondeador = Value
        End Set
    End Property


    <XmlAttribute("NDocFondeador")> <DataMember()>
    Public Property NDocFondeador() As String
        Get
            Return gsNDocFondeador
        End Get
        Set(ByVal Value As String)
            gsNDocFondeador = Value
        End Set
    End Property


    <XmlAttribute("FProceso")> <DataMember()>
    Public Property FProceso() As String
        Get
            ' The stored Date is turned into text by Visual Basic's conversion rules, which use
            ' the current culture and leave out a midnight time. The XML attribute therefore
            ' carries culture-formatted text, not xs:dateTime like FCompra. That text may not
            ' parse back on a machine with another culture.
            Return gsFProceso
        End Get
        Set(ByVal Value As String)
            ' Text that cannot be turned into a Date raises the conversion error to the caller,
            ' and the field keeps its previous value. On a freshly built object that value is
            ' Date.MinValue.
            Try
                ' The text is parsed with the current culture. The XML reader also goes through
                ' this setter, so a FProceso attribute written under a different culture can raise
                ' the error here during deserialization.
                gsFProceso = Value
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property

    <XmlAttribute("ValorFacial")> <DataMember()>
    Public Property ValorFacial() As Double
        Get
            Return gsValorFacial
        End Get
        Set(ByVal Value As Double)
            gsValorFacial = Value
        End Set
    End Property
    <XmlAttribute("ValorNegociado")> <DataMember()>
    Public Property ValorNegociado() As Double
        Get
            Return gsValorNegociado
        End Get
        Set(ByVal Value As Double)
            gsValorNegociado = Value
        End Set
    End Property
    <XmlAttribute("Observacion")> <DataMember()>
    Public Property Observacion() As String
        Get
            Return gsObservacion
        End Get
        Set(ByVal Value As String)
            gsObservacion = Value
        End Set
    End Property

    <XmlAttribute("Anualidad")> <DataMember()>
    Public Property Anualidad() As Integer
        Get
            Return gsAnualidad
        End Get
        Set(ByVal Value As Integer)
            gsAnualidad = Value
        End Set
    End Property

    <XmlAttribute("Fhabiles")> <DataMember()>
    Public Property Fhabiles() As Boolean
        Get
            Return gsFhabiles
        End Get
        Set(ByVal Value As Boolean)
            gsFhabiles = Value
        End Set
    End Property

    <XmlAttribute("F4xmilNeg")> <DataMember()>
    Public Property F4xmilNeg() As Boolean
        Get
            Return gsF4xmilNeg
        End Get
        Set(ByVal Value As Boolean)
            gsF4xmilNeg = Value
        End Set
    End Property
    <XmlAttribute("F4xmilCont")> <DataMember()>
    Public Property F4xmilCont() As Boolean
        Get
            Return gsF4xmilCont
        End Get
        Set(ByVal Value As Boolean)
            gsF4xmilCont = Value
        End Set
    End Property

    <XmlAttribute("Fseguro")> <DataMember()>
    Public Property Fseguro() As Boolean
        Get
            Return gsFseguro
        End Get
        Set(ByVal Value As Boolean)
            gsFseguro = Value
        End Set
    End Property

    <XmlAttribute("PFR1")> <DataMember()>
    Public Property PFR1() As Double
        Get
            Return gsPFR1
        End Get
        Set(ByVal Value As Double)
            gsPFR1 = Value
        End Set
    End Property
    <XmlAttribute("PFR2")> <DataMember()>
    Public Property PFR2() As Double
        Get
            Return gsPFR2
        End Get
        Set(ByVal Value As Double)
            gsPFR2 = Value
        End Set
    End Property

    <XmlAttribute("PTasa")> <DataMember()>
    Public Property PTasa() As Double
        Get
            Return gsPTasa
        End Get
        Set(ByVal Value As Double)
            gsPTasa = Value
        End Set
    End Property

    <XmlAttribute("Proceso")> <DataMember()>
    Public Property Proceso() As Integer
        Get
            Return gsProceso
        End Get
        Set(ByVal Value As Integer)
            gsProceso = Value
        End Set
    End Property


    ''' <summary>
    ''' As a real Date, XmlSerializer writes this in the fixed xs:dateTime form, independent of
    ''' culture, unlike FProceso.
    ''' </summary>
    <XmlAttribute("FCompra")> <DataMember()>
    Public Property FCompra() As Date
        Get
            Return gsFCompra
        End Get
        Set(ByVal Value As Date)
            gsFCompra = Value
        End Set
    End Property


    <XmlAttribute("FPPago")> <DataMember()>
    Public Property FPPago() As Date
        Get
            Return gsFPPago
        End Get
        Set(ByVal Value As Date)
            gsFPPago = Value
        End Set
    End Property


    <XmlAttribute("FechaLimiteVTA")> <DataMember()>
    Public Property FechaLimiteVTA() As Date
        Get
            Return gsFechaLimiteVTA
        End Get
        Set(ByVal Value As Date)
            gsFechaLimiteVTA = Value
        End Set
    End Property

    <XmlAttribute("ValorAnualidad")> <DataMember()>
    Public Property ValorAnualidad() As Integer
        Get
            Return giValorAnualidad
        End Get
        Set(ByVal Value As Integer)
            giValorAnualidad = Value
        End Set
    End Property
    ''' <summary>
    ''' These auto-implemented properties use the same pattern. XmlSerializer leaves out any String
    ''' attribute whose value is Nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdDiario")> Public Property IdDiario As Long
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Metodologia")> Public Property Metodologia As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("MetodologiaCont")> Public Property MetodologiaCont As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("MetodologiaPago")> Public Property MetodologiaPago As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CuentaIndemn")> Public Property CuentaIndemn As String
    ''' <summary>
    ''' Text here, while the detail's ValorCuota is a Double. Any arithmetic on it needs a
    ''' conversion by the caller.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CuotaTotal")> Public Property CuotaTotal As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Heredada")> Public Property Heredada As String
    ''' <summary>
    ''' Charges of the sale as XML (XCARGOS): built from CargosLista when it holds charges, otherwise
    ''' the text last set.
    ''' </summary>
    <DataMember()> <XmlAttribute("XCARGOS")> Public Property Cargos As String
        Get
            ' With no list items, the stored text goes back out unchanged, so text set by a caller
            ' or read from XML round-trips as long as the list stays empty. Once the list has
            ' items, the stored text is ignored but not cleared.
            If CargosLista.Count = 0 Then Return gsCargos
            ' Collects the XML text. The string is read only after the writer is disposed at End
            ' Using, since the XmlWriter may hold output in a buffer until it is flushed or
            ' closed.
            Dim oEscritor As New System.IO.StringWriter
            ' Without the declaration, the result starts directly with the CARGOS element, so it
            ' can be embedded as an attribute value.
            Dim oOpciones As New System.Xml.XmlWriterSettings With {.OmitXmlDeclaration = True}
            Using oXml As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(oEscritor, oOpciones)
                Dim oSinNs As New XmlSerializerNamespaces
                ' Mapping the empty prefix to the empty namespace stops the serializer from adding
                ' xmlns:xsi and xmlns:xsd declarations to the CARGOS root.
                oSinNs.Add("", "")
                ' The root override renames the list element to CARGOS instead of the default
                ' ArrayOf name. Each item is written under ventaCargos' own XML mapping.
                Dim oSer As New XmlSerializer(GetType(List(Of ventaCargos)), New XmlRootAttribute("CARGOS"))
                oSer.Serialize(oXml, CargosLista, oSinNs)
            End Using
            ' Runs after the Using block, so the writer has already flushed everything into
            ' oEscritor.
            Return oEscritor.ToString()
        End Get
        Set(value As String)
            ' Only the text is kept. CargosLista is not filled from it, so the list and the text
            ' stay independent unless a caller syncs them.
            gsCargos = value
        End Set
    End Property
    ''' <summary>
    ''' Backing text for Cargos, Nothing until assigned. The getter returns it only while
    ''' CargosLista is empty.
    ''' </summary>
    Private gsCargos As String
    ''' <summary>
    ''' XmlIgnore keeps the list from being written as elements, and it has no DataMember. Its
    ''' content leaves the object only as the Cargos text, which XML stores as the XCARGOS attribute
    ''' (so &lt; becomes &amp;lt;) and the data contract stores under the name Cargos.
    ''' </summary>
    <XmlIgnore()> Public Property CargosLista As New List(Of ventaCargos)
End Class

''' <summary>
''' One item of ProyVentas.Detalle, serialized with the same three mechanisms. Written standalone,
''' its root is ProyVentasDetalle, and inside ProyVentas that same element name comes from the
''' list's XmlElement attribute.
''' </summary>
<Serializable()>
<XmlRoot("ProyVentasDetalle")>
<DataContract()>
Public Class ProyVentasDetalle
    Private gsIdLorrinix As String
    Private gsTDocF As String
    Private gsNDocF As String
    Private gsCtivo As String
    Private gsCodCtivo As String
    ''' <summary>
    ''' A Double, while PrstmsCC.IdPrestamo is an Integer. Values move between the two only through
    ''' a conversion.
    ''' </summary>
    Private gsIdPrestamo As Double
    Private gsXMLFlujos As String
    Private gsXMLTrx As String
    Private gsFPPago As Date

    Private glIdCuentaDestino As Long
    Private glPFReserva, glDesembolso As Double
    Private glVendidoXMil, glFReserva, glFReserva2 As Double
    Private glVNegociadoV, glValorCuotaTotal As Double
    ''' <summary>
    ''' Stored as a Double but exposed by NoPrestamo as a Long. See that property for the exact
    ''' range.
    ''' </summary>
    Private glNoPRESTAMO As Double

    Private gsNombre As String

    Private gdNoVendidoInteres As Double
    Private gdNoVendidoXMil As Double
    Private gdNoVendidoKPropio As Double
    Private gdNoVendidoSPropio As Double
    Private gdTotalXCuotaNoVendido As Double
    ''' <summary>
    ''' The Abono/Interes amounts are Decimal while the other sold and unsold amounts are Double, so
    ''' mixing them in arithmetic needs explicit conversions.
    ''' </summary>
    Private gdNoAbonoK As Decimal
    Private gdNoInteresKI As Decimal

    Private gdVendidoKPropio As Double
    Private gdVendidoSPropio As Double
    Private gdVendidoInteres As Double
    Private giCantidadVendidos As Integer
    Private gdTotalXCuotaVendido As Double
    Private gdAbonoK As Decimal
    Private gdInteresKI As Decimal

    Private gdVTotalNegociado, gdTotalKPropio, gdTotalSPropio, gdTotalINV, gdTotalXMilV As Double
    ''' <summary>
    ''' gdValorConsignarRV is a Double behind the Decimal property ValorConsignarRV, which converts
    ''' on every get and set.
    ''' </summary>
    Private gdVNegociadoNV, gdVNominalC, gdValorConsignarRV As Double


    Private gbXMil As Boolean
    Private gbTasaFija As Boolean
    Private gdPuntosDTF As Decimal
    Private gdDtF As Decimal
    Private gsEstado As String
    Private gsProductoPrestamo As String
    Private gsProyecto As String
    Private gsTasa As Decimal
    Private gsTasaPrestamo As Decimal

    ''' <summary>
    ''' Backs PRetenida. The field and attribute names differ here.
    ''' </summary>
    Private gdPReserva As Decimal
    Private gdVPagado As Decimal
    Private gdVCapital As Decimal
    Private gdVSpread As Decimal
    ''' <summary>
    ''' Backs SpreadRet, which is text even though Spread is Decimal.
    ''' </summary>
    Private gsDevSpread As String
    Private gsCtivoC As String
    <DataMember()> <XmlAttribute("CtivoC")>
    Public Property CtivoC() As String
        Get
            Return gsCtivoC
        End Get
        Set(ByVal value As String)
            gsCtivoC = value
        End Set
    End Property
    ''' <summary>
    ''' The property and attribute are named SpreadRet, while the field is gsDevSpread.
    ''' </summary>
    <DataMember()> <XmlAttribute("SpreadRet")>
    Public Property SpreadRet() As String
        Get
            Return gsDevSpread
        End Get
        Set(ByVal value As String)
            gsDevSpread = value
        End Set
    End Property
    <XmlAttribute("Spread")> <DataMember()>
    Public Property Spread() As Decimal
        Get
            Return gdVSpread
        End Get
        Set(ByVal value As Decimal)
            gdVSpread = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by gdVCapital. The attribute name is CapitalVendido.
    ''' </summary>
    <DataMember()> <XmlAttribute("CapitalVendido")>
    Public Property CapitalVendido() As Decimal
        Get
            Return gdVCapital
        End Get
        Set(ByVal value As Decimal)
            gdVCapital = value
        End Set
    End Property
    <XmlAttribute("VPagado")> <DataMember()>
    Public Property VPagado() As Decimal
        Get
            Return gdVPagado
        End Get
        Set(ByVal value As Decimal)
            gdVPagado = value
        End Set
    End Property
    ''' <summary>
    ''' Define el porcentaje del valor facial que se va a dejar como reserva
    ''' </summary>
    <DataMember()> <XmlAttribute("PRetenida")>
    Public Property PRetenida() As Decimal
        Get
            Return gdPReserva
        End Get
        Set(ByVal value As Decimal)
            gdPReserva = value
        End Set
    End Property
    <XmlAttribute("TasaPrestamo")> <DataMember()>
    Public Property TasaPrestamo() As Decimal
        Get
            Return gsTasaPrestamo
        End Get
        Set(ByVal value As Decimal)
            gsTasaPrestamo = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("Tasa")>
    Public Property Tasa() As Decimal
        Get
            Return gsTasa
        End Get
        Set(ByVal value As Decimal)
            gsTasa = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("Proyecto")>
    Public Property Proyecto() As String
        Get
            Return gsProyecto
        End Get
        Set(value As String)
            gsProyecto = value
        End Set
    End Property
    ''' <summary>
    ''' MemberwiseClone copies every field. Each field, including the StatusDetalle backing field,
    ''' is a value type or an immutable String, so the copy shares no mutable state. Changing Estado
    ''' on the copy leaves the original unchanged.
    ''' </summary>
    Public Function ShallowCopy() As ProyVentasDetalle
        Return DirectCast(Me.MemberwiseClone(), ProyVentasDetalle)
    End Function
    <DataMember()> <XmlAttribute("Estado")>
    Public Property Estado() As String
        Get
            Return gsEstado
        End Get
        Set(value As String)
            gsEstado = value
        End Set
    End Property
    <XmlAttribute("ProductoPrestamo")> <DataMember()>
    Public Property ProductoPrestamo() As String
        Get
            Return gsProductoPrestamo
        End Get
        Set(value As String)
            gsProductoPrestamo = value
        End Set
    End Property
    <XmlAttribute("PuntosDTF")> <DataMember()>
    Public Property PuntosDTF() As Decimal
        Get
            Return gdPuntosDTF
        End Get
        Set(value As Decimal)
            gdPuntosDTF = value
        End Set
    End Property
    <XmlAttribute("DTF")> <DataMember()>
    Public Property DTF() As Decimal
        Get
            Return gdDtF
        End Get
        Set(value As Decimal)
            gdDtF = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("tasaFija")>
    Public Property tasaFija() As Boolean
        Get
            Return gbTasaFija
        End Get
        Set(value As Boolean)
            gbTasaFija = value
        End Set
    End Property


    <XmlAttribute("VNegociadoNV")> <DataMember()>
    Public Property VNegociadoNV() As Double
        Get
            Return gdVNegociadoNV
        End Get
        Set(value As Double)
            gdVNegociadoNV = value
        End Set
    End Property
    <XmlAttribute("VNominalC")> <DataMember()>
    Public Property VNominalC() As Double
        Get
            Return gdVNominalC
        End Get
        Set(value As Double)
            gdVNominalC = value
        End Set
    End Property

    <DataMember()> <XmlAttribute("TotalXMilV")>
    Public Property TotalXMilV() As Double
        Get
            Return gdTotalXMilV
        End Get
        Set(value As Double)
            gdTotalXMilV = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("TotalINV")>
    Public Property TotalINV() As Double
        Get
            Return gdTotalINV
        End Get
        Set(value As Double)
            gdTotalINV = value
        End Set
    End Property
    <XmlAttribute("TotalSPropio")> <DataMember()>
    Public Property TotalSPropio() As Double
        Get
            Return gdTotalSPropio
        End Get
        Set(value As Double)
            gdTotalSPropio = value
        End Set
    End Property
    <XmlAttribute("TotalKPropio")> <DataMember()>
    Public Property TotalKPropio() As Double
        Get
            Return gdTotalKPropio
        End Get
        Set(value As Double)
            gdTotalKPropio = value
        End Set
    End Property
    <XmlAttribute("VTotalNegociado")> <DataMember()>
    Public Property VTotalNegociado() As Double
        Get
            Return gdVTotalNegociado
        End Get
        Set(value As Double)
            gdVTotalNegociado = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("InteresKI")>
    Public Property InteresKI() As Decimal
        Get
            Return gdInteresKI
        End Get
        Set(ByVal value As Decimal)
            gdInteresKI = value
        End Set
    End Property
    <XmlAttribute("ValorConsignarRV")> <DataMember()>
    Public Property ValorConsignarRV() As Decimal
        Get
            ' The Double field is converted to Decimal on read, which keeps at most 15 significant
            ' digits.
            Return gdValorConsignarRV
        End Get
        Set(ByVal value As Decimal)
            ' Round-tripping can lose digits. For example, 1234567890.123456789 is stored as the
            ' nearest Double and reads back as 1234567890.12346.
            gdValorConsignarRV = Convert.ToDouble(value)
        End Set
    End Property


    <DataMember()> <XmlAttribute("AbonoK")>
    Public Property AbonoK() As Decimal
        Get
            Return gdAbonoK
        End Get
        Set(ByVal value As Decimal)
            gdAbonoK = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("TotalXCuotaVendido")>
    Public Property TotalXCuotaVendido() As Double
        Get
            Return gdTotalXCuotaVendido
        End Get
        Set(value As Double)
            gdTotalXCuotaVendido = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("CantidadVendidos")>
    Public Property CantidadVendidos() As Integer
        Get
            Return giCantidadVendidos
        End Get
        Set(value As Integer)
            giCantidadVendidos = value
        End Set
    End Property

    <XmlAttribute("VendidoInteres")> <DataMember()>
    Public Property VendidoInteres() As Double
        Get
            Return gdVendidoInteres
        End Get
        Set(value As Double)
            gdVendidoInteres = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("VendidoSPropio")>
    Public Property VendidoSPropio() As Double
        Get
            Return gdVendidoSPropio
        End Get
        Set(value As Double)
            gdVendidoSPropio = value
        End Set
    End Property
    <XmlAttribute("VendidoKPropio")> <DataMember()>
    Public Property VendidoKPropio() As Double
        Get
            Return gdVendidoKPropio
        End Get
        Set(value As Double)
            gdVendidoKPropio = value
        End Set
    End Property



    <XmlAttribute("NoInteresKI")> <DataMember()>
    Public Property NoInteresKI() As Decimal
        Get
            Return gdNoInteresKI
        End Get
        Set(ByVal value As Decimal)
            gdNoInteresKI = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("NoAbonoK")>
    Public Property NoAbonoK() As Decimal
        Get
            Return gdNoAbonoK
        End Get
        Set(ByVal value As Decimal)
            gdNoAbonoK = value
        End Set
    End Property
    <XmlAttribute("TotalXCuotaNoVendido")> <DataMember()>
    Public Property TotalXCuotaNoVendido() As Double
        Get
            Return gdTotalXCuotaNoVendido
        End Get
        Set(value As Double)
            gdTotalXCuotaNoVendido = value
        End Set
    End Property
    <XmlAttribute("NoVendidoSPropio")> <DataMember()>
    Public Property NoVendidoSPropio() As Double
        Get
            Return gdNoVendidoSPropio
        End Get
        Set(value As Double)
            gdNoVendidoSPropio = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("NoVendidoKPropio")>
    Public Property NoVendidoKPropio() As Double
        Get
            Return gdNoVendidoKPropio
        End Get
        Set(value As Double)
            gdNoVendidoKPropio = value
        End Set
    End Property

    <XmlAttribute("NoVendidoInteres")> <DataMember()>
    Public Property NoVendidoInteres() As Double
        Get
            Return gdNoVendidoInteres
        End Get
        Set(value As Double)
            gdNoVendidoInteres = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("NoVendidoXMil")>
    Public Property NoVendidoXMil() As Double
        Get
            Return gdNoVendidoXMil
        End Get
        Set(value As Double)
            gdNoVendidoXMil = value
        End Set
    End Property

    <DataMember()> <XmlAttribute("VNegociadoV")>
    Public Property VNegociadoV() As Double
        Get
            Return glVNegociadoV
        End Get
        Set(value As Double)
            glVNegociadoV = value
        End Set
    End Property
    ''' <summary>
    ''' XmlSerializer writes this flag as true or false.
    ''' </summary>
    <DataMember()> <XmlAttribute("XMil")>
    Public Property XMil() As Boolean
        Get
            Return gbXMil
        End Get
        Set(value As Boolean)
            gbXMil = value
        End Set
    End Property

    <XmlAttribute("PFReserva")> <DataMember()>
    Public Property PFReserva() As Double
        Get
            Return glPFReserva
        End Get
        Set(ByVal value As Double)
            glPFReserva = value
        End Set
    End Property
    <XmlAttribute("FReserva")> <DataMember()>
    Public Property FReserva() As Double
        Get
            Return glFReserva
        End Get
        Set(ByVal Value As Double)
            glFReserva = Value
        End Set
    End Property

    <XmlAttribute("FReserva2")> <DataMember()>
    Public Property FReserva2() As Double
        Get
            Return glFReserva2
        End Get
        Set(ByVal Value As Double)
            glFReserva2 = Value
        End Set
    End Property

    <XmlAttribute("VendidoXMil")> <DataMember()>
    Public Property VendidoXMil() As Double
        Get
            Return glVendidoXMil
        End Get
        Set(ByVal Value As Double)
            glVendidoXMil = Value
        End Set
    End Property
    <XmlAttribute("Desembolso")> <DataMember()>
    Public Property Desembolso() As Double
        Get
            Return glDesembolso
        End Get
        Set(ByVal Value As Double)
            glDesembolso = Value
        End Set
    End Property
    ''' <summary>
    ''' Exposed as ValorCuota, while the field is glValorCuotaTotal. Both the XML and data-contract
    ''' names use ValorCuota.
    ''' </summary>
    <DataMember()> <XmlAttribute("ValorCuota")>
    Public Property ValorCuota() As Double
        Get
            Return glValorCuotaTotal
        End Get
        Set(value As Double)
            glValorCuotaTotal = value
        End Set
    End Property
    <DataMember()> <XmlAttribute("Nombre")>
    Public Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(ByVal Value As String)
            gsNombre = Value
        End Set
    End Property

    <XmlAttribute("NoPrestamo")> <DataMember()>
    Public Property NoPrestamo() As Long
        Get
            ' The Double field is converted back to Long on read. Whole numbers round-trip exactly
            ' only up to 2^53: setting 9007199254740993 reads back as 9007199254740992.
            Return glNoPRESTAMO
        End Get
        Set(ByVal Value As Long)
            ' Stored into a Double field, so the Long is widened here.
            glNoPRESTAMO = Value
        End Set
    End Property


    <DataMember()> <XmlAttribute("IdCuentaDestino")>
    Public Property IdCuentaDestino() As Long
        Get
            Return glIdCuentaDestino
        End Get
        Set(ByVal Value As Long)
            glIdCuentaDestino = Value
        End Set
    End Property
    <DataMember()> <XmlAttribute("FPPago")>
    Public Property FPPago() As Date
        Get
            Return gsFPPago
        End Get
        Set(ByVal Value As Date)
            gsFPPago = Value
        End Set
    End Property





    <DataMember()> <XmlAttribute("IdLorrinix")>
    Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal Value As String)
            gsIdLorrinix = Value
        End Set
    End Property

    <DataMember()> <XmlAttribute("TDocF")>
    Public Property TDocF() As String
        Get
            Return gsTDocF
        End Get
        Set(ByVal Value As String)
            gsTDocF = Value
        End Set
    End Property

    <DataMember()> <XmlAttribute("NDocF")>
    Public Property NDocF() As String
        Get
            Return gsNDocF
        End Get
        Set(ByVal Value As String)
            gsNDocF = Value
        End Set
    End Property

    <DataMember()> <XmlAttribute("CodCtivo")>
    Public Property CodCtivo() As String
        Get
            Return gsCodCtivo
        End Get
        Set(ByVal Value As String)
            gsCodCtivo = Value
        End Set
    End Property


    <DataMember()> <XmlAttribute("Ctivo")>
    Public Property Ctivo() As String
        Get
            Return gsCtivo
        End Get
        Set(ByVal Value As String)
            gsCtivo = Value
        End Set
    End Property


    <DataMember()> <XmlAttribute("IdPrestamo")>
    Public Property IdPrestamo() As Double
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal Value As Double)
            gsIdPrestamo = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds XML as plain text. Written as an attribute, its markup is escaped rather than nested
    ''' as elements. XMLTrx below works the same way.
    ''' </summary>
    <DataMember()> <XmlAttribute("XMLFlujos")>
    Public Property XMLFlujos() As String
        Get
            Return gsXMLFlujos
        End Get
        Set(ByVal Value As String)
            gsXMLFlujos = Value
        End Set
    End Property

    <DataMember()> <XmlAttribute("XMLTrx")>
    Public Property XMLTrx() As String
        Get
            Return gsXMLTrx
        End Get
        Set(ByVal Value As String)
            gsXMLTrx = Value
        End Set
    End Property

    ''' <summary>
    ''' An auto-implemented Integer that defaults to 0 and is serialized like the other attributes.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("StatusDetalle")> Public Property StatusDetalle As Integer
End Class

''' <summary>
''' A flat record with root element PRSTMSCC. It has no collection and no logic, and every property
''' stores and returns its field unchanged.
''' </summary>
<Serializable()>
<DataContract()>
<XmlRoot("PRSTMSCC")>
Public Class PrstmsCC

    Private gsIdLorrinix As String
    Private gsTipo As String
    Private gsTDocEntidad As String
    Private gsNDocEntidad As String
    Private gsNombres As String
    ''' <summary>
    ''' An Integer, so an identifier above 2147483647 cannot be stored here, unlike the Double
    ''' IdPrestamo of ProyVentasDetalle.
    ''' </summary>
    Private giIdPrestamo As Integer
    ''' <summary>
    ''' XmlSerializer writes this and the other Date attributes of this class as xs:dateTime text.
    ''' </summary>
    Private gdFVencimiento As Date
    Private gsProducto As String
    Private gsNoObligacion As String
    Private gdValorCuota As Double
    Private gdValorTotal As Double
    Private gdFDesembolso As Date
    Private gdVDesembolso As Double

    <XmlAttribute("IdLorrinix")> <DataMember()>
    Public Property IdLorrinix() As String
        Get
            Return gsIdLorrinix
        End Get
        Set(ByVal Value As String)
            gsIdLorrinix = Value
        End Set
    End Property

    <DataMember()> <XmlAttribute("Tipo")>
    Public Property Tipo() As String
        Get
            Return gsTipo
        End Get
        Set(ByVal Value As String)
            gsTipo = Value
        End Set
    End Property

    <XmlAttribute("TDocEntidad")> <DataMember()>
    Public Property TDocEntidad() As String
        Get
            Return gsTDocEntidad
        End Get
        Set(ByVal Value As String)
            gsTDocEntidad = Value
        End Set
    End Property


    <XmlAttribute("NDocEntidad")> <DataMember()>
    Public Property NDocEntidad() As String
        Get
            Return gsNDocEntidad
        End Get
        Set(ByVal Value As String)
            gsNDocEntidad = Value
        End Set
    End Property


    <DataMember()> <XmlAttribute("Nombres")>
    Public Property Nombres() As String
        Get
            Return gsNombres
        End Get
        Set(ByVal Value As String)
            gsNombres = Value
        End Set
    End Property


    <DataMember()> <XmlAttribute("IdPrestamo")>
    Public Property IdPrestamo() As Integer
        Get
            Return giIdPrestamo
        End Get
        Set(ByVal Value As Integer)
            giIdPrestamo = Value
        End Set
    End Property
    <DataMember()> <XmlAttribute("FVencimiento")>
    Public Property FVencimiento() As Date
        Get
            Return gdFVencimiento
        End Get
        Set(ByVal Value As Date)
            gdFVencimiento = Value
        End Set
    End Property
    <DataMember()> <XmlAttribute("Producto")>
    Public Property Producto() As String
        Get
            Return gsProducto
        End Get
        Set(ByVal Value As String)
            gsProducto = Value
        End Set
    End Property
    <XmlAttribute("NoObligacion")> <DataMember()>
    Public Property NoObligacion() As String
        Get
            Return gsNoObligacion
        End Get
        Set(ByVal Value As String)
            gsNoObligacion = Value
        End Set
    End Property
    <DataMember()> <XmlAttribute("ValorCuota")>
    Public Property ValorCuota() As Double
        Get
            Return gdValorCuota
        End Get
        Set(ByVal Value As Double)
            gdValorCuota = Value
        End Set
    End Property
    <DataMember()> <XmlAttribute("ValorTotal")>
    Public Property ValorTotal() As Double
        Get
            Return gdValorTotal
        End Get
        Set(ByVal Value As Double)
            gdValorTotal = Value
        End Set
    End Property
    <DataMember()> <XmlAttribute("FDesembolso")>
    Public Property FDesembolso() As Date
        Get
            Return gdFDesembolso
        End Get
        Set(ByVal Value As Date)
            gdFDesembolso = Value
        End Set
    End Property
    <XmlAttribute("VDesembolso")> <DataMember()>
    Public Property VDesembolso() As Double
        Get
            Return gdVDesembolso
        End Get
        Set(ByVal Value As Double)
            gdVDesembolso = Value
        End Set
    End Property

    ''' <summary>
    ''' An auto-implemented String. Left as Nothing, it is omitted from the XML attributes.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("CuentaPrin")> Public Property CuentaPrin As String
End Class
