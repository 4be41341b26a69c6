' Holds one loan record as a flat set of properties that both XmlSerializer and
' DataContractSerializer can turn into XML under a PRESTAMOS root. Nearly every property is a
' plain get/set over a private field, with no validation and no derived values, so data passes
' through unchanged except for the type conversions noted below. Scalar values are written as
' attributes of the root. The DPrestamo list becomes repeated child elements and the Transaccion
' DataSet a nested element. Several properties expose Decimal, String or Boolean over fields of a
' different type, and those conversions decide what survives a round trip.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Globalization

''' <summary>
''' Serializable lets formatter-based serializers copy every private field, including fields no
''' property exposes. DataContract limits the data-contract serializer to members marked DataMember,
''' so a property without that mark is skipped there even if XmlSerializer writes it.
''' </summary>
<Serializable(), Global.System.Runtime.Serialization.DataContractAttribute()>
<System.Xml.Serialization.XmlRoot("PRESTAMOS")>
Public Class Prestamos

    '' Atributos
    Private gsIdPrestamo As String
    ''' <summary>
    ''' NoPrestamo is kept as a String, so leading zeros or non-digit characters survive
    ''' serialization unchanged.
    ''' </summary>
    Private gsNoPrestamo As String
    Private gsNombre As String
    ''' <summary>
    ''' Cantidad is an Integer, so a missing XML attribute leaves it at 0 after XmlSerializer reads
    ''' the document.
    ''' </summary>
    Private giCantidad As Integer

    ''' <summary>
    ''' These four amounts are stored as Double but exposed as Decimal. Every value set through
    ''' ValorCuota, Desembolso, FReserva or FReserva2 therefore passes through a Double and is read
    ''' back rounded to 15 significant digits; for example, 1234567890.123456789 comes back as
    ''' 1234567890.12346.
    ''' </summary>
    Private gdValorCuota As Double
    Private gdDesembolso As Double
    Private gdFReserva As Double
    Private gdFReserva2 As Double

    ''' <summary>
    ''' Starts as Nothing. Nothing in this class creates the list, so it must be assigned before
    ''' items are added through the DPrestamo property.
    ''' </summary>
    Private goDetalle As List(Of DPrestamo)
    ''' <summary>
    ''' Holds a DataSet despite the string-style prefix. Transaccion has no XmlAttribute, so
    ''' XmlSerializer writes it as a nested Transaccion element in the DataSet's own XML form rather
    ''' than as an attribute.
    ''' </summary>
    Private gsTransaccion As DataSet
    ''' <summary>
    ''' Total exposes this Double as Decimal and is subject to the same 15-digit rounding on read.
    ''' </summary>
    Private gdTotal As Double
    Private gsIdUsuario As String
    Private gdFCompra As Date
    Private gdFPPago As Date

    ''' <summary>
    ''' Tasa reads and writes this Double as Decimal. PFReserva and PFReserva2 below do the same, so
    ''' a rate set with more than 15 significant digits is read back shortened.
    ''' </summary>
    Private gdTasa As Double
    Private gbXMil As Boolean
    Private gdPFReserva As Double
    Private gdPFReserva2 As Double

    Private gsTDocFondeador As String
    Private gsNDocFondeador As String

    ''' <summary>
    ''' Costos and Ingresos are Decimal properties over Double fields, with the same rounding on
    ''' read.
    ''' </summary>
    Private gdCostos As Double
    Private gdIngresos As Double
    Private gsTipoPrestamo As String

    '' Parámetros para grilla incluyendo compra, retoma y se lo lleva del nuevo carrito
    Private giCantidadVendidos As Integer
    Private gsProducto As String

    '' Variables para calculo
    Private gdValorAdmin As Double
    Private gdCapitalInicial As Double
    Private gdInteres As Double

    '' Quien compra
    Private gsConsecionario As String
    Private gsVendedor As String
    Private gsPlanPrestamo As String

    ''' <summary>
    ''' VNegociadoV is exposed as Decimal over its Double field, while VTotalNegociado and
    ''' VNegociadoNV are exposed as Double and pass values through unchanged.
    ''' </summary>
    Private gdVTotalNegociado As Double
    Private gdVNegociadoV As Double
    Private gdVNegociadoNV As Double

    Private gdTotalKPropio As Double
    Private gdVendidoKPropio As Double
    Private gdNoVendidoKPropio As Double
    Private gdTotalSPropio As Double
    Private gdVendidoSPropio As Double
    Private gdNoVendidoSPropio As Double

    Private gdTotalINV As Double
    Private gdVendidoInteres As Double
    Private gdNoVendidoInteres As Double
    Private gdTotalXMilV As Double
    Private gdVendidoXMil As Double
    Private gdNoVendidoXMil As Double

    Private gdTotalXCuotaVendido As Double
    Private gdTotalXCuotaNoVendido As Double

    Private gsModeloVenta As String

    ''' <summary>
    ''' CuentaFR and CuentaFR2 are Long, so a missing XML attribute leaves 0 rather than Nothing.
    ''' </summary>
    Private glCuentaFR As Long
    Private glCuentaFR2 As Long

    Private gsIdTRX As String
    Private alIdDiario As Long

    ''' <summary>
    ''' Holds a string despite its numeric-style prefix; IdProyectoVenta reads and writes it.
    ''' </summary>
    Private gdIdProyectoVenta As String
    Private gslbRta As String
    ''' <summary>
    ''' Backs CuentaDestino, so the XML attribute CuentaDestino carries this field's value.
    ''' </summary>
    Private gsCurrentValueDestivo As String
    Private bVisibleCDestino As Boolean
    Private bCBXMilContable As Boolean

    ''' <summary>
    ''' These four fields are Decimal, so AbonoK, NoAbonoK, InteresKI and NoInteresKI keep full
    ''' Decimal precision, unlike the Double-backed amounts above.
    ''' </summary>
    Private gdAbonoK As Decimal
    Private gdNoAbonoK As Decimal

    Private gdInteresKI As Decimal
    Private gdNoInteresKI As Decimal

    Private gsTDocPagaduria As String
    Private gsNDocPagaduria As String

    ''' <summary>
    ''' gdDtf is filled only by the DTF setter's parsing. gbTasaFija is a Decimal even though
    ''' tasaFija exposes it as Boolean.
    ''' </summary>
    Private gdPuntosDtf As Decimal
    Private gdDtf As Decimal
    Private gbTasaFija As Decimal

    ''' <summary>
    ''' Backs RCuotasCantidad. Its XML attribute uses this field's misspelled name rather than the
    ''' property name.
    ''' </summary>
    Private gsRCutoasCantidad As String
    ''' <summary>
    ''' A Double behind the Decimal ValorPago property.
    ''' </summary>
    Private gdValorPago As Double

    ''' <summary>
    ''' The getter converts the Double field back to Decimal, so a value set here is read back
    ''' rounded to 15 significant digits.
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("ValorPago")>
    <DataMember()> Public Property ValorPago() As Decimal
        Get
            Return gdValorPago
        End Get
        Set(ByVal value As Decimal)
            gdValorPago = value
        End Set
    End Property

    ''' <summary>
    ''' The XML attribute is named gsRCutoasCantidad, not RCuotasCantidad, so any XML producer or
    ''' consumer must use that exact spelling.
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("gsRCutoasCantidad")>
    <DataMember()> Public Property RCuotasCantidad() As String
        Get
            Return gsRCutoasCantidad
        End Get
        Set(ByVal value As String)
            gsRCutoasCantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Setting True stores -1 in the Decimal field and False stores 0, following VB's
    ''' Boolean-to-number conversion. Reading returns True for any nonzero value, so a field holding
    ''' 1 or -1 reads as True and only 0 reads as False.
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("tasaFija")>
    <DataMember()> Public Property tasaFija() As Boolean
        Get
            Return gbTasaFija
        End Get
        Set(value As Boolean)
            gbTasaFija = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("PuntosDTF")>
    <DataMember()> Public Property PuntosDTF() As Decimal
        Get
            Return gdPuntosDtf
        End Get
        Set(ByVal value As Decimal)
            gdPuntosDtf = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as String over a Decimal so the attribute text can be read back whichever decimal
    ''' separator it uses.
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("DTF")>
    <DataMember()> Public Property DTF() As String
        Get
            ' VB converts the Decimal to text under the current culture. With a comma-decimal
            ' culture, a stored 1.5 is returned and written to XML as "1,5".
            Return gdDtf
        End Get
        Set(ByVal value As String)
            ' Invariant parsing comes first, so "1.5" parses as 1.5. NumberStyles.Float does not
            ' allow group separators, so "1,5" fails here and falls through to the current
            ' culture.
            If Not Decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, gdDtf) Then
                ' Under a comma-decimal culture, "1,5" becomes 1.5 here. If both attempts fail,
                ' including on Nothing or empty text, TryParse leaves the field at 0, so
                ' unreadable input becomes zero and raises no error.
                Decimal.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, gdDtf)
            End If
        End Set
    End Property


    <DataMember()> <System.Xml.Serialization.XmlAttribute("TDocPagaduria")> Public Property TDocPagaduria() As String
        Get
            Return gsTDocPagaduria
        End Get
        Set(value As String)
            gsTDocPagaduria = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("NDocPagaduria")> <DataMember()> Public Property NDocPagaduria As String
        Get
            Return gsNDocPagaduria
        End Get
        Set(value As String)
            gsNDocPagaduria = value
        End Set
    End Property

    ''' <summary>
    ''' A plain pass-through to gdIdProyectoVenta. The value is kept as text with no format check.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("IdProyectoVenta")> Public Property IdProyectoVenta() As String
        Get
            Return gdIdProyectoVenta
        End Get
        Set(value As String)
            gdIdProyectoVenta = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("CBXMilContable")> Public Property CBXMilContable() As Boolean
        Get
            Return bCBXMilContable
        End Get
        Set(value As Boolean)
            bCBXMilContable = value
        End Set
    End Property

    ''' <summary>
    ''' The attribute name CuentaDestino differs from the field gsCurrentValueDestivo; renaming the
    ''' field does not change the XML.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("CuentaDestino")> Public Property CuentaDestino() As String
        Get
            Return gsCurrentValueDestivo
        End Get
        Set(value As String)
            gsCurrentValueDestivo = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("lbRta")> Public Property lbRta() As String
        Get
            Return gslbRta
        End Get
        Set(value As String)
            gslbRta = value
        End Set
    End Property

    ''' <summary>
    ''' A Long attribute. A document without IdDiario leaves 0 after XmlSerializer reads it.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("IdDiario")> Public Property IdDiario As Long
        Get
            Return alIdDiario
        End Get
        Set(value As Long)
            alIdDiario = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("IdTRX")> Public Property IdTRX() As String
        Get
            Return gsIdTRX
        End Get
        Set(value As String)
            gsIdTRX = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("CuentaFR2")> Public Property CuentaFR2() As Long
        Get
            Return glCuentaFR2
        End Get
        Set(value As Long)
            glCuentaFR2 = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("CuentaFR")> Public Property CuentaFR() As Long
        Get
            Return glCuentaFR
        End Get
        Set(value As Long)
            glCuentaFR = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal over the Double field gdFReserva2, so the value round-trips through a Double.
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("FReserva2")> <DataMember()> Public Property FReserva2() As Decimal
        Get
            Return gdFReserva2
        End Get
        Set(value As Decimal)
            gdFReserva2 = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("ModeloVenta")> Public Property ModeloVenta() As String
        Get
            Return gsModeloVenta
        End Get
        Set(ByVal value As String)
            gsModeloVenta = value
        End Set
    End Property

    ''' <summary>
    ''' This property and the Double properties that follow pass values straight through with no
    ''' type conversion, so they keep whatever Double precision the caller supplies.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("TotalXCuotaNoVendido")> Public Property TotalXCuotaNoVendido() As Double
        Get
            Return gdTotalXCuotaNoVendido
        End Get
        Set(ByVal value As Double)
            gdTotalXCuotaNoVendido = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("TotalXCuotaVendido")> Public Property TotalXCuotaVendido() As Double
        Get
            Return gdTotalXCuotaVendido
        End Get
        Set(ByVal value As Double)
            gdTotalXCuotaVendido = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("NoVendidoXMil")> <DataMember()> Public Property NoVendidoXMil() As Double
        Get
            Return gdNoVendidoXMil
        End Get
        Set(ByVal value As Double)
            gdNoVendidoXMil = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("VendidoXMil")> <DataMember()> Public Property VendidoXMil() As Double
        Get
            Return gdVendidoXMil
        End Get
        Set(ByVal value As Double)
            gdVendidoXMil = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("TotalXMilV")> Public Property TotalXMilV() As Double
        Get
            Return gdTotalXMilV
        End Get
        Set(ByVal value As Double)
            gdTotalXMilV = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("NoVendidoInteres")> <DataMember()> Public Property NoVendidoInteres() As Double
        Get
            Return gdNoVendidoInteres
        End Get
        Set(ByVal value As Double)
            gdNoVendidoInteres = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("VendidoInteres")> <DataMember()> Public Property VendidoInteres() As Double
        Get
            Return gdVendidoInteres
        End Get
        Set(ByVal value As Double)
            gdVendidoInteres = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("TotalINV")> <DataMember()> Public Property TotalINV() As Double
        Get
            Return gdTotalINV
        End Get
        Set(ByVal value As Double)
            gdTotalINV = value
        End Set
    End Property

    ''' <summary>
    ''' VNegociadoNV is Double end to end, unlike VNegociadoV, which converts through Decimal.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("VNegociadoNV")> Public Property VNegociadoNV() As Double
        Get
            Return gdVNegociadoNV
        End Get
        Set(ByVal value As Double)
            gdVNegociadoNV = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("VTotalNegociado")> Public Property VTotalNegociado() As Double
        Get
            Return gdVTotalNegociado
        End Get
        Set(ByVal value As Double)
            gdVTotalNegociado = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("NoVendidoSPropio")> <DataMember()> Public Property NoVendidoSPropio() As Double
        Get
            Return gdNoVendidoSPropio
        End Get
        Set(ByVal value As Double)
            gdNoVendidoSPropio = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("VendidoSPropio")> Public Property VendidoSPropio() As Double
        Get
            Return gdVendidoSPropio
        End Get
        Set(ByVal value As Double)
            gdVendidoSPropio = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("TotalSPropio")> <DataMember()> Public Property TotalSPropio() As Double
        Get
            Return gdTotalSPropio
        End Get
        Set(ByVal value As Double)
            gdTotalSPropio = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("NoVendidoKPropio")> <DataMember()> Public Property NoVendidoKPropio() As Double
        Get
            Return gdNoVendidoKPropio
        End Get
        Set(ByVal value As Double)
            gdNoVendidoKPropio = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("VendidoKPropio")> <DataMember()> Public Property VendidoKPropio() As Double
        Get
            Return gdVendidoKPropio
        End Get
        Set(ByVal value As Double)
            gdVendidoKPropio = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("TotalKPropio")> <DataMember()> Public Property TotalKPropio() As Double
        Get
            Return gdTotalKPropio
        End Get
        Set(ByVal value As Double)
            gdTotalKPropio = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("PlanPrestamo")> <DataMember()> Public Property PlanPrestamo() As String
        Get
            Return gsPlanPrestamo
        End Get
        Set(ByVal value As String)
            gsPlanPrestamo = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("Vendedor")> Public Property Vendedor() As String
        Get
            Return gsVendedor
        End Get
        Set(ByVal value As String)
            gsVendedor = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("Consecionario")> <DataMember()> Public Property Consecionario() As String
        Get
            Return gsConsecionario
        End Get
        Set(ByVal value As String)
            gsConsecionario = value
        End Set
    End Property

    'Private Property Interes: Obtiene o establece el Interes intermediario.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("Interes")> Public Property Interes() As Double
        Get
            ' Interes, CapitalInicial and ValorAdmin are Double end to end, with no conversion on
            ' get or set.
            Return gdInteres
        End Get
        Set(ByVal value As Double)
            gdInteres = value
        End Set
    End Property
    'Private Property CapitalInicial: Obtiene o establece el Capital inicial.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("CapitalInicial")> Public Property CapitalInicial() As Double
        Get
            Return gdCapitalInicial
        End Get
        Set(ByVal value As Double)
            gdCapitalInicial = value
        End Set
    End Property
    'Private Property ValorAdmin: Obtiene o establece el Valor de administracion.
    <System.Xml.Serialization.XmlAttribute("ValorAdmin")> <DataMember()> Public Property ValorAdmin() As Double
        Get
            Return gdValorAdmin
        End Get
        Set(ByVal value As Double)
            gdValorAdmin = value
        End Set
    End Property
    'Private Property Producto: Obtiene o establece el Producto.
    <System.Xml.Serialization.XmlAttribute("Producto")> <DataMember()> Public Property Producto() As String
        Get
            Return gsProducto
        End Get
        Set(ByVal value As String)
            gsProducto = value
        End Set
    End Property
    'Private Property CantidadVendidos: Obtiene o establece la CantidadVendidos.
    <System.Xml.Serialization.XmlAttribute("CantidadVendidos")> <DataMember()> Public Property CantidadVendidos() As Integer
        Get
            Return giCantidadVendidos
        End Get
        Set(ByVal value As Integer)
            giCantidadVendidos = value
        End Set
    End Property

    <DataMember()> <System.Xml.Serialization.XmlAttribute("TipoPrestamo")> Public Property TipoPrestamo() As String
        Get
            Return gsTipoPrestamo
        End Get
        Set(ByVal value As String)
            gsTipoPrestamo = value
        End Set
    End Property
    'Private Property Ingresos: Obtiene o establece el Total de INGRESOS p/proyecto.
    <System.Xml.Serialization.XmlAttribute("Ingresos")> <DataMember()> Public Property Ingresos() As Decimal
        Get
            ' The Double field is returned as Decimal, so Ingresos and Costos are rounded to 15
            ' significant digits when read.
            Return gdIngresos
        End Get
        Set(ByVal value As Decimal)
            gdIngresos = value
        End Set
    End Property
    'Private Property Costos: Obtiene o establece el Total de COSTOS p/proyecto.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("Costos")> Public Property Costos() As Decimal
        Get
            Return gdCostos
        End Get
        Set(ByVal value As Decimal)
            gdCostos = value
        End Set
    End Property
    'Private Property NDocFondeador: Obtiene o establece el numero del documento del fondeador.
    <System.Xml.Serialization.XmlAttribute("NDocFondeador")> <DataMember()> Public Property NDocFondeador() As String
        Get
            Return gsNDocFondeador
        End Get
        Set(ByVal value As String)
            gsNDocFondeador = value
        End Set
    End Property
    'Private Property TDocFondeador: Obtiene o establece el tipo del documento del fondeador.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("TDocFondeador")> Public Property TDocFondeador() As String
        Get
            Return gsTDocFondeador
        End Get
        Set(ByVal value As String)
            gsTDocFondeador = value
        End Set
    End Property

    ''' <summary>
    ''' PFReserva2 and PFReserva expose Double fields as Decimal and round on read in the same way.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("PFReserva2")> Public Property PFReserva2() As Decimal
        Get
            Return gdPFReserva2
        End Get
        Set(ByVal value As Decimal)
            gdPFReserva2 = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttribute("PFReserva")> <DataMember()> Public Property PFReserva() As Decimal
        Get
            Return gdPFReserva
        End Get
        Set(ByVal value As Decimal)
            gdPFReserva = value
        End Set
    End Property

    ''' <summary>
    ''' The AXMil attribute carries gbXMil, a plain Boolean written by XmlSerializer as true or
    ''' false.
    ''' </summary>
    <DataMember()> <System.Xml.Serialization.XmlAttribute("AXMil")> Public Property AXMil() As Boolean
        Get
            Return gbXMil
        End Get
        Set(ByVal value As Boolean)
            gbXMil = value
        End Set
    End Property
    'Private Property Tasa: Obtiene o establece la Tasa.
    <System.Xml.Serialization.XmlAttribute("Tasa")> <DataMember()> Public Property Tasa() As Decimal
        Get
            ' Tasa is Decimal outside but Double inside, so a rate such as 0.0123456789012345678
            ' is read back with 15 significant digits.
            Return gdTasa
        End Get
        Set(ByVal value As Decimal)
            gdTasa = value
        End Set
    End Property
    'Private Property FCompra: Obtiene o establece la Fecha de Compra.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("FCompra")> Public Property FCompra() As Date
        Get
            ' XmlSerializer writes Date attributes in xs:dateTime form. An unset FCompra
            ' serializes as Date's default value.
            Return gdFCompra
        End Get
        Set(ByVal value As Date)
            gdFCompra = value
        End Set
    End Property

    ''' <summary>
    ''' FPPago behaves like FCompra: an unset value is written as Date's default.
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("FPPago")> <DataMember()> Public Property FPPago() As Date
        Get
            Return gdFPPago
        End Get
        Set(ByVal value As Date)
            gdFPPago = value
        End Set
    End Property
    'Private Property IdUsuario: Obtiene o establece el ID del usuario que hace la venta.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("IdUsuario")> Public Property IdUsuario() As String
        Get
            Return gsIdUsuario
        End Get
        Set(ByVal value As String)
            gsIdUsuario = value
        End Set
    End Property

    'Private Property Total: Obtiene o establece el TotalVenta.
    <System.Xml.Serialization.XmlAttribute("Total")> <DataMember()> Public Property Total() As Decimal
        Get
            ' Total is Decimal outside over a Double, with the same 15-digit rounding on read.
            Return gdTotal
        End Get
        Set(ByVal value As Decimal)
            gdTotal = value
        End Set
    End Property
    'Private Property Transaccion: Obtiene o establece la Transaccion.
    <DataMember()> Public Property Transaccion() As DataSet
        Get
            Return gsTransaccion
        End Get
        Set(ByVal value As DataSet)
            gsTransaccion = value
        End Set
    End Property

    'Funcionalidad Relacion Uno a Muchos'
    'Private Property DPrestamo: Obtiene o establece la colección de DPrestamo.
    <XmlElement("DPRESTAMO")> <DataMember()> Public Property DPrestamo() As List(Of DPrestamo)
        Get
            ' Each DPrestamo item becomes its own DPRESTAMO element directly under PRESTAMOS, with
            ' no wrapping element. The getter returns the list itself, so changes a caller makes
            ' to it change this record.
            Return goDetalle
        End Get
        Set(ByVal value As List(Of DPrestamo))
            goDetalle = value
        End Set
    End Property

    'Private Property IdPrestamo: Obtiene o establece el Identificador unico del préstamo.
    <System.Xml.Serialization.XmlAttribute("IdPrestamo")> <DataMember()> Public Property IdPrestamo() As String
        Get
            Return gsIdPrestamo
        End Get
        Set(ByVal value As String)
            gsIdPrestamo = value
        End Set
    End Property
    'Private Property NoPrestamo: Obtiene o establece el numero del préstamo.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("NoPrestamo")> Public Property NoPrestamo() As String
        Get
            Return gsNoPrestamo
        End Get
        Set(ByVal value As String)
            gsNoPrestamo = value
        End Set
    End Property
    'Private Property Nombre: Obtiene o establece el nombre del cliente o acreedor.
    <System.Xml.Serialization.XmlAttribute("Nombre")> <DataMember()> Public Property Nombre() As String
        Get
            Return gsNombre
        End Get
        Set(value As String)
            gsNombre = value
        End Set
    End Property
    'Private Property Cantidad: Obtiene o establece la Cantidad del Prestamo a solicitar.
    <System.Xml.Serialization.XmlAttribute("Cantidad")> <DataMember()> Public Property Cantidad() As Integer
        Get
            Return giCantidad
        End Get
        Set(ByVal value As Integer)
            giCantidad = value
        End Set
    End Property

    'Private Property ValorCuota: Obtiene o establece la Valor cuota.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("ValorCuota")> Public Property ValorCuota() As Decimal
        Get
            ' ValorCuota reads its Double field back as Decimal, so cents survive but digits
            ' beyond 15 significant ones are rounded.
            Return gdValorCuota
        End Get
        Set(ByVal value As Decimal)
            gdValorCuota = value
        End Set
    End Property

    'Private Property Desembolso: Obtiene o establece la Desembolso.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("Desembolso")> Public Property Desembolso() As Decimal
        Get
            Return gdDesembolso
        End Get
        Set(value As Decimal)
            gdDesembolso = value
        End Set
    End Property
    'Private Property FReserva: Obtiene o establece el Valor de la 1RESERVA
    <System.Xml.Serialization.XmlAttribute("FReserva")> <DataMember()> Public Property FReserva() As Decimal
        Get
            ' FReserva exposes gdFReserva as Decimal, with the same rounding as FReserva2.
            Return gdFReserva
        End Get
        Set(value As Decimal)
            gdFReserva = value
        End Set
    End Property
    'Private Property VNegociadoV: Obtiene o establece el VNegociadoVALORES.
    <System.Xml.Serialization.XmlAttribute("VNegociadoV")> <DataMember()> Public Property VNegociadoV() As Decimal
        Get
            ' Decimal over a Double field, unlike its Double-typed sibling VNegociadoNV.
            Return gdVNegociadoV
        End Get
        Set(ByVal value As Decimal)
            gdVNegociadoV = value
        End Set
    End Property
    'AbonoK Contable
    <DataMember()> <System.Xml.Serialization.XmlAttribute("AbonoK")> Public Property AbonoK() As Decimal
        Get
            ' AbonoK and the three properties below are Decimal end to end, so they keep every
            ' digit they are given.
            Return gdAbonoK
        End Get
        Set(ByVal value As Decimal)
            gdAbonoK = value
        End Set
    End Property

    'No AbonoK Contable
    <System.Xml.Serialization.XmlAttribute("NoAbonoK")> <DataMember()> Public Property NoAbonoK() As Decimal
        Get
            Return gdNoAbonoK
        End Get
        Set(ByVal value As Decimal)
            gdNoAbonoK = value
        End Set
    End Property

    'Private Property InteresKI: Obtiene o establece el Interes de Intermediacion.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("InteresKI")> Public Property InteresKI() As Decimal
        Get
            Return gdInteresKI
        End Get
        Set(ByVal value As Decimal)
            gdInteresKI = value
        End Set
    End Property

    'Private Property NoInteresKI: Obtiene o establece el Interes de Intermediacion no abonado.
    <DataMember()> <System.Xml.Serialization.XmlAttribute("NoInteresKI")> Public Property NoInteresKI() As Decimal
        Get
            Return gdNoInteresKI
        End Get
        Set(ByVal value As Decimal)
            gdNoInteresKI = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor. It leaves every field at its
    ''' default, so strings and the DPrestamo list start as Nothing and numbers start at zero.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Auto-implemented, so it has a compiler-generated backing field and starts as Nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("IdCuentaOrden")> Public Property IdCuentaOrden As String
End Class
