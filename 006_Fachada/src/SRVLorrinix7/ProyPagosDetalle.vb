' Defines the contract for the elements of the ProyPagos.Detalle array: one Decimal, two Double
' and three String values. Each instance is serialized as a nested element wherever a ProyPagos
' holding it is serialized. It keeps its own ExtensionData, so unknown members at this level
' survive a round trip independently of the parent. Setters raise PropertyChanged only on change,
' with value equality for numbers and reference equality for strings.
Imports System.ServiceModel

Namespace SRVLorrinix7
    ''' <summary>
    ''' Shares its contract namespace with ProyPagos, so the nested elements resolve under the same
    ''' namespace as their parent.
    ''' </summary>
    <Serializable(), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="ProyPagosDetalle", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    Public Class ProyPagosDetalle
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Not binary-serialized; only the data contract serializer fills it through ExtensionData.
        ''' </summary>
        <NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CodCtivoField As Decimal

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CtivoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private IdLorrinixField As String

        ''' <summary>
        ''' A Double is exact for whole numbers only up to 9007199254740992; beyond that
        ''' neighbouring integers collapse, for example 9007199254740993 is stored as
        ''' 9007199254740992.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private IdPrestamoField As Double

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ValorField As Double

        ''' <summary>
        ''' Holds text as an ordinary string member; the serializer escapes any markup in it rather
        ''' than embedding it as XML elements.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private XMLTrxField As String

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
                ' Decimal.Equals ignores scale, so replacing 2 with 2.00 is no change, and 2 is
                ' kept.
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
        Public Property IdPrestamo() As Double
            Get
                Return Me.IdPrestamoField
            End Get
            Set
                ' Double.Equals: NaN equals NaN, so reassigning NaN is silent; two numbers that
                ' round to the same Double also count as equal and raise nothing.
                If (Me.IdPrestamoField.Equals(value) <> True) Then
                    Me.IdPrestamoField = value
                    Me.RaisePropertyChanged("IdPrestamo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Valor() As Double
            Get
                Return Me.ValorField
            End Get
            Set
                If (Me.ValorField.Equals(value) <> True) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property XMLTrx() As String
            Get
                Return Me.XMLTrxField
            End Get
            Set
                ' Compared by reference: a long string rebuilt with identical content is a new
                ' instance and raises PropertyChanged, while the same instance does not.
                If (Object.ReferenceEquals(Me.XMLTrxField, value) <> True) Then
                    Me.XMLTrxField = value
                    Me.RaisePropertyChanged("XMLTrx")
                End If
            End Set
        End Property
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Handlers get this instance and the property name; since it is Protected, a derived class
        ''' can also raise notifications for its own properties.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
