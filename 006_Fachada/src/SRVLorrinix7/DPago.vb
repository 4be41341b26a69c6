' Defines a data contract whose five public properties (one Boolean, two String, two Double) are
' what the data contract serializer writes and reads, in alphabetical order since no Order is
' given. The Serializable attribute lets binary serialization copy the private backing fields
' directly. Each data-member setter compares the incoming value with the stored one and, only when
' they differ, stores it and calls RaisePropertyChanged, so listeners hear about real changes
' only. ExtensionData holds members of an incoming message that this contract does not know, so
' re-serializing the object sends them back instead of dropping them.
Imports System.ServiceModel

Namespace SRVLorrinix7
    ''' <summary>
    ''' Name and Namespace fix the XML element name and namespace used on the wire; they must match
    ''' the other end exactly or the members will not be recognised.
    ''' </summary>
    <Serializable(), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="DPago", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    Public Class DPago
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Kept out of binary serialization; it is filled and read only by the data contract
        ''' serializer through ExtensionData.
        ''' </summary>
        <NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets binary deserialization accept a stream lacking this field, which then
        ''' keeps its default (False here, Nothing or 0 for the others).
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private AplicaField As Boolean

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CreditoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private DescripcionField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ValorCField As Double

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ValorPField As Double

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
        Public Property Aplica() As Boolean
            Get
                Return Me.AplicaField
            End Get
            Set
                If (Me.AplicaField.Equals(value) <> True) Then
                    Me.AplicaField = value
                    Me.RaisePropertyChanged("Aplica")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Credito() As String
            Get
                Return Me.CreditoField
            End Get
            Set
                ' Strings are compared by reference, not by text: assigning a new String instance
                ' holding the same characters still raises PropertyChanged, while assigning the
                ' very same instance, or Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.CreditoField, value) <> True) Then
                    Me.CreditoField = value
                    Me.RaisePropertyChanged("Credito")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Descripcion() As String
            Get
                Return Me.DescripcionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescripcionField, value) <> True) Then
                    Me.DescripcionField = value
                    Me.RaisePropertyChanged("Descripcion")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ValorC() As Double
            Get
                Return Me.ValorCField
            End Get
            Set
                ' Double.Equals treats NaN as equal to NaN and 0.0 as equal to -0.0, so storing
                ' NaN twice raises the event once, and -0.0 over 0.0 raises none and keeps 0.0.
                If (Me.ValorCField.Equals(value) <> True) Then
                    Me.ValorCField = value
                    Me.RaisePropertyChanged("ValorC")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ValorP() As Double
            Get
                Return Me.ValorPField
            End Get
            Set
                If (Me.ValorPField.Equals(value) <> True) Then
                    Me.ValorPField = value
                    Me.RaisePropertyChanged("ValorP")
                End If
            End Set
        End Property
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so the setters need no null check;
        ''' the sender passed is this instance.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
