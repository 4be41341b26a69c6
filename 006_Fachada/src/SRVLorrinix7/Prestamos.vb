Imports System.ServiceModel
Imports System.Data
Imports Motor2
Imports Motor2.CBase2
Imports System.ComponentModel
Namespace SRVLorrinix7
''' <summary>
''' Wire identity of the loan record: the service matches it by the contract name and namespace
''' given here, not by the class name, so the class can be renamed but changing either string stops
''' messages from binding to this type. The class also implements IExtensibleDataObject so unknown
''' members survive a round trip, and INotifyPropertyChanged so bound controls refresh on every real
''' change.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
 System.Runtime.Serialization.DataContractAttribute(Name:="Prestamos", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),
 System.SerializableAttribute()>
Public Class Prestamos
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, INotifyPropertyChanged

    ''' <summary>
    ''' This is excluded from [Serializable] field serialization, so unknown service data survives
    ''' only the data contract path, never a formatter round trip. Under the data contract path it
    ''' still travels, through the ExtensionData property.
    ''' </summary>
    <System.NonSerializedAttribute()>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' Under formatter serialization, a stream that lacks this field still loads without error and
    ''' leaves the field at its default. The same holds for every field below. With no data contract
    ''' member either, a missing value reads as False, 0, Nothing or Date.MinValue, never as an
    ''' error.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private AXMilField As Boolean

    ''' <summary>
    ''' AbonoK and NoAbonoK are independent Decimal fields. This class enforces no sum, sign or
    ''' ordering between them, so any rule that ties them together has to be checked by the code
    ''' that fills them.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private AbonoKField As Decimal

    ''' <summary>
    ''' CBXMilContable is stored apart from AXMil. Setting one never changes or announces the other,
    ''' so a listener that depends on both has to react to both property names.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CBXMilContableField As Boolean

    ''' <summary>
    ''' Cantidad and CantidadVendidos are 32-bit counts. Nothing here checks that either is
    ''' non-negative or that the second stays at or below the first, so a value such as -3 is stored
    ''' and sent as given.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CantidadField As Integer

    ''' <summary>
    ''' Integer arithmetic in Visual Basic checks overflow by default. Adding 1 to a count held at
    ''' Integer.MaxValue (2147483647) therefore throws OverflowException before the setter is even
    ''' reached.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CantidadVendidosField As Integer

    ''' <summary>
    ''' Double cannot hold most decimal fractions exactly: 0.1 + 0.2 computed in Double is
    ''' 0.30000000000000004. An equality test between this value and a Decimal amount can fail by
    ''' that tiny margin.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CapitalInicialField As Double

    ''' <summary>
    ''' String members read as Nothing until they are assigned or received. The Visual Basic =
    ''' operator treats a Nothing string as "", so Consecionario = "" is True for both, while
    ''' calling .Length on Nothing throws NullReferenceException.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ConsecionarioField As String

    ''' <summary>
    ''' Decimal keeps base-10 fractions exact, so 0.1D + 0.2D equals 0.3D. Arithmetic that goes past
    ''' about 7.9E+28 throws OverflowException instead of losing precision.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CostosField As Decimal

    ''' <summary>
    ''' This member is a String while CuentaFR and CuentaFR2 are Long, so only this one keeps
    ''' leading zeros. The text "0012" converted to Long becomes 12 and is written back as "12".
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CuentaDestinoField As String

    ''' <summary>
    ''' When the element is absent this stays 0, so 0 cannot be told apart from a missing account
    ''' number.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CuentaFRField As Long

    ''' <summary>
    ''' The setter accepts any Long, negative values included. Long arithmetic also checks overflow
    ''' by default, so Long.MaxValue + 1 throws OverflowException in the caller.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CuentaFR2Field As Long

    ''' <summary>
    ''' The element type is written with Global because the property is also named DPrestamo. Inside
    ''' this class a bare DPrestamo binds to the property, and Global makes the type lookup start at
    ''' the root namespace.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DPrestamoField() As Global.Fachada.SRVLorrinix7.DPrestamo

    ''' <summary>
    ''' DTF is kept as text next to the Decimal PuntosDTF. Nothing here parses it or keeps the two
    ''' consistent, so numeric use needs a conversion that copes with Nothing or text that will not
    ''' parse.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DTFField As String

    ''' <summary>
    ''' The setter accepts any Decimal, negative ones included. It writes only this field, so no
    ''' other amount in the object is recomputed when Desembolso changes.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DesembolsoField As Decimal

    ''' <summary>
    ''' When the service omits this element the field stays at Date.MinValue, so callers cannot tell
    ''' "absent" from a real date by this property alone.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private FCompraField As Date

    ''' <summary>
    ''' Date.Today has Kind Local while New Date(2020, 1, 31) has Kind Unspecified. The data
    ''' contract serializer writes a Local value with an offset and an Unspecified one without, so
    ''' one calendar day can go out in two forms.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private FPPagoField As Date

    ''' <summary>
    ''' FReserva, FReserva2, PFReserva and PFReserva2 are four independent Decimal fields. No setter
    ''' reads or updates another of them, so copying between them is left to callers.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private FReservaField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private FReserva2Field As Decimal

    ''' <summary>
    ''' IdDiario is the only numeric identifier. The other Id members are strings and keep whatever
    ''' spacing, case and leading zeros the service or caller supplied.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdDiarioField As Long

    ''' <summary>
    ''' IdPrestamo and NoPrestamo are separate strings. Nothing here keeps them in step, and
    ''' changing one raises an event for that name only.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdPrestamoField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdProyectoVentaField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdTRXField As String

    ''' <summary>
    ''' No trimming, case folding or validation happens in these string setters. "abc " and "abc"
    ''' are therefore stored and sent as different values.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdUsuarioField As String

    ''' <summary>
    ''' Ingresos and Costos are both Decimal, so their difference is exact: 100.10D - 40.05D gives
    ''' 60.05D with no rounding.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IngresosField As Decimal

    ''' <summary>
    ''' Interes is Double while InteresKI and NoInteresKI are Decimal. Converting a Double to
    ''' Decimal rounds to Decimal precision, and it throws OverflowException for NaN, infinity or
    ''' values past Decimal range such as 1E+30.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private InteresField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private InteresKIField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ModeloVentaField As String

    ''' <summary>
    ''' NDocFondeador pairs by name with TDocFondeador, as NDocPagaduria does with TDocPagaduria.
    ''' Setting one never clears or checks its partner, so a filled value next to a Nothing partner
    ''' is stored as is.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NDocFondeadorField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NDocPagaduriaField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoAbonoKField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoInteresKIField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoPrestamoField As String

    ''' <summary>
    ''' The NoVendido members mirror the Vendido members by name. This class neither sums them into
    ''' TotalKPropio, TotalSPropio or TotalINV nor checks that they match, so each total reads back
    ''' only what was last assigned to it.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoVendidoInteresField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoVendidoKPropioField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoVendidoSPropioField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoVendidoXMilField As Double

    ''' <summary>
    ''' A listener that reads Nombre during PropertyChanged gets the new string, because the field
    ''' is set before the event. Strings are immutable, so the listener cannot alter the stored text
    ''' through the reference it reads.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NombreField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private PFReservaField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private PFReserva2Field As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private PlanPrestamoField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ProductoField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private PuntosDTFField As Decimal

    ''' <summary>
    ''' RCuotasCantidad is a String while Cantidad is an Integer. No conversion between them happens
    ''' here, so numeric use of this member needs parsing and a plan for Nothing or "".
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private RCuotasCantidadField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TDocFondeadorField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TDocPagaduriaField As String

    ''' <summary>
    ''' Setting Tasa never changes tasaFija or PuntosDTF. Any rule that links a rate to its flag or
    ''' its points has to be applied outside this class.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TasaField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TipoPrestamoField As String

    ''' <summary>
    ''' Total is Decimal while TotalINV, TotalKPropio and TotalSPropio are Double. Comparing Total
    ''' with any of them for equality is subject to Double rounding.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TotalField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TotalINVField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TotalKPropioField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TotalSPropioField As Double

    ''' <summary>
    ''' TotalXCuotaNoVendido and TotalXCuotaVendido are independent Doubles. Neither is derived from
    ''' the Vendido or NoVendido members, so updating those leaves these values and their bindings
    ''' unchanged.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TotalXCuotaNoVendidoField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TotalXCuotaVendidoField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TotalXMilVField As Double

    ''' <summary>
    ''' DataSet implements IXmlSerializable, so on the data contract path this member is written as
    ''' XML through that interface rather than member by member like the rest of the class.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TransaccionField As System.Data.DataSet

    ''' <summary>
    ''' This member is Double while VNegociadoV is Decimal. Combining the two in Visual Basic widens
    ''' the Decimal to Double, so the sum carries Double rounding. Convert to Decimal first when an
    ''' exact result is needed.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VNegociadoNVField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VNegociadoVField As Decimal

    ''' <summary>
    ''' VTotalNegociado is not computed from VNegociadoNV and VNegociadoV. Assigning either part
    ''' leaves it unchanged and raises no event for it.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VTotalNegociadoField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ValorAdminField As Double

    ''' <summary>
    ''' ValorCuota and ValorPago are Decimal while ValorAdmin is Double. A sum that mixes ValorAdmin
    ''' with either of them comes out as Double.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ValorCuotaField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ValorPagoField As Decimal

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VendedorField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VendidoInteresField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VendidoKPropioField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VendidoSPropioField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private VendidoXMilField As Double

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private lbRtaField As String

    ''' <summary>
    ''' Boolean data members are written as the XML values true or false. A missing element reads as
    ''' False, so the wire cannot mark this flag as unknown.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private tasaFijaField As Boolean

    ''' <summary>
    ''' Holds any members the service sent that this class does not declare. The serializer writes
    ''' them back on the next send, so replacing or clearing this value before returning the object
    ''' drops that data for the service.
    ''' </summary>
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            ' The serializer fills this property when reading and reads it back when writing. The
            ' object returned here must stay in the field between a receive and the next send for
            ' the unknown members to go back.
            Return Me.extensionDataField
        End Get
        Set(ByVal value As System.Runtime.Serialization.ExtensionDataObject)
            ' Unlike the data member setters, this one has no equality guard and raises no
            ' PropertyChanged. Replacing or clearing the extension data is invisible to bound
            ' listeners.
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' With no Name, the element name on the wire is the property name, so renaming a property
    ''' silently stops it from matching the service's element. With no IsRequired, a missing element
    ''' leaves the field at its default. With no Order, elements are written and expected in ordinal
    ''' name order, not declaration order: "AXMil" comes before "AbonoK" because 'X' (0x58) sorts
    ''' before 'b' (0x62).
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property AXMil() As Boolean
        Get
            ' Every getter in this class only returns its backing field. Reading a property never
            ' computes, validates or raises anything, so it has no side effects.
            Return Me.AXMilField
        End Get
        Set(ByVal value As Boolean)
            ' The equality guard keeps a repeated assignment from raising PropertyChanged. Without
            ' it, every bound-control write-back would announce a change and refresh the screen
            ' again. Every setter follows this compare, assign, then raise order, so handlers
            ' always read the new value.
            If (Me.AXMilField.Equals(value) <> True) Then
                Me.AXMilField = value
                Me.RaisePropertyChanged("AXMil")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property AbonoK() As Decimal
        Get
            ' Decimal is a value type, so the caller receives a copy. Changing that copy does not
            ' alter the stored amount until it is assigned back through the setter.
            Return Me.AbonoKField
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality ignores scale: 1.0D equals 1.00D. Assigning 1.00 over 1.0 keeps the
            ' stored 1.0 and raises nothing, so the digits written on the wire keep the old scale.
            If (Me.AbonoKField.Equals(value) <> True) Then
                Me.AbonoKField = value
                ' If a handler throws, the exception leaves the setter after the field has already
                ' been updated. The new value stays in place even though the caller sees the
                ' error.
                Me.RaisePropertyChanged("AbonoK")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property CBXMilContable() As Boolean
        Get
            Return Me.CBXMilContableField
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean has only two values, so this event fires only on a real flip: False to
            ' True or True to False.
            If (Me.CBXMilContableField.Equals(value) <> True) Then
                Me.CBXMilContableField = value
                ' A handler may assign other properties of this object. Those setters raise their
                ' own events while this one is still running, and a handler that gives this same
                ' property a different value re-enters this setter.
                Me.RaisePropertyChanged("CBXMilContable")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Cantidad() As Integer
        Get
            Return Me.CantidadField
        End Get
        Set(ByVal value As Integer)
            ' The compare and the assignment are separate steps with no lock. Two threads setting
            ' Cantidad at the same moment can both pass the compare and raise two events, and the
            ' field keeps whichever write came last.
            If (Me.CantidadField.Equals(value) <> True) Then
                Me.CantidadField = value
                ' When several listeners are attached, they run one after another in subscription
                ' order, all before the setter returns to its caller.
                Me.RaisePropertyChanged("Cantidad")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property CantidadVendidos() As Integer
        Get
            Return Me.CantidadVendidosField
        End Get
        Set(ByVal value As Integer)
            If (Me.CantidadVendidosField.Equals(value) <> True) Then
                Me.CantidadVendidosField = value
                Me.RaisePropertyChanged("CantidadVendidos")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property CapitalInicial() As Double
        Get
            Return Me.CapitalInicialField
        End Get
        Set(ByVal value As Double)
            ' Double.Equals treats NaN as equal to NaN, so assigning NaN twice raises only once.
            ' It also treats 0.0 and -0.0 as equal, so switching the sign of zero keeps the old
            ' field value and raises nothing.
            If (Me.CapitalInicialField.Equals(value) <> True) Then
                Me.CapitalInicialField = value
                Me.RaisePropertyChanged("CapitalInicial")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Consecionario() As String
        Get
            Return Me.ConsecionarioField
        End Get
        Set(ByVal value As String)
            ' Strings are compared by reference, not by content. An equal string in a different
            ' instance still counts as a change and raises the event. Nothing to Nothing does not
            ' raise it, and Nothing to "" does.
            If (Object.ReferenceEquals(Me.ConsecionarioField, value) <> True) Then
                Me.ConsecionarioField = value
                Me.RaisePropertyChanged("Consecionario")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Costos() As Decimal
        Get
            Return Me.CostosField
        End Get
        Set(ByVal value As Decimal)
            If (Me.CostosField.Equals(value) <> True) Then
                Me.CostosField = value
                Me.RaisePropertyChanged("Costos")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property CuentaDestino() As String
        Get
            Return Me.CuentaDestinoField
        End Get
        Set(ByVal value As String)
            ' A string built at run time, such as New String("x"c, 3), is a new instance on each
            ' call. Assigning it twice therefore raises PropertyChanged twice although the text
            ' "xxx" is unchanged, while assigning the same variable twice raises once.
            If (Object.ReferenceEquals(Me.CuentaDestinoField, value) <> True) Then
                Me.CuentaDestinoField = value
                Me.RaisePropertyChanged("CuentaDestino")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property CuentaFR() As Long
        Get
            Return Me.CuentaFRField
        End Get
        Set(ByVal value As Long)
            ' Long.Equals compares the exact value, so assigning 7 over 7 raises nothing and 7
            ' over 8 raises once. Negative numbers count as ordinary changes.
            If (Me.CuentaFRField.Equals(value) <> True) Then
                Me.CuentaFRField = value
                Me.RaisePropertyChanged("CuentaFR")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property CuentaFR2() As Long
        Get
            Return Me.CuentaFR2Field
        End Get
        Set(ByVal value As Long)
            If (Me.CuentaFR2Field.Equals(value) <> True) Then
                Me.CuentaFR2Field = value
                Me.RaisePropertyChanged("CuentaFR2")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DPrestamo() As Global.Fachada.SRVLorrinix7.DPrestamo()
        Get
            ' The getter returns the stored array itself, not a copy. Writing an element through
            ' the returned reference changes this object's data, and that change is sent with it.
            Return Me.DPrestamoField
        End Get
        Set(ByVal value As Global.Fachada.SRVLorrinix7.DPrestamo())
            ' The array is compared only by reference. Replacing an element or changing an item
            ' inside the current array raises nothing, so bound views stay stale until a new array
            ' is assigned. A null array and an empty array are different values here.
            If (Object.ReferenceEquals(Me.DPrestamoField, value) <> True) Then
                Me.DPrestamoField = value
                Me.RaisePropertyChanged("DPrestamo")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DTF() As String
        Get
            Return Me.DTFField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.DTFField, value) <> True) Then
                Me.DTFField = value
                Me.RaisePropertyChanged("DTF")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Desembolso() As Decimal
        Get
            Return Me.DesembolsoField
        End Get
        Set(ByVal value As Decimal)
            If (Me.DesembolsoField.Equals(value) <> True) Then
                Me.DesembolsoField = value
                Me.RaisePropertyChanged("Desembolso")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property FCompra() As Date
        Get
            ' Date is a value type, so the caller gets a copy. Methods such as AddDays return a
            ' new Date, and the stored date changes only when that result is assigned back.
            Return Me.FCompraField
        End Get
        Set(ByVal value As Date)
            ' DateTime equality compares ticks only and ignores Kind. Assigning a Utc value with
            ' the same ticks over a Local one keeps the old Kind and raises nothing, and the Kind
            ' decides how the date is written on the wire.
            If (Me.FCompraField.Equals(value) <> True) Then
                Me.FCompraField = value
                Me.RaisePropertyChanged("FCompra")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property FPPago() As Date
        Get
            Return Me.FPPagoField
        End Get
        Set(ByVal value As Date)
            If (Me.FPPagoField.Equals(value) <> True) Then
                Me.FPPagoField = value
                Me.RaisePropertyChanged("FPPago")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property FReserva() As Decimal
        Get
            Return Me.FReservaField
        End Get
        Set(ByVal value As Decimal)
            If (Me.FReservaField.Equals(value) <> True) Then
                Me.FReservaField = value
                Me.RaisePropertyChanged("FReserva")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property FReserva2() As Decimal
        Get
            Return Me.FReserva2Field
        End Get
        Set(ByVal value As Decimal)
            If (Me.FReserva2Field.Equals(value) <> True) Then
                Me.FReserva2Field = value
                Me.RaisePropertyChanged("FReserva2")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IdDiario() As Long
        Get
            ' IdDiario is a 64-bit value. Putting it into an Integer throws OverflowException once
            ' it passes 2147483647.
            Return Me.IdDiarioField
        End Get
        Set(ByVal value As Long)
            If (Me.IdDiarioField.Equals(value) <> True) Then
                Me.IdDiarioField = value
                Me.RaisePropertyChanged("IdDiario")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IdPrestamo() As String
        Get
            Return Me.IdPrestamoField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.IdPrestamoField, value) <> True) Then
                Me.IdPrestamoField = value
                Me.RaisePropertyChanged("IdPrestamo")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IdProyectoVenta() As String
        Get
            Return Me.IdProyectoVentaField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.IdProyectoVentaField, value) <> True) Then
                Me.IdProyectoVentaField = value
                Me.RaisePropertyChanged("IdProyectoVenta")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IdTRX() As String
        Get
            Return Me.IdTRXField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.IdTRXField, value) <> True) Then
                Me.IdTRXField = value
                Me.RaisePropertyChanged("IdTRX")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IdUsuario() As String
        Get
            Return Me.IdUsuarioField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.IdUsuarioField, value) <> True) Then
                Me.IdUsuarioField = value
                Me.RaisePropertyChanged("IdUsuario")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Ingresos() As Decimal
        Get
            Return Me.IngresosField
        End Get
        Set(ByVal value As Decimal)
            ' Decimal.Equals compares the numeric value, so 10D over 10D raises nothing while 10D
            ' over 10.01D raises once.
            If (Me.IngresosField.Equals(value) <> True) Then
                Me.IngresosField = value
                Me.RaisePropertyChanged("Ingresos")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Interes() As Double
        Get
            Return Me.InteresField
        End Get
        Set(ByVal value As Double)
            ' Apart from NaN and signed zero, Double.Equals is an exact comparison. A recomputed
            ' 0.30000000000000004 assigned over 0.3 counts as a change and raises the event.
            If (Me.InteresField.Equals(value) <> True) Then
                Me.InteresField = value
                Me.RaisePropertyChanged("Interes")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property InteresKI() As Decimal
        Get
            Return Me.InteresKIField
        End Get
        Set(ByVal value As Decimal)
            ' A Decimal produced by dividing, such as 1D / 3D, carries 28 digits. Assigning the
            ' rounded 0.33D over it raises the event, because the two values differ.
            If (Me.InteresKIField.Equals(value) <> True) Then
                Me.InteresKIField = value
                Me.RaisePropertyChanged("InteresKI")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property ModeloVenta() As String
        Get
            Return Me.ModeloVentaField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.ModeloVentaField, value) <> True) Then
                Me.ModeloVentaField = value
                Me.RaisePropertyChanged("ModeloVenta")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NDocFondeador() As String
        Get
            Return Me.NDocFondeadorField
        End Get
        Set(ByVal value As String)
            ' A value set here is not checked against TDocFondeador, so a document number without
            ' a type is accepted.
            If (Object.ReferenceEquals(Me.NDocFondeadorField, value) <> True) Then
                Me.NDocFondeadorField = value
                Me.RaisePropertyChanged("NDocFondeador")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NDocPagaduria() As String
        Get
            Return Me.NDocPagaduriaField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.NDocPagaduriaField, value) <> True) Then
                Me.NDocPagaduriaField = value
                Me.RaisePropertyChanged("NDocPagaduria")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoAbonoK() As Decimal
        Get
            Return Me.NoAbonoKField
        End Get
        Set(ByVal value As Decimal)
            If (Me.NoAbonoKField.Equals(value) <> True) Then
                Me.NoAbonoKField = value
                Me.RaisePropertyChanged("NoAbonoK")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoInteresKI() As Decimal
        Get
            Return Me.NoInteresKIField
        End Get
        Set(ByVal value As Decimal)
            If (Me.NoInteresKIField.Equals(value) <> True) Then
                Me.NoInteresKIField = value
                Me.RaisePropertyChanged("NoInteresKI")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoPrestamo() As String
        Get
            Return Me.NoPrestamoField
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing over a non-empty NoPrestamo raises the event, and afterwards the
            ' getter returns Nothing, not "".
            If (Object.ReferenceEquals(Me.NoPrestamoField, value) <> True) Then
                Me.NoPrestamoField = value
                Me.RaisePropertyChanged("NoPrestamo")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoVendidoInteres() As Double
        Get
            Return Me.NoVendidoInteresField
        End Get
        Set(ByVal value As Double)
            ' The getter and the setter use this same field, so a value read back right after
            ' assignment is exactly the one assigned.
            If (Me.NoVendidoInteresField.Equals(value) <> True) Then
                Me.NoVendidoInteresField = value
                Me.RaisePropertyChanged("NoVendidoInteres")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoVendidoKPropio() As Double
        Get
            Return Me.NoVendidoKPropioField
        End Get
        Set(ByVal value As Double)
            If (Me.NoVendidoKPropioField.Equals(value) <> True) Then
                Me.NoVendidoKPropioField = value
                Me.RaisePropertyChanged("NoVendidoKPropio")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoVendidoSPropio() As Double
        Get
            Return Me.NoVendidoSPropioField
        End Get
        Set(ByVal value As Double)
            If (Me.NoVendidoSPropioField.Equals(value) <> True) Then
                Me.NoVendidoSPropioField = value
                Me.RaisePropertyChanged("NoVendidoSPropio")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoVendidoXMil() As Double
        Get
            Return Me.NoVendidoXMilField
        End Get
        Set(ByVal value As Double)
            If (Me.NoVendidoXMilField.Equals(value) <> True) Then
                Me.NoVendidoXMilField = value
                Me.RaisePropertyChanged("NoVendidoXMil")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Nombre() As String
        Get
            Return Me.NombreField
        End Get
        Set(ByVal value As String)
            ' The event carries only the name, so a handler that needs the previous Nombre must
            ' have kept it earlier. The field already holds the new text when the handler runs.
            If (Object.ReferenceEquals(Me.NombreField, value) <> True) Then
                Me.NombreField = value
                Me.RaisePropertyChanged("Nombre")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property PFReserva() As Decimal
        Get
            Return Me.PFReservaField
        End Get
        Set(ByVal value As Decimal)
            If (Me.PFReservaField.Equals(value) <> True) Then
                Me.PFReservaField = value
                Me.RaisePropertyChanged("PFReserva")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property PFReserva2() As Decimal
        Get
            Return Me.PFReserva2Field
        End Get
        Set(ByVal value As Decimal)
            If (Me.PFReserva2Field.Equals(value) <> True) Then
                Me.PFReserva2Field = value
                Me.RaisePropertyChanged("PFReserva2")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property PlanPrestamo() As String
        Get
            Return Me.PlanPrestamoField
        End Get
        Set(ByVal value As String)
            ' Content is not compared here, so reloading the same plan text from another source
            ' still refreshes any bound control once.
            If (Object.ReferenceEquals(Me.PlanPrestamoField, value) <> True) Then
                Me.PlanPrestamoField = value
                Me.RaisePropertyChanged("PlanPrestamo")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Producto() As String
        Get
            Return Me.ProductoField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.ProductoField, value) <> True) Then
                Me.ProductoField = value
                Me.RaisePropertyChanged("Producto")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property PuntosDTF() As Decimal
        Get
            Return Me.PuntosDTFField
        End Get
        Set(ByVal value As Decimal)
            ' PuntosDTF accepts any Decimal, including negative values. Nothing here ties it to a
            ' rate range.
            If (Me.PuntosDTFField.Equals(value) <> True) Then
                Me.PuntosDTFField = value
                Me.RaisePropertyChanged("PuntosDTF")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property RCuotasCantidad() As String
        Get
            Return Me.RCuotasCantidadField
        End Get
        Set(ByVal value As String)
            ' Any string is stored, including text that is not a number. Validation of this member
            ' has to happen outside this class.
            If (Object.ReferenceEquals(Me.RCuotasCantidadField, value) <> True) Then
                Me.RCuotasCantidadField = value
                Me.RaisePropertyChanged("RCuotasCantidad")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TDocFondeador() As String
        Get
            Return Me.TDocFondeadorField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.TDocFondeadorField, value) <> True) Then
                Me.TDocFondeadorField = value
                Me.RaisePropertyChanged("TDocFondeador")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TDocPagaduria() As String
        Get
            Return Me.TDocPagaduriaField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.TDocPagaduriaField, value) <> True) Then
                Me.TDocPagaduriaField = value
                Me.RaisePropertyChanged("TDocPagaduria")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Tasa() As Decimal
        Get
            Return Me.TasaField
        End Get
        Set(ByVal value As Decimal)
            If (Me.TasaField.Equals(value) <> True) Then
                Me.TasaField = value
                Me.RaisePropertyChanged("Tasa")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TipoPrestamo() As String
        Get
            Return Me.TipoPrestamoField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.TipoPrestamoField, value) <> True) Then
                Me.TipoPrestamoField = value
                Me.RaisePropertyChanged("TipoPrestamo")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Total() As Decimal
        Get
            Return Me.TotalField
        End Get
        Set(ByVal value As Decimal)
            ' Total is not recalculated from any other member. It changes, and raises its event,
            ' only when assigned directly.
            If (Me.TotalField.Equals(value) <> True) Then
                Me.TotalField = value
                Me.RaisePropertyChanged("Total")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TotalINV() As Double
        Get
            Return Me.TotalINVField
        End Get
        Set(ByVal value As Double)
            ' TotalINV is Double, so large sums lose exactness once they go past 2^53, that is
            ' 9007199254740992. Beyond that point, consecutive integers can no longer all be
            ' represented.
            If (Me.TotalINVField.Equals(value) <> True) Then
                Me.TotalINVField = value
                Me.RaisePropertyChanged("TotalINV")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TotalKPropio() As Double
        Get
            Return Me.TotalKPropioField
        End Get
        Set(ByVal value As Double)
            If (Me.TotalKPropioField.Equals(value) <> True) Then
                Me.TotalKPropioField = value
                Me.RaisePropertyChanged("TotalKPropio")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TotalSPropio() As Double
        Get
            Return Me.TotalSPropioField
        End Get
        Set(ByVal value As Double)
            If (Me.TotalSPropioField.Equals(value) <> True) Then
                Me.TotalSPropioField = value
                Me.RaisePropertyChanged("TotalSPropio")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TotalXCuotaNoVendido() As Double
        Get
            Return Me.TotalXCuotaNoVendidoField
        End Get
        Set(ByVal value As Double)
            If (Me.TotalXCuotaNoVendidoField.Equals(value) <> True) Then
                Me.TotalXCuotaNoVendidoField = value
                Me.RaisePropertyChanged("TotalXCuotaNoVendido")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TotalXCuotaVendido() As Double
        Get
            Return Me.TotalXCuotaVendidoField
        End Get
        Set(ByVal value As Double)
            If (Me.TotalXCuotaVendidoField.Equals(value) <> True) Then
                Me.TotalXCuotaVendidoField = value
                Me.RaisePropertyChanged("TotalXCuotaVendido")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TotalXMilV() As Double
        Get
            Return Me.TotalXMilVField
        End Get
        Set(ByVal value As Double)
            If (Me.TotalXMilVField.Equals(value) <> True) Then
                Me.TotalXMilVField = value
                Me.RaisePropertyChanged("TotalXMilV")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Transaccion() As System.Data.DataSet
        Get
            ' The getter returns the stored DataSet itself. Rows a caller edits through it are
            ' edits to this object's data and are sent with it.
            Return Me.TransaccionField
        End Get
        Set(ByVal value As System.Data.DataSet)
            ' Only assigning a different DataSet instance raises the event. Adding, editing or
            ' deleting rows in the current DataSet raises nothing through this class, so listeners
            ' must watch the DataSet's own events for that.
            If (Object.ReferenceEquals(Me.TransaccionField, value) <> True) Then
                ' Assigning a new DataSet or Nothing only drops this object's reference. The
                ' previous DataSet is not disposed here and stays alive as long as other
                ' references hold it.
                Me.TransaccionField = value
                Me.RaisePropertyChanged("Transaccion")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property VNegociadoNV() As Double
        Get
            Return Me.VNegociadoNVField
        End Get
        Set(ByVal value As Double)
            ' Assigning a Decimal such as VNegociadoV here widens it to Double, so 0.1D stored
            ' here becomes the nearest Double, not exactly one tenth.
            If (Me.VNegociadoNVField.Equals(value) <> True) Then
                Me.VNegociadoNVField = value
                Me.RaisePropertyChanged("VNegociadoNV")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property VNegociadoV() As Decimal
        Get
            Return Me.VNegociadoVField
        End Get
        Set(ByVal value As Decimal)
            If (Me.VNegociadoVField.Equals(value) <> True) Then
                Me.VNegociadoVField = value
                Me.RaisePropertyChanged("VNegociadoV")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property VTotalNegociado() As Double
        Get
            Return Me.VTotalNegociadoField
        End Get
        Set(ByVal value As Double)
            ' Because no other setter writes this field, a listener on VTotalNegociado fires only
            ' for direct assignments to it.
            If (Me.VTotalNegociadoField.Equals(value) <> True) Then
                Me.VTotalNegociadoField = value
                Me.RaisePropertyChanged("VTotalNegociado")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property ValorAdmin() As Double
        Get
            Return Me.ValorAdminField
        End Get
        Set(ByVal value As Double)
            If (Me.ValorAdminField.Equals(value) <> True) Then
                Me.ValorAdminField = value
                Me.RaisePropertyChanged("ValorAdmin")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property ValorCuota() As Decimal
        Get
            Return Me.ValorCuotaField
        End Get
        Set(ByVal value As Decimal)
            ' ValorCuota keeps Decimal precision. A quota such as 1000D / 3D stays
            ' 333.3333333333333333333333333 until the caller rounds it.
            If (Me.ValorCuotaField.Equals(value) <> True) Then
                Me.ValorCuotaField = value
                Me.RaisePropertyChanged("ValorCuota")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property ValorPago() As Decimal
        Get
            Return Me.ValorPagoField
        End Get
        Set(ByVal value As Decimal)
            If (Me.ValorPagoField.Equals(value) <> True) Then
                Me.ValorPagoField = value
                Me.RaisePropertyChanged("ValorPago")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Vendedor() As String
        Get
            Return Me.VendedorField
        End Get
        Set(ByVal value As String)
            ' Each distinct string instance counts as a change, so binding write-backs that build
            ' a new string on each edit refresh listeners even when the text is the same.
            If (Object.ReferenceEquals(Me.VendedorField, value) <> True) Then
                Me.VendedorField = value
                Me.RaisePropertyChanged("Vendedor")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property VendidoInteres() As Double
        Get
            Return Me.VendidoInteresField
        End Get
        Set(ByVal value As Double)
            If (Me.VendidoInteresField.Equals(value) <> True) Then
                Me.VendidoInteresField = value
                Me.RaisePropertyChanged("VendidoInteres")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property VendidoKPropio() As Double
        Get
            Return Me.VendidoKPropioField
        End Get
        Set(ByVal value As Double)
            ' Assigning Double.PositiveInfinity is accepted and raises the event. Nothing here
            ' rejects infinity or NaN.
            If (Me.VendidoKPropioField.Equals(value) <> True) Then
                Me.VendidoKPropioField = value
                Me.RaisePropertyChanged("VendidoKPropio")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property VendidoSPropio() As Double
        Get
            Return Me.VendidoSPropioField
        End Get
        Set(ByVal value As Double)
            If (Me.VendidoSPropioField.Equals(value) <> True) Then
                Me.VendidoSPropioField = value
                Me.RaisePropertyChanged("VendidoSPropio")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property VendidoXMil() As Double
        Get
            Return Me.VendidoXMilField
        End Get
        Set(ByVal value As Double)
            ' This setter writes only VendidoXMil. TotalXMilV and NoVendidoXMil keep their values
            ' and raise nothing.
            If (Me.VendidoXMilField.Equals(value) <> True) Then
                Me.VendidoXMilField = value
                Me.RaisePropertyChanged("VendidoXMil")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lowercase names sort after every uppercase one in ordinal order, so this member and tasaFija
    ''' are last on the wire. The element name is "lbRta" exactly, so changing its case breaks
    ''' matching with the service.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property lbRta() As String
        Get
            ' The getter may return Nothing. Use the = operator, which treats Nothing as "",
            ' rather than instance methods when testing it.
            Return Me.lbRtaField
        End Get
        Set(ByVal value As String)
            ' Assigning "" over Nothing raises the event, so clearing the text this way still
            ' refreshes a bound label.
            If (Object.ReferenceEquals(Me.lbRtaField, value) <> True) Then
                Me.lbRtaField = value
                Me.RaisePropertyChanged("lbRta")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property tasaFija() As Boolean
        Get
            ' The getter returns False both when the flag was sent as false and when it was never
            ' set.
            Return Me.tasaFijaField
        End Get
        Set(ByVal value As Boolean)
            ' Setting tasaFija does not touch Tasa. A listener that recomputes a rate from both
            ' must handle the two events separately.
            If (Me.tasaFijaField.Equals(value) <> True) Then
                Me.tasaFijaField = value
                Me.RaisePropertyChanged("tasaFija")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Listeners are usually bound controls. A subscription holds a reference from this object to
    ''' the listener for as long as it stays attached.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The event is raised synchronously on the thread that called the setter. Bound Windows Forms
    ''' controls are updated inside the handlers, so a value assigned on another thread reaches
    ''' those controls from that thread. The name passed must match the property name exactly: a
    ''' misspelt name compiles but leaves bound controls showing the old value. With no subscribers,
    ''' RaiseEvent does nothing.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' A new argument object is built for each change. The name is the only payload, so
        ' handlers must read the property again to get the value.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
