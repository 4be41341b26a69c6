Namespace SRVLorrinix7
    
    ''' <summary>
    ''' Record of one projected-sale detail exchanged with the remote service. The contract name and
    ''' namespace in the attribute must match what the service publishes, or incoming messages will
    ''' not bind to this type. Every public property is a data member, and every setter raises
    ''' PropertyChanged only when the stored value actually changes.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ProyVentasDetalle", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class ProyVentasDetalle
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds any elements in an incoming message that this class has no member for. The data
        ''' contract serializer sends them back on the next call, so the service's extra fields
        ''' survive a round trip. The field is excluded from binary serialization, so a binary copy
        ''' of the record loses them.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Optional fields let binary deserialization accept data that lacks a member. Any field
        ''' that is absent, here or in the service message, keeps its type default: zero, Nothing,
        ''' False or DateTime.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AbonoKField As Decimal
        
        ''' <summary>
        ''' CantidadVendidos is the only 32-bit count in the record. It holds whole numbers from
        ''' -2,147,483,648 to 2,147,483,647, and nothing in this class rejects a negative or zero
        ''' count.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CantidadVendidosField As Integer
        
        ''' <summary>
        ''' Decimal stores base-10 digits exactly, so an amount such as 0.1 is held without
        ''' rounding. Once it is converted to Double for use alongside the Double amounts below, its
        ''' last digits can change.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CapitalVendidoField As Decimal
        
        ''' <summary>
        ''' A string field starts as Nothing on a new instance, and it stays Nothing when the
        ''' incoming message has no element for it. Code that reads these properties must handle
        ''' Nothing before calling string methods on the result.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodCtivoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoField As String
        
        ''' <summary>
        ''' DTF, PuntosDTF, Spread and Tasa are stored side by side, but this class never derives
        ''' one from the others. Setting DTF leaves Tasa as it was and raises no event for Tasa.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DTFField As Decimal
        
        ''' <summary>
        ''' Money amounts are mixed here: some are Decimal and some are Double. Arithmetic across
        ''' them needs an explicit conversion. Double values are binary fractions, so 0.1 + 0.2 is
        ''' not exactly 0.3; comparing totals held in Double needs a tolerance.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DesembolsoField As Double
        
        ''' <summary>
        ''' Estado is free text here. No list of allowed values is checked, so any string, Nothing
        ''' included, is accepted and sent as it is.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As String
        
        ''' <summary>
        ''' An unset payment date is DateTime.MinValue, not Nothing, because Date is a value type.
        ''' Callers must test for that value to detect "no date".
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FPPagoField As Date
        
        ''' <summary>
        ''' FReserva, FReserva2 and PFReserva are stored independently of one another. No setter
        ''' reads or updates any of the others.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FReservaField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FReserva2Field As Double
        
        ''' <summary>
        ''' IdCuentaDestino and NoPrestamo are Long and keep exact integer values across the full
        ''' 64-bit range.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdCuentaDestinoField As Long
        
        ''' <summary>
        ''' IdLorrinix is held as text, so leading zeros and non-digit characters survive unchanged.
        ''' That differs from the Long and Double identifiers in this record, which keep only a
        ''' numeric value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdLorrinixField As String
        
        ''' <summary>
        ''' Held as Double, so whole numbers stay exact only up to 2^53, which is
        ''' 9,007,199,254,740,992. Larger identifiers round to a nearby even value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdPrestamoField As Double
        
        ''' <summary>
        ''' InteresKI and NoInteresKI are separate Decimal fields, and so are AbonoK and NoAbonoK.
        ''' The class never checks that either pair adds up to any other member.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InteresKIField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDocFField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoAbonoKField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoInteresKIField As Decimal
        
        ''' <summary>
        ''' Copying NoPrestamo into IdPrestamo, or the reverse, crosses from Long to Double. The
        ''' Long 9,007,199,254,740,993 becomes the Double 9,007,199,254,740,992, and converting back
        ''' does not restore the final 3.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoPrestamoField As Long
        
        ''' <summary>
        ''' The Vendido and NoVendido amounts have no link to each other or to the Total members.
        ''' Updating one part leaves every total unchanged until a caller sets that total as well.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoVendidoInteresField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoVendidoKPropioField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoVendidoSPropioField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoVendidoXMilField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PFReservaField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PRetenidaField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProductoPrestamoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProyectoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PuntosDTFField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SpreadField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDocFField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TasaField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TasaPrestamoField As Decimal
        
        ''' <summary>
        ''' TotalINV and the other Total members are plain stored values, not computed ones. For
        ''' example, a listener on TotalKPropio gets no event when VendidoKPropio or
        ''' NoVendidoKPropio changes.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalINVField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalKPropioField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalSPropioField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalXCuotaNoVendidoField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalXCuotaVendidoField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalXMilVField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VNegociadoNVField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VNegociadoVField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VNominalCField As Double
        
        ''' <summary>
        ''' VPagado and ValorConsignarRV are Decimal, while ValorCuota and VTotalNegociado are
        ''' Double. Comparing VPagado with ValorCuota therefore needs a conversion, and on the
        ''' Double side it also needs a tolerance.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VPagadoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VTotalNegociadoField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorConsignarRVField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorCuotaField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VendidoInteresField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VendidoKPropioField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VendidoSPropioField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VendidoXMilField As Double
        
        ''' <summary>
        ''' XMLFlujos and XMLTrx carry markup as plain text. Nothing here parses or validates it,
        ''' and the same reference-equality rule applies to them as to every other string.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLFlujosField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLTrxField As String
        
        ''' <summary>
        ''' Boolean members default to False when absent from the message. A missing flag is
        ''' therefore indistinguishable from an explicit False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMilField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private tasaFijaField As Boolean
        
        ''' <summary>
        ''' Setting this raises no PropertyChanged, unlike every other property. The serializer
        ''' fills it during deserialization; callers normally leave it alone.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                ' On an instance created with New rather than deserialized, this returns Nothing,
                ' because nothing assigns the field until the serializer fills it.
                Return Me.extensionDataField
            End Get
            Set
                ' Assigning Nothing here discards the unknown elements captured from the last
                ' incoming message. The next outgoing message then will not carry them back to the
                ' service.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The data member name defaults to the property name. Renaming a property therefore
        ''' renames the element on the wire. None of the members sets IsRequired, so an absent
        ''' element leaves the default value rather than failing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AbonoK() As Decimal
            Get
                Return Me.AbonoKField
            End Get
            Set
                ' Decimal.Equals compares numeric value and ignores scale. With 1.0 stored,
                ' assigning 1.00 counts as equal, so no assignment happens: the stored value keeps
                ' the scale of 1.0 and no event is raised.
                If (Me.AbonoKField.Equals(value) <> true) Then
                    ' Keep the assignment ahead of the raise. Handlers receive only the name and
                    ' read AbonoK back, so if these two lines were swapped they would see the old
                    ' amount.
                    Me.AbonoKField = value
                    ' If a handler throws, the exception leaves this setter after the field has
                    ' already changed. Handlers that subscribed later are not called for this
                    ' change, and the value is not rolled back.
                    Me.RaisePropertyChanged("AbonoK")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' No Order is given, so the serializer writes members in ordinal name order. DTF goes
        ''' before Desembolso because upper-case T sorts before lower-case e, and adding or renaming
        ''' a member can shift where the others appear.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CantidadVendidos() As Integer
            Get
                Return Me.CantidadVendidosField
            End Get
            Set
                ' Integer.Equals compares exact values. With 5 stored, assigning 5 does nothing,
                ' while assigning 6 stores it and raises a single CantidadVendidos event.
                If (Me.CantidadVendidosField.Equals(value) <> true) Then
                    Me.CantidadVendidosField = value
                    Me.RaisePropertyChanged("CantidadVendidos")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue is left at its default, so zero amounts, False flags and Nothing
        ''' strings are still written into the message. The receiver sees an explicit zero and
        ''' cannot tell it apart from a value that was never set.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CapitalVendido() As Decimal
            Get
                Return Me.CapitalVendidoField
            End Get
            Set
                ' The guard keeps repeated assignments of an unchanged amount quiet. A caller that
                ' reassigns every property from a fresh copy raises events only for the members
                ' whose values differ.
                If (Me.CapitalVendidoField.Equals(value) <> true) Then
                    Me.CapitalVendidoField = value
                    Me.RaisePropertyChanged("CapitalVendido")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodCtivo() As String
            Get
                Return Me.CodCtivoField
            End Get
            Set
                ' String setters compare references, not contents. Assigning an equal string held
                ' in a different instance still overwrites the field and raises PropertyChanged.
                ' Only the same instance, or Nothing over Nothing, is skipped. Listeners may
                ' therefore see an event with no visible change.
                If (Object.ReferenceEquals(Me.CodCtivoField, value) <> true) Then
                    ' A handler that assigns CodCtivo again runs this setter nested inside the
                    ' current RaiseEvent, before the outer call returns. If each assignment passes
                    ' a new instance, the nesting never stops.
                    Me.CodCtivoField = value
                    Me.RaisePropertyChanged("CodCtivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ctivo() As String
            Get
                Return Me.CtivoField
            End Get
            Set
                ' Nothing over Nothing is skipped, so clearing a Ctivo that is already Nothing
                ' raises no event. Replacing Nothing with any string, or any string with Nothing,
                ' does raise one.
                If (Object.ReferenceEquals(Me.CtivoField, value) <> true) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DTF() As Decimal
            Get
                ' The class carries DebuggerStepThrough, so stepping into this accessor in the
                ' debugger passes straight over it. A PropertyChanged handler is a place where
                ' each stored change can be observed.
                Return Me.DTFField
            End Get
            Set
                If (Me.DTFField.Equals(value) <> true) Then
                    Me.DTFField = value
                    Me.RaisePropertyChanged("DTF")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Desembolso() As Double
            Get
                Return Me.DesembolsoField
            End Get
            Set
                ' Double.Equals treats NaN as equal to NaN, so assigning NaN twice raises one
                ' event. It also treats 0.0 and -0.0 as equal, so flipping the sign of zero
                ' neither stores the new value nor raises an event.
                If (Me.DesembolsoField.Equals(value) <> true) Then
                    Me.DesembolsoField = value
                    Me.RaisePropertyChanged("Desembolso")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As String
            Get
                Return Me.EstadoField
            End Get
            Set
                ' Because the comparison is by reference, a string built at run time, for example
                ' by concatenation, raises an event even when its text matches the stored one.
                ' Reassigning the same literal usually does not, since equal literals in one
                ' program share a single interned instance.
                If (Object.ReferenceEquals(Me.EstadoField, value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FPPago() As Date
            Get
                Return Me.FPPagoField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Assigning the same instant
                ' with a different Kind leaves the old Kind stored and raises no event.
                If (Me.FPPagoField.Equals(value) <> true) Then
                    ' The stored Kind is whatever the last assignment that changed the ticks
                    ' carried. Whether FPPago reads as local, UTC or unspecified time therefore
                    ' depends on which caller last changed the instant.
                    Me.FPPagoField = value
                    Me.RaisePropertyChanged("FPPago")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FReserva() As Double
            Get
                Return Me.FReservaField
            End Get
            Set
                If (Me.FReservaField.Equals(value) <> true) Then
                    ' A Double computed by a different sequence of operations can differ in its
                    ' last bit. If 0.3 is stored and the caller assigns 0.1 + 0.2, which is
                    ' 0.30000000000000004, the new bits are stored and an event is raised, even
                    ' though both round to 0.3 at a few decimals.
                    Me.FReservaField = value
                    Me.RaisePropertyChanged("FReserva")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FReserva2() As Double
            Get
                Return Me.FReserva2Field
            End Get
            Set
                If (Me.FReserva2Field.Equals(value) <> true) Then
                    Me.FReserva2Field = value
                    Me.RaisePropertyChanged("FReserva2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdCuentaDestino() As Long
            Get
                Return Me.IdCuentaDestinoField
            End Get
            Set
                ' Long.Equals is exact across the full 64-bit range. Identifiers above 2^53 that
                ' would merge in a Double stay distinct here, so each real change raises an event.
                If (Me.IdCuentaDestinoField.Equals(value) <> true) Then
                    Me.IdCuentaDestinoField = value
                    Me.RaisePropertyChanged("IdCuentaDestino")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdLorrinix() As String
            Get
                Return Me.IdLorrinixField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdLorrinixField, value) <> true) Then
                    Me.IdLorrinixField = value
                    Me.RaisePropertyChanged("IdLorrinix")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdPrestamo() As Double
            Get
                Return Me.IdPrestamoField
            End Get
            Set
                ' With 9,007,199,254,740,992 stored, assigning CDbl of the Long
                ' 9,007,199,254,740,993 yields that same Double. The setter therefore sees no
                ' change and raises no event, even though the source identifier differed.
                If (Me.IdPrestamoField.Equals(value) <> true) Then
                    Me.IdPrestamoField = value
                    Me.RaisePropertyChanged("IdPrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property InteresKI() As Decimal
            Get
                Return Me.InteresKIField
            End Get
            Set
                If (Me.InteresKIField.Equals(value) <> true) Then
                    Me.InteresKIField = value
                    Me.RaisePropertyChanged("InteresKI")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDocF() As String
            Get
                Return Me.NDocFField
            End Get
            Set
                ' NDocF and TDocF are set independently. Neither setter reads or changes the
                ' other, so one can be filled while the other stays Nothing.
                If (Object.ReferenceEquals(Me.NDocFField, value) <> true) Then
                    Me.NDocFField = value
                    Me.RaisePropertyChanged("NDocF")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoAbonoK() As Decimal
            Get
                Return Me.NoAbonoKField
            End Get
            Set
                If (Me.NoAbonoKField.Equals(value) <> true) Then
                    Me.NoAbonoKField = value
                    Me.RaisePropertyChanged("NoAbonoK")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoInteresKI() As Decimal
            Get
                Return Me.NoInteresKIField
            End Get
            Set
                If (Me.NoInteresKIField.Equals(value) <> true) Then
                    Me.NoInteresKIField = value
                    Me.RaisePropertyChanged("NoInteresKI")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoPrestamo() As Long
            Get
                Return Me.NoPrestamoField
            End Get
            Set
                ' Zero is both the default and an ordinary value, so the setter cannot tell "not
                ' yet set" from an explicit 0. Assigning 0 to a fresh instance raises nothing, and
                ' a listener waiting for that assignment never hears it.
                If (Me.NoPrestamoField.Equals(value) <> true) Then
                    Me.NoPrestamoField = value
                    Me.RaisePropertyChanged("NoPrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoVendidoInteres() As Double
            Get
                Return Me.NoVendidoInteresField
            End Get
            Set
                If (Me.NoVendidoInteresField.Equals(value) <> true) Then
                    Me.NoVendidoInteresField = value
                    Me.RaisePropertyChanged("NoVendidoInteres")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoVendidoKPropio() As Double
            Get
                Return Me.NoVendidoKPropioField
            End Get
            Set
                If (Me.NoVendidoKPropioField.Equals(value) <> true) Then
                    Me.NoVendidoKPropioField = value
                    Me.RaisePropertyChanged("NoVendidoKPropio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoVendidoSPropio() As Double
            Get
                Return Me.NoVendidoSPropioField
            End Get
            Set
                If (Me.NoVendidoSPropioField.Equals(value) <> true) Then
                    Me.NoVendidoSPropioField = value
                    Me.RaisePropertyChanged("NoVendidoSPropio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoVendidoXMil() As Double
            Get
                Return Me.NoVendidoXMilField
            End Get
            Set
                If (Me.NoVendidoXMilField.Equals(value) <> true) Then
                    Me.NoVendidoXMilField = value
                    Me.RaisePropertyChanged("NoVendidoXMil")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Nombre() As String
            Get
                Return Me.NombreField
            End Get
            Set
                ' Assigning Nothing to a Nombre that holds text raises an event. Reading it back
                ' then returns Nothing, so a display bound to it must cope with Nothing rather
                ' than an empty string.
                If (Object.ReferenceEquals(Me.NombreField, value) <> true) Then
                    Me.NombreField = value
                    Me.RaisePropertyChanged("Nombre")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PFReserva() As Double
            Get
                Return Me.PFReservaField
            End Get
            Set
                If (Me.PFReservaField.Equals(value) <> true) Then
                    Me.PFReservaField = value
                    Me.RaisePropertyChanged("PFReserva")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PRetenida() As Decimal
            Get
                Return Me.PRetenidaField
            End Get
            Set
                If (Me.PRetenidaField.Equals(value) <> true) Then
                    Me.PRetenidaField = value
                    Me.RaisePropertyChanged("PRetenida")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ProductoPrestamo() As String
            Get
                Return Me.ProductoPrestamoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProductoPrestamoField, value) <> true) Then
                    Me.ProductoPrestamoField = value
                    Me.RaisePropertyChanged("ProductoPrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Proyecto() As String
            Get
                Return Me.ProyectoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProyectoField, value) <> true) Then
                    Me.ProyectoField = value
                    Me.RaisePropertyChanged("Proyecto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PuntosDTF() As Decimal
            Get
                Return Me.PuntosDTFField
            End Get
            Set
                ' Setting PuntosDTF or Spread raises an event only under its own name. A view that
                ' shows a value derived from them must listen for each name separately.
                If (Me.PuntosDTFField.Equals(value) <> true) Then
                    Me.PuntosDTFField = value
                    Me.RaisePropertyChanged("PuntosDTF")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Spread() As Decimal
            Get
                Return Me.SpreadField
            End Get
            Set
                If (Me.SpreadField.Equals(value) <> true) Then
                    Me.SpreadField = value
                    Me.RaisePropertyChanged("Spread")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDocF() As String
            Get
                Return Me.TDocFField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TDocFField, value) <> true) Then
                    Me.TDocFField = value
                    Me.RaisePropertyChanged("TDocF")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tasa() As Decimal
            Get
                Return Me.TasaField
            End Get
            Set
                ' Tasa and TasaPrestamo are separate Decimal fields. Changing one never changes
                ' the other and never raises the other's event.
                If (Me.TasaField.Equals(value) <> true) Then
                    Me.TasaField = value
                    Me.RaisePropertyChanged("Tasa")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TasaPrestamo() As Decimal
            Get
                Return Me.TasaPrestamoField
            End Get
            Set
                If (Me.TasaPrestamoField.Equals(value) <> true) Then
                    Me.TasaPrestamoField = value
                    Me.RaisePropertyChanged("TasaPrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalINV() As Double
            Get
                Return Me.TotalINVField
            End Get
            Set
                If (Me.TotalINVField.Equals(value) <> true) Then
                    Me.TotalINVField = value
                    Me.RaisePropertyChanged("TotalINV")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalKPropio() As Double
            Get
                Return Me.TotalKPropioField
            End Get
            Set
                If (Me.TotalKPropioField.Equals(value) <> true) Then
                    Me.TotalKPropioField = value
                    Me.RaisePropertyChanged("TotalKPropio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalSPropio() As Double
            Get
                Return Me.TotalSPropioField
            End Get
            Set
                If (Me.TotalSPropioField.Equals(value) <> true) Then
                    Me.TotalSPropioField = value
                    Me.RaisePropertyChanged("TotalSPropio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalXCuotaNoVendido() As Double
            Get
                Return Me.TotalXCuotaNoVendidoField
            End Get
            Set
                If (Me.TotalXCuotaNoVendidoField.Equals(value) <> true) Then
                    Me.TotalXCuotaNoVendidoField = value
                    Me.RaisePropertyChanged("TotalXCuotaNoVendido")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalXCuotaVendido() As Double
            Get
                Return Me.TotalXCuotaVendidoField
            End Get
            Set
                If (Me.TotalXCuotaVendidoField.Equals(value) <> true) Then
                    Me.TotalXCuotaVendidoField = value
                    Me.RaisePropertyChanged("TotalXCuotaVendido")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalXMilV() As Double
            Get
                Return Me.TotalXMilVField
            End Get
            Set
                ' TotalXMilV, VendidoXMil and NoVendidoXMil are stored whatever the XMil flag
                ' holds. Setting XMil to False does not clear them or raise events for them.
                If (Me.TotalXMilVField.Equals(value) <> true) Then
                    Me.TotalXMilVField = value
                    Me.RaisePropertyChanged("TotalXMilV")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VNegociadoNV() As Double
            Get
                Return Me.VNegociadoNVField
            End Get
            Set
                If (Me.VNegociadoNVField.Equals(value) <> true) Then
                    Me.VNegociadoNVField = value
                    Me.RaisePropertyChanged("VNegociadoNV")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VNegociadoV() As Double
            Get
                Return Me.VNegociadoVField
            End Get
            Set
                If (Me.VNegociadoVField.Equals(value) <> true) Then
                    Me.VNegociadoVField = value
                    Me.RaisePropertyChanged("VNegociadoV")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VNominalC() As Double
            Get
                Return Me.VNominalCField
            End Get
            Set
                If (Me.VNominalCField.Equals(value) <> true) Then
                    Me.VNominalCField = value
                    Me.RaisePropertyChanged("VNominalC")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VPagado() As Decimal
            Get
                Return Me.VPagadoField
            End Get
            Set
                ' A negative amount passes this check like any other value. No setter in this
                ' class enforces a sign or a range, so any limits have to be checked by the
                ' caller.
                If (Me.VPagadoField.Equals(value) <> true) Then
                    Me.VPagadoField = value
                    Me.RaisePropertyChanged("VPagado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VTotalNegociado() As Double
            Get
                Return Me.VTotalNegociadoField
            End Get
            Set
                ' VTotalNegociado is not computed from VNegociadoV and VNegociadoNV in this class.
                ' Callers that want the three to agree must set all of them.
                If (Me.VTotalNegociadoField.Equals(value) <> true) Then
                    Me.VTotalNegociadoField = value
                    Me.RaisePropertyChanged("VTotalNegociado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ValorConsignarRV() As Decimal
            Get
                Return Me.ValorConsignarRVField
            End Get
            Set
                If (Me.ValorConsignarRVField.Equals(value) <> true) Then
                    Me.ValorConsignarRVField = value
                    Me.RaisePropertyChanged("ValorConsignarRV")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ValorCuota() As Double
            Get
                Return Me.ValorCuotaField
            End Get
            Set
                ' Infinity is accepted and compared like any other Double. Assigning
                ' PositiveInfinity twice raises one event, and the next finite assignment raises
                ' another.
                If (Me.ValorCuotaField.Equals(value) <> true) Then
                    Me.ValorCuotaField = value
                    Me.RaisePropertyChanged("ValorCuota")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VendidoInteres() As Double
            Get
                Return Me.VendidoInteresField
            End Get
            Set
                If (Me.VendidoInteresField.Equals(value) <> true) Then
                    Me.VendidoInteresField = value
                    Me.RaisePropertyChanged("VendidoInteres")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VendidoKPropio() As Double
            Get
                Return Me.VendidoKPropioField
            End Get
            Set
                ' Copying a whole record runs many setters in sequence. Each changed field raises
                ' its own event, so listeners get one notification per changed property, not one
                ' per record.
                If (Me.VendidoKPropioField.Equals(value) <> true) Then
                    Me.VendidoKPropioField = value
                    Me.RaisePropertyChanged("VendidoKPropio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VendidoSPropio() As Double
            Get
                Return Me.VendidoSPropioField
            End Get
            Set
                ' No lock guards the compare, store and raise in this setter. Callers that write
                ' the same instance from more than one thread must serialize those writes
                ' themselves, or an event may report a value another thread has already replaced.
                If (Me.VendidoSPropioField.Equals(value) <> true) Then
                    Me.VendidoSPropioField = value
                    Me.RaisePropertyChanged("VendidoSPropio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VendidoXMil() As Double
            Get
                Return Me.VendidoXMilField
            End Get
            Set
                If (Me.VendidoXMilField.Equals(value) <> true) Then
                    Me.VendidoXMilField = value
                    Me.RaisePropertyChanged("VendidoXMil")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLFlujos() As String
            Get
                Return Me.XMLFlujosField
            End Get
            Set
                ' A reference comparison costs the same for a short string and for a long markup
                ' payload, because no characters are compared. The cost is an event for every new
                ' instance, even when the text is identical.
                If (Object.ReferenceEquals(Me.XMLFlujosField, value) <> true) Then
                    Me.XMLFlujosField = value
                    Me.RaisePropertyChanged("XMLFlujos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLTrx() As String
            Get
                Return Me.XMLTrxField
            End Get
            Set
                ' The markup is stored exactly as given. The serializer escapes it as ordinary
                ' text on the way out and unescapes it on arrival, so the receiver gets the same
                ' characters back rather than nested elements.
                If (Object.ReferenceEquals(Me.XMLTrxField, value) <> true) Then
                    Me.XMLTrxField = value
                    Me.RaisePropertyChanged("XMLTrx")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMil() As Boolean
            Get
                Return Me.XMilField
            End Get
            Set
                ' Only a switch between True and False raises an event. On a fresh instance,
                ' assigning True raises one XMil event, while assigning False raises none because
                ' False is already stored.
                If (Me.XMilField.Equals(value) <> true) Then
                    Me.XMilField = value
                    Me.RaisePropertyChanged("XMil")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The lower-case name is part of the wire contract and must stay exactly as written. The
        ''' data contract serializer orders unordered members by ordinal name comparison, so this
        ''' member is written after XMil.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property tasaFija() As Boolean
            Get
                Return Me.tasaFijaField
            End Get
            Set
                ' Assigning the value already held, including False on a fresh instance, returns
                ' at once without storing anything or calling RaisePropertyChanged.
                If (Me.tasaFijaField.Equals(value) <> true) Then
                    Me.tasaFijaField = value
                    ' The string passed here must match the property name character for character,
                    ' including case. Otherwise bindings listening for tasaFija will not update.
                    Me.RaisePropertyChanged("tasaFija")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers run synchronously on the thread that calls the setter. The field already holds
        ''' the new value when they run.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when there are no subscribers, so no null check is needed.
        ''' During deserialization the setters fire on a fresh object, before anyone can have
        ''' subscribed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' A new event-args object is built on every change. Only the name is passed, so
            ' handlers must read the property to get the new value.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
