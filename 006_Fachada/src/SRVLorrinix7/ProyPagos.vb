' Defines the largest data contract of the group: a header of Decimal, Double, Date and String
' values plus two arrays, one of DPago and one of ProyPagosDetalle. Serializing an instance
' therefore also serializes each element of both arrays as nested contracts. The public properties
' are what the data contract serializer exchanges, and the private fields are what binary
' serialization copies under the Serializable attribute. Setters raise PropertyChanged only when a
' value changes, comparing numbers and dates by value but strings and arrays by reference.
' ExtensionData preserves unknown incoming members for a round trip.
Imports System.ServiceModel

Namespace SRVLorrinix7
    ''' <summary>
    ''' The contract name and namespace must match the remote definition; the nested DPago and
    ''' ProyPagosDetalle contracts use the same namespace, so they bind as a set.
    ''' </summary>
    <Serializable(), _
    System.Diagnostics.DebuggerStepThrough(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
    System.Runtime.Serialization.DataContractAttribute(Name:="ProyPagos", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    Public Class ProyPagos
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Not part of binary serialization; populated and read only through ExtensionData by the
        ''' data contract serializer.
        ''' </summary>
        <NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' OptionalField on each backing field lets binary deserialization of a stream missing some
        ''' of them succeed, each absent field keeping its default: 0, Nothing, or Date.MinValue for
        ''' the two dates.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CodCtivoField As Decimal

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CtivoField As String

        ''' <summary>
        ''' Array fields default to Nothing, not an empty array, so when a message or stream omits
        ''' the member, callers must handle Nothing before iterating.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private DPagoField() As Global.Fachada.SRVLorrinix7.DPago

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private DetalleField() As Global.Fachada.SRVLorrinix7.ProyPagosDetalle

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private EstadoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private EstadoAField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private EstadoPField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private EstadoPAField As String

        ''' <summary>
        ''' Date is a value type, so when absent it holds Date.MinValue and is never Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private FCreacionField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private FProcesoField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private IdLorrinixField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private NDocPagaduriaField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private NoOperacionesField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private NombreField As String

        ''' <summary>
        ''' RCaja and CodCtivo are Decimal while ValorPagaduria and ValorPago are Double, so
        ''' combining them in arithmetic converts between an exact base-ten and a binary floating
        ''' representation.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private RCajaField As Decimal

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private TDocPagaduriaField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ValorPagaduriaField As Double

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ValorPagoField As Double

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property CodCtivo() As Decimal
            Get
                Return Me.CodCtivoField
            End Get
            Set
                ' Decimal.Equals ignores scale: replacing 3 with 3.0 is treated as no change, so
                ' the event stays silent and the stored value keeps scale 0.
                If (Me.CodCtivoField.Equals(value) <> True) Then
                    Me.CodCtivoField = value
                    Me.RaisePropertyChanged("CodCtivo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Ctivo() As String
            Get
                Return Me.CtivoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CtivoField, value) <> True) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Inside this class the property name DPago hides the type of the same name, which is why
        ''' the element type is written with the full Global path.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property DPago() As Global.Fachada.SRVLorrinix7.DPago()
            Get
                Return Me.DPagoField
            End Get
            Set
                ' Arrays are compared by reference: assigning a different array raises
                ' PropertyChanged even with identical contents, while changing elements of the
                ' current array raises nothing. The array is stored as given, so the caller and
                ' this object share it.
                If (Object.ReferenceEquals(Me.DPagoField, value) <> True) Then
                    Me.DPagoField = value
                    Me.RaisePropertyChanged("DPago")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Detalle() As Global.Fachada.SRVLorrinix7.ProyPagosDetalle()
            Get
                Return Me.DetalleField
            End Get
            Set
                ' Same reference rule as DPago: only replacing the whole array notifies listeners
                ' of this object; editing an element in place goes unreported here, though the
                ' element raises its own PropertyChanged.
                If (Object.ReferenceEquals(Me.DetalleField, value) <> True) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Estado() As String
            Get
                Return Me.EstadoField
            End Get
            Set
                ' Reference comparison: an equal string held in another instance counts as a
                ' change and raises the event.
                If (Object.ReferenceEquals(Me.EstadoField, value) <> True) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property EstadoA() As String
            Get
                Return Me.EstadoAField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EstadoAField, value) <> True) Then
                    Me.EstadoAField = value
                    Me.RaisePropertyChanged("EstadoA")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property EstadoP() As String
            Get
                Return Me.EstadoPField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EstadoPField, value) <> True) Then
                    Me.EstadoPField = value
                    Me.RaisePropertyChanged("EstadoP")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property EstadoPA() As String
            Get
                Return Me.EstadoPAField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EstadoPAField, value) <> True) Then
                    Me.EstadoPAField = value
                    Me.RaisePropertyChanged("EstadoPA")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property FCreacion() As Date
            Get
                Return Me.FCreacionField
            End Get
            Set
                ' DateTime.Equals compares ticks only and ignores Kind: assigning a Utc value with
                ' the same ticks as a stored Local one counts as unchanged, so no event fires and
                ' the Local Kind is kept.
                If (Me.FCreacionField.Equals(value) <> True) Then
                    Me.FCreacionField = value
                    Me.RaisePropertyChanged("FCreacion")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property FProceso() As Date
            Get
                Return Me.FProcesoField
            End Get
            Set
                ' Same tick-only rule as FCreacion; two values differing by a single tick do count
                ' as a change.
                If (Me.FProcesoField.Equals(value) <> True) Then
                    Me.FProcesoField = value
                    Me.RaisePropertyChanged("FProceso")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property IdLorrinix() As String
            Get
                Return Me.IdLorrinixField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdLorrinixField, value) <> True) Then
                    Me.IdLorrinixField = value
                    Me.RaisePropertyChanged("IdLorrinix")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property NDocPagaduria() As String
            Get
                Return Me.NDocPagaduriaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NDocPagaduriaField, value) <> True) Then
                    Me.NDocPagaduriaField = value
                    Me.RaisePropertyChanged("NDocPagaduria")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property NoOperaciones() As String
            Get
                Return Me.NoOperacionesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NoOperacionesField, value) <> True) Then
                    Me.NoOperacionesField = value
                    Me.RaisePropertyChanged("NoOperaciones")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Nombre() As String
            Get
                Return Me.NombreField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreField, value) <> True) Then
                    Me.NombreField = value
                    Me.RaisePropertyChanged("Nombre")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property RCaja() As Decimal
            Get
                Return Me.RCajaField
            End Get
            Set
                If (Me.RCajaField.Equals(value) <> True) Then
                    Me.RCajaField = value
                    Me.RaisePropertyChanged("RCaja")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property TDocPagaduria() As String
            Get
                Return Me.TDocPagaduriaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TDocPagaduriaField, value) <> True) Then
                    Me.TDocPagaduriaField = value
                    Me.RaisePropertyChanged("TDocPagaduria")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ValorPagaduria() As Double
            Get
                Return Me.ValorPagaduriaField
            End Get
            Set
                ' Double.Equals counts NaN as equal to NaN and 0.0 as equal to -0.0, so
                ' reassigning NaN stays silent and -0.0 over 0.0 leaves 0.0 stored without an
                ' event.
                If (Me.ValorPagaduriaField.Equals(value) <> True) Then
                    Me.ValorPagaduriaField = value
                    Me.RaisePropertyChanged("ValorPagaduria")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ValorPago() As Double
            Get
                Return Me.ValorPagoField
            End Get
            Set
                ' Same Double rule as ValorPagaduria; values that differ only in the last binary
                ' digit, such as 0.1 + 0.2 against 0.3, still count as a change.
                If (Me.ValorPagoField.Equals(value) <> True) Then
                    Me.ValorPagoField = value
                    Me.RaisePropertyChanged("ValorPago")
                End If
            End Set
        End Property
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Single point through which each setter notifies; with no handlers attached RaiseEvent
        ''' does nothing, so an unbound instance costs only the comparisons.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
