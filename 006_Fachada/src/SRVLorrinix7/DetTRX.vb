' Defines a data contract for one detail record made of three Decimal amounts, a Long and five
' strings. These are exposed as data members that the data contract serializer exchanges in
' alphabetical order, while the private fields serve binary serialization through the Serializable
' attribute. Each data-member setter stores a value and raises PropertyChanged only when it
' differs from the current one, using value equality for numbers and reference equality for
' strings. Unknown members arriving in a message are parked in ExtensionData so they survive a
' round trip.
Imports System.ServiceModel

Namespace SRVLorrinix7
    ''' <summary>
    ''' The contract name and namespace identify this type on the wire and must agree with the
    ''' service's definition for deserialization to bind the members.
    ''' </summary>
    <Serializable(), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="DetTRX", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    Public Class DetTRX
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Excluded from binary serialization; only the data contract serializer uses it, via the
        ''' ExtensionData property.
        ''' </summary>
        <NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' Decimal keeps exact base-ten amounts; OptionalField lets a binary stream without this
        ''' field deserialize, leaving 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CreditoField As Decimal

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private DebitoField As Decimal

        ''' <summary>
        ''' Long holds whole numbers from -9223372036854775808 to 9223372036854775807; a stream
        ''' lacking it deserializes as 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private IdCuentaField As Long

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private IdDetalleField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private IdDiarioField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private MemoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private NombreField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private TerceroField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ValorField As Decimal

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
        Public Property Credito() As Decimal
            Get
                Return Me.CreditoField
            End Get
            Set
                ' Decimal.Equals compares numeric value and ignores scale: with 1.0 stored,
                ' assigning 1.00 counts as equal, so no event fires and the field still holds 1.0,
                ' which formats as "1.0" rather than "1.00".
                If (Me.CreditoField.Equals(value) <> True) Then
                    Me.CreditoField = value
                    Me.RaisePropertyChanged("Credito")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Debito() As Decimal
            Get
                Return Me.DebitoField
            End Get
            Set
                If (Me.DebitoField.Equals(value) <> True) Then
                    Me.DebitoField = value
                    Me.RaisePropertyChanged("Debito")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property IdCuenta() As Long
            Get
                Return Me.IdCuentaField
            End Get
            Set
                ' Any different Long value raises the event; assigning the current value,
                ' including the default 0 on a new instance, does not.
                If (Me.IdCuentaField.Equals(value) <> True) Then
                    Me.IdCuentaField = value
                    Me.RaisePropertyChanged("IdCuenta")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property IdDetalle() As String
            Get
                Return Me.IdDetalleField
            End Get
            Set
                ' Reference comparison: an equal string in a different instance, such as one built
                ' at run time, still counts as a change and raises PropertyChanged.
                If (Object.ReferenceEquals(Me.IdDetalleField, value) <> True) Then
                    Me.IdDetalleField = value
                    Me.RaisePropertyChanged("IdDetalle")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property IdDiario() As String
            Get
                Return Me.IdDiarioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdDiarioField, value) <> True) Then
                    Me.IdDiarioField = value
                    Me.RaisePropertyChanged("IdDiario")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Memo() As String
            Get
                Return Me.MemoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MemoField, value) <> True) Then
                    Me.MemoField = value
                    Me.RaisePropertyChanged("Memo")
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
        Public Property Tercero() As String
            Get
                Return Me.TerceroField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TerceroField, value) <> True) Then
                    Me.TerceroField = value
                    Me.RaisePropertyChanged("Tercero")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Valor() As Decimal
            Get
                Return Me.ValorField
            End Get
            Set
                ' Same value rule as Credito and Debito: 5 and 5.00 are equal here, so the scale
                ' of the value stored first is kept.
                If (Me.ValorField.Equals(value) <> True) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Every change notification funnels through here; handlers receive this instance as sender
        ''' and the property's name as text, so renaming a property also means updating its string
        ''' in the setter.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
