' Defines two WCF data contracts, DPrestamo and Ventas, which the DataContractSerializer maps to
' and from XML elements in the contract namespace named on each class, so that callers can send
' and receive these records through the service. Each class keeps one private backing field per
' value and exposes it through a property marked as a data member. Each setter raises
' PropertyChanged only when the incoming value differs from the stored one. Both classes also hold
' an ExtensionDataObject, so that elements the service sends but these classes do not declare
' survive a read-modify-write round trip. Nothing is computed here: instances are plain state that
' the caller fills, binds to and passes along, and the only order needed is that values are set
' before the object is serialized.
Option Explicit On
Option Strict On

Namespace SRVLorrinix7
''' <summary>
''' Tipos de datos para trabajar con las estructuras de datos del WS
''' </summary>

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")> _
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="DPrestamo", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"), _
 Global.System.SerializableAttribute(), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class DPrestamo
    Inherits Object
    Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Holds XML elements from an incoming message that match no declared member. The
    ''' DataContractSerializer fills it on read and writes it back on send through ExtensionData.
    ''' NonSerialized keeps it out of the output of formatters driven by SerializableAttribute,
    ''' which would otherwise try to persist it too.
    ''' </summary>
    <Global.System.NonSerializedAttribute()> _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' OptionalField lets formatters driven by SerializableAttribute read a stream that lacks this
    ''' field without failing. The field then keeps its default, which is 0 for Decimal, and the
    ''' same holds for each field marked this way below.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private AbonoKField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private AnualizadoField As Decimal

    ''' <summary>
    ''' String fields start as Nothing. When a message omits this element the setter never runs, so
    ''' Banco stays Nothing, and callers must check for that before calling string methods on it.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private BancoField As String

    ''' <summary>
    ''' Double holds binary approximations. A Capital computed as 0.1 + 0.2 differs in its last bits
    ''' from a literal 0.3, so assigning one over the other counts as a change and raises the event.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CapitalField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CapitalVencimientoField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CapitalVencimientoClienteField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CodBancoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CostosField As Decimal

    ''' <summary>
    ''' CostosEP is Double while Costos is Decimal. The same split holds for FReserva/FReservaEP,
    ''' Ingresos/IngresosEP, Interes/InteresEP, VDesembolso/VDesembolsoEP and XMil/XMilEP. Under
    ''' Option Strict On, assigning the Double side to the Decimal side needs CDec, while Decimal to
    ''' Double widens implicitly but can lose digits.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CostosEPField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CuentaBField As String

    ''' <summary>
    ''' Integer fields default to 0, so a message that omits Cuota looks the same as one that sends
    ''' 0.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CuotaField As Integer

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private DiasField As Integer

    ''' <summary>
    ''' Date fields default to Date.MinValue when the message omits them, and the getter returns
    ''' that value because a Date is never Nothing.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FEmisionCField As Date

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FReservaField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FReserva2Field As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FReservaEPField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FVencimientoField As Date

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FVencimientoCField As Date

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private IngresosField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private IngresosEPField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private InteresField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private InteresEPField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private InteresKIField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private NDocOrigenField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private NoChequeField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private SeguroField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private TDocOrigenField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private TDocumentoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private TasaField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private TipoFField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private VDesembolsoField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private VDesembolsoEPField As Double

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private VNegociadoField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private ValorField As Decimal

    ''' <summary>
    ''' Vendido defaults to False, so a message without this element cannot be told apart from one
    ''' that sends False.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private VendidoField As Boolean

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private XMilField As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private XMilEPField As Double

    ''' <summary>
    ''' The DataContractSerializer reads and writes unknown elements through this property.
    ''' Replacing or clearing it drops that data from the next outgoing message. Unlike the data
    ''' members below, this setter raises no PropertyChanged.
    ''' </summary>
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal value As Global.System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' DataMember without a Name makes the property name the XML element name, so renaming AbonoK
    ''' or any member below changes the wire format and breaks matching with the service. No Order
    ''' is set, so members are written sorted by ordinal comparison of their names.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property AbonoK() As Decimal
        Get
            Return Me.AbonoKField
        End Get
        Set(ByVal value As Decimal)
            ' Decimal.Equals compares numeric value, not scale. With 1.0 stored, assigning 1.00
            ' counts as equal, so the field keeps 1.0 and no event fires. Any other value is
            ' stored first and then announced, so handlers read the new value.
            If (Me.AbonoKField.Equals(value) <> True) Then
                Me.AbonoKField = value
                Me.RaisePropertyChanged("AbonoK")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Anualizado() As Decimal
        Get
            Return Me.AnualizadoField
        End Get
        Set(ByVal value As Decimal)
            If (Me.AnualizadoField.Equals(value) <> True) Then
                Me.AnualizadoField = value
                Me.RaisePropertyChanged("Anualizado")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Banco() As String
        Get
            Return Me.BancoField
        End Get
        Set(ByVal value As String)
            ' String setters compare references, not text. Assigning a different String instance
            ' with the same characters still replaces the field and raises PropertyChanged.
            ' Assigning the same instance, or Nothing over Nothing, does nothing.
            If (Object.ReferenceEquals(Me.BancoField, value) <> True) Then
                Me.BancoField = value
                Me.RaisePropertyChanged("Banco")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Capital() As Double
        Get
            Return Me.CapitalField
        End Get
        Set(ByVal value As Double)
            ' Double.Equals treats NaN as equal to NaN, so assigning Double.NaN twice raises the
            ' event only the first time. 0.0 and -0.0 also compare equal, so switching between
            ' them raises nothing and keeps the stored sign.
            If (Me.CapitalField.Equals(value) <> True) Then
                Me.CapitalField = value
                Me.RaisePropertyChanged("Capital")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CapitalVencimiento() As Double
        Get
            Return Me.CapitalVencimientoField
        End Get
        Set(ByVal value As Double)
            ' The comparison is exact, with no tolerance. A recomputed value that differs from the
            ' stored one only by rounding noise still counts as a change and notifies listeners.
            If (Me.CapitalVencimientoField.Equals(value) <> True) Then
                Me.CapitalVencimientoField = value
                Me.RaisePropertyChanged("CapitalVencimiento")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CapitalVencimientoCliente() As Double
        Get
            Return Me.CapitalVencimientoClienteField
        End Get
        Set(ByVal value As Double)
            If (Me.CapitalVencimientoClienteField.Equals(value) <> True) Then
                Me.CapitalVencimientoClienteField = value
                Me.RaisePropertyChanged("CapitalVencimientoCliente")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CodBanco() As String
        Get
            Return Me.CodBancoField
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing over a stored string is a reference change, so the event fires and
            ' the getter returns Nothing afterwards.
            If (Object.ReferenceEquals(Me.CodBancoField, value) <> True) Then
                Me.CodBancoField = value
                Me.RaisePropertyChanged("CodBanco")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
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

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CostosEP() As Double
        Get
            Return Me.CostosEPField
        End Get
        Set(ByVal value As Double)
            If (Me.CostosEPField.Equals(value) <> True) Then
                Me.CostosEPField = value
                Me.RaisePropertyChanged("CostosEP")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CuentaB() As String
        Get
            Return Me.CuentaBField
        End Get
        Set(ByVal value As String)
            ' The string is stored as given, with no trimming or validation, so any format rules
            ' for CuentaB must be applied by the caller before assignment.
            If (Object.ReferenceEquals(Me.CuentaBField, value) <> True) Then
                Me.CuentaBField = value
                Me.RaisePropertyChanged("CuentaB")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Cuota() As Integer
        Get
            Return Me.CuotaField
        End Get
        Set(ByVal value As Integer)
            ' Integers compare by value, so setting Cuota to the number already stored, including
            ' 0 on a fresh instance, raises no event.
            If (Me.CuotaField.Equals(value) <> True) Then
                Me.CuotaField = value
                Me.RaisePropertyChanged("Cuota")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Dias() As Integer
        Get
            Return Me.DiasField
        End Get
        Set(ByVal value As Integer)
            If (Me.DiasField.Equals(value) <> True) Then
                Me.DiasField = value
                Me.RaisePropertyChanged("Dias")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FEmisionC() As Date
        Get
            Return Me.FEmisionCField
        End Get
        Set(ByVal value As Date)
            ' Date.Equals compares ticks only and ignores Kind. A local value and a UTC value with
            ' the same clock reading count as equal, so the stored Kind stays unchanged and no
            ' event fires.
            If (Me.FEmisionCField.Equals(value) <> True) Then
                Me.FEmisionCField = value
                Me.RaisePropertyChanged("FEmisionC")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FReserva() As Decimal
        Get
            Return Me.FReservaField
        End Get
        Set(ByVal value As Decimal)
            ' No setter touches any other field. FReserva and FReserva2, like every pair here,
            ' stay independent, so a caller that changes one member must set any dependent member
            ' itself.
            If (Me.FReservaField.Equals(value) <> True) Then
                Me.FReservaField = value
                Me.RaisePropertyChanged("FReserva")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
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

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FReservaEP() As Double
        Get
            Return Me.FReservaEPField
        End Get
        Set(ByVal value As Double)
            ' The event name is the same literal that appears in the property declaration.
            ' Handlers that filter on "FReservaEP" depend on the two staying identical.
            If (Me.FReservaEPField.Equals(value) <> True) Then
                Me.FReservaEPField = value
                Me.RaisePropertyChanged("FReservaEP")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FVencimiento() As Date
        Get
            Return Me.FVencimientoField
        End Get
        Set(ByVal value As Date)
            If (Me.FVencimientoField.Equals(value) <> True) Then
                Me.FVencimientoField = value
                Me.RaisePropertyChanged("FVencimiento")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FVencimientoC() As Date
        Get
            Return Me.FVencimientoCField
        End Get
        Set(ByVal value As Date)
            If (Me.FVencimientoCField.Equals(value) <> True) Then
                ' Assigning Nothing to a Date property stores Date.MinValue, since Nothing for a
                ' value type means its default. It is therefore treated as a change only if the
                ' field held another date.
                Me.FVencimientoCField = value
                Me.RaisePropertyChanged("FVencimientoC")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Ingresos() As Decimal
        Get
            Return Me.IngresosField
        End Get
        Set(ByVal value As Decimal)
            If (Me.IngresosField.Equals(value) <> True) Then
                Me.IngresosField = value
                Me.RaisePropertyChanged("Ingresos")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property IngresosEP() As Double
        Get
            Return Me.IngresosEPField
        End Get
        Set(ByVal value As Double)
            If (Me.IngresosEPField.Equals(value) <> True) Then
                Me.IngresosEPField = value
                Me.RaisePropertyChanged("IngresosEP")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Interes() As Decimal
        Get
            Return Me.InteresField
        End Get
        Set(ByVal value As Decimal)
            If (Me.InteresField.Equals(value) <> True) Then
                Me.InteresField = value
                Me.RaisePropertyChanged("Interes")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property InteresEP() As Double
        Get
            Return Me.InteresEPField
        End Get
        Set(ByVal value As Double)
            If (Me.InteresEPField.Equals(value) <> True) Then
                Me.InteresEPField = value
                Me.RaisePropertyChanged("InteresEP")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property InteresKI() As Decimal
        Get
            Return Me.InteresKIField
        End Get
        Set(ByVal value As Decimal)
            ' Each setter passes its property name as a hand-typed string. Renaming a property
            ' without also changing this string leaves listeners waiting on the old name.
            If (Me.InteresKIField.Equals(value) <> True) Then
                Me.InteresKIField = value
                Me.RaisePropertyChanged("InteresKI")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property NDocOrigen() As String
        Get
            Return Me.NDocOrigenField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.NDocOrigenField, value) <> True) Then
                Me.NDocOrigenField = value
                Me.RaisePropertyChanged("NDocOrigen")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property NoCheque() As String
        Get
            Return Me.NoChequeField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.NoChequeField, value) <> True) Then
                Me.NoChequeField = value
                Me.RaisePropertyChanged("NoCheque")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Seguro() As Double
        Get
            Return Me.SeguroField
        End Get
        Set(ByVal value As Double)
            If (Me.SeguroField.Equals(value) <> True) Then
                Me.SeguroField = value
                Me.RaisePropertyChanged("Seguro")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property TDocOrigen() As String
        Get
            Return Me.TDocOrigenField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.TDocOrigenField, value) <> True) Then
                Me.TDocOrigenField = value
                Me.RaisePropertyChanged("TDocOrigen")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property TDocumento() As String
        Get
            Return Me.TDocumentoField
        End Get
        Set(ByVal value As String)
            ' Strings received from the service are new instances, so deserializing into an object
            ' whose field already held equal text still reports a change.
            If (Object.ReferenceEquals(Me.TDocumentoField, value) <> True) Then
                Me.TDocumentoField = value
                Me.RaisePropertyChanged("TDocumento")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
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

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property TipoF() As String
        Get
            Return Me.TipoFField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.TipoFField, value) <> True) Then
                Me.TipoFField = value
                Me.RaisePropertyChanged("TipoF")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property VDesembolso() As Decimal
        Get
            Return Me.VDesembolsoField
        End Get
        Set(ByVal value As Decimal)
            ' Decimal stores base-ten digits without binary rounding, so 0.1D + 0.2D equals 0.3D
            ' exactly and assigning either over the other raises nothing.
            If (Me.VDesembolsoField.Equals(value) <> True) Then
                Me.VDesembolsoField = value
                Me.RaisePropertyChanged("VDesembolso")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property VDesembolsoEP() As Double
        Get
            Return Me.VDesembolsoEPField
        End Get
        Set(ByVal value As Double)
            If (Me.VDesembolsoEPField.Equals(value) <> True) Then
                Me.VDesembolsoEPField = value
                Me.RaisePropertyChanged("VDesembolsoEP")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property VNegociado() As Decimal
        Get
            Return Me.VNegociadoField
        End Get
        Set(ByVal value As Decimal)
            If (Me.VNegociadoField.Equals(value) <> True) Then
                Me.VNegociadoField = value
                Me.RaisePropertyChanged("VNegociado")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Valor() As Decimal
        Get
            Return Me.ValorField
        End Get
        Set(ByVal value As Decimal)
            If (Me.ValorField.Equals(value) <> True) Then
                Me.ValorField = value
                Me.RaisePropertyChanged("Valor")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Vendido() As Boolean
        Get
            Return Me.VendidoField
        End Get
        Set(ByVal value As Boolean)
            ' Only a real flip between True and False reaches the assignment and the notification.
            If (Me.VendidoField.Equals(value) <> True) Then
                Me.VendidoField = value
                Me.RaisePropertyChanged("Vendido")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property XMil() As Decimal
        Get
            Return Me.XMilField
        End Get
        Set(ByVal value As Decimal)
            If (Me.XMilField.Equals(value) <> True) Then
                Me.XMilField = value
                Me.RaisePropertyChanged("XMil")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property XMilEP() As Double
        Get
            Return Me.XMilEPField
        End Get
        Set(ByVal value As Double)
            If (Me.XMilEPField.Equals(value) <> True) Then
                Me.XMilEPField = value
                Me.RaisePropertyChanged("XMilEP")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handlers run synchronously on the thread that executes the setter. The event is not a data
    ''' member, so the DataContractSerializer never writes it.
    ''' </summary>
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected so that derived classes can notify for their own members. Every data-member setter
    ''' above calls it once, after storing the value and only when the comparison found a
    ''' difference.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' RaiseEvent does nothing when no handler is attached, so unobserved instances work
        ' normally. A handler that throws propagates out of the setter after the field has already
        ' changed, leaving the new value in place.
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

''' <summary>
''' Ventas holds eight data members, one Integer and seven strings, in the same contract namespace
''' as DPrestamo, with the same pattern: extension data, change-checked setters and its own
''' PropertyChanged event. Prestamo here is a String, not a DPrestamo object, so the two contracts
''' share no object reference.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")> _
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="Ventas", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"), _
 Global.System.SerializableAttribute(), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class Ventas
    Inherits Object
    Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' This store is separate from the one in DPrestamo. Unknown elements received inside a Ventas
    ''' element land here and go back out with this object only.
    ''' </summary>
    <Global.System.NonSerializedAttribute()> _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' Aprox is the only non-string field in Ventas and defaults to 0 when the message omits it.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private AproxField As Integer

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CuentaCTAField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CuentaMemoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private IUEmpresaField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private IdEstadoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private PrestamoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private ProdField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private TDocIUEmpresaField As String

    ''' <summary>
    ''' Same role as in DPrestamo: it carries undeclared elements through a round trip, and
    ''' assigning it raises no PropertyChanged.
    ''' </summary>
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal value As Global.System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' With no Order set, members are written in ordinal name order. IUEmpresa comes before
    ''' IdEstado because uppercase U sorts before lowercase d.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Aprox() As Integer
        Get
            Return Me.AproxField
        End Get
        Set(ByVal value As Integer)
            ' Integer comparison is by value, so reassigning the stored Aprox is a no-op and
            ' notifies nobody.
            If (Me.AproxField.Equals(value) <> True) Then
                Me.AproxField = value
                Me.RaisePropertyChanged("Aprox")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CuentaCTA() As String
        Get
            Return Me.CuentaCTAField
        End Get
        Set(ByVal value As String)
            ' Reference comparison again: equal text held in a different String instance still
            ' counts as a change here and in each string setter below.
            If (Object.ReferenceEquals(Me.CuentaCTAField, value) <> True) Then
                Me.CuentaCTAField = value
                Me.RaisePropertyChanged("CuentaCTA")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CuentaMemo() As String
        Get
            Return Me.CuentaMemoField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.CuentaMemoField, value) <> True) Then
                Me.CuentaMemoField = value
                Me.RaisePropertyChanged("CuentaMemo")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property IUEmpresa() As String
        Get
            Return Me.IUEmpresaField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.IUEmpresaField, value) <> True) Then
                Me.IUEmpresaField = value
                Me.RaisePropertyChanged("IUEmpresa")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property IdEstado() As String
        Get
            Return Me.IdEstadoField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.IdEstadoField, value) <> True) Then
                Me.IdEstadoField = value
                Me.RaisePropertyChanged("IdEstado")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Prestamo() As String
        Get
            Return Me.PrestamoField
        End Get
        Set(ByVal value As String)
            ' Prestamo carries only text. Nothing here checks it against any DPrestamo instance,
            ' so consistency between the two is up to the caller.
            If (Object.ReferenceEquals(Me.PrestamoField, value) <> True) Then
                Me.PrestamoField = value
                Me.RaisePropertyChanged("Prestamo")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Prod() As String
        Get
            Return Me.ProdField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.ProdField, value) <> True) Then
                Me.ProdField = value
                Me.RaisePropertyChanged("Prod")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property TDocIUEmpresa() As String
        Get
            Return Me.TDocIUEmpresaField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.TDocIUEmpresaField, value) <> True) Then
                Me.TDocIUEmpresaField = value
                Me.RaisePropertyChanged("TDocIUEmpresa")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This event belongs to Ventas alone. Listeners on a DPrestamo hear nothing when a Ventas
    ''' member changes, even if the two objects are used together.
    ''' </summary>
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' Raised after the field is updated, with Me as sender, so a handler can read the new
        ' value straight from the sending object.
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class

End Namespace
