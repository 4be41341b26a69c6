' Defines two data contract classes, PProyecto and Cuenta, that carry text, date and decimal
' values between service endpoints through the DataContractSerializer under fixed contract names
' and a shared XML namespace. Every data member setter stores a new value only when it differs
' from the current one and then raises PropertyChanged with that member's name, so observers get
' one notification per accepted change. Both classes keep XML elements they do not declare in
' ExtensionData, so a received object can be sent on again without losing those members. The two
' classes share no state; each instance holds only its own fields, and no call order is needed
' beyond setting members before serializing.
Namespace SRVLorrinix7

''' <summary>
''' The DataContract Name and Namespace fix the XML element name and namespace used on the wire, and
''' both sides must agree on them, so renaming the class does not change the contract but editing
''' these values does. Serializable also lets formatter-based serializers handle the object, and
''' they work on the private fields, which is why those fields carry NonSerialized or OptionalField.
''' </summary>
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="PProyecto", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")>  _
Public Class PProyecto
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Formatter-based serialization skips this field, while the DataContractSerializer fills and
    ''' reads it through the IExtensibleDataObject implementation instead.
    ''' </summary>
    <System.NonSerializedAttribute()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' OptionalField lets formatter deserialization accept a stream that lacks this field, leaving
    ''' it Nothing instead of failing; every other data field here carries the same marker for the
    ''' same reason.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoAField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoGeneralField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoPField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EstadoPAField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private IdSolicitudField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ObservacionField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private TRXField As String
    
    ''' <summary>
    ''' The serializer sets this during deserialization and reads it back when serializing. The
    ''' setter raises no notification, unlike the data members.
    ''' </summary>
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Estado() As String
        Get
            Return Me.EstadoField
        End Get
        Set
            ' ReferenceEquals compares string instances, not their text. Assigning the same
            ' instance, or Nothing over Nothing, raises nothing, while an equal string held in a
            ' different instance is stored and raises the event. For example, two separately built
            ' strings that both read "A" count as a change. The other string setters in both
            ' classes use the same test.
            If (Object.ReferenceEquals(Me.EstadoField, value) <> true) Then
                Me.EstadoField = value
                ' The name passed here must match the property name exactly, because listeners
                ' pick the changed member by this string.
                Me.RaisePropertyChanged("Estado")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EstadoA() As String
        Get
            Return Me.EstadoAField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EstadoAField, value) <> true) Then
                Me.EstadoAField = value
                Me.RaisePropertyChanged("EstadoA")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EstadoGeneral() As String
        Get
            Return Me.EstadoGeneralField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EstadoGeneralField, value) <> true) Then
                Me.EstadoGeneralField = value
                Me.RaisePropertyChanged("EstadoGeneral")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EstadoP() As String
        Get
            Return Me.EstadoPField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EstadoPField, value) <> true) Then
                Me.EstadoPField = value
                Me.RaisePropertyChanged("EstadoP")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EstadoPA() As String
        Get
            Return Me.EstadoPAField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EstadoPAField, value) <> true) Then
                Me.EstadoPAField = value
                Me.RaisePropertyChanged("EstadoPA")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property IdSolicitud() As String
        Get
            Return Me.IdSolicitudField
        End Get
        Set
            If (Object.ReferenceEquals(Me.IdSolicitudField, value) <> true) Then
                Me.IdSolicitudField = value
                Me.RaisePropertyChanged("IdSolicitud")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Observacion() As String
        Get
            Return Me.ObservacionField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ObservacionField, value) <> true) Then
                Me.ObservacionField = value
                Me.RaisePropertyChanged("Observacion")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property TRX() As String
        Get
            Return Me.TRXField
        End Get
        Set
            If (Object.ReferenceEquals(Me.TRXField, value) <> true) Then
                Me.TRXField = value
                Me.RaisePropertyChanged("TRX")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Visual Basic backs this event with the hidden PropertyChangedEvent field, which
    ''' RaisePropertyChanged reads directly.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' Delegates are immutable, so this local copy stays callable even if a handler is removed
        ' on another thread between the check and the call.
        Dim handler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
        If (Not (handler) Is Nothing) Then
            ' Handlers run synchronously on the thread that called the setter, before the setter
            ' returns.
            handler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class

''' <summary>
''' The second contract shares the namespace and the same change notification pattern, and adds Date
''' and Decimal members, which are value types and are compared by value instead of by reference.
''' </summary>
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="Cuenta", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")>  _
Public Class Cuenta
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <System.NonSerializedAttribute()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private CategoriaField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ConversionField As String
    
    ''' <summary>
    ''' Being a Date value type, this field can never be Nothing. When the element is absent it
    ''' holds the default Date.MinValue, which callers cannot tell apart from an explicitly sent
    ''' minimum date.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FechaInicialField As Date
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private IdCuentaField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private IdUsuarioField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private MonedaField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private NombreField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private NumeroField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private Ref1Field As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private Ref2Field As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private Ref3Field As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private Ref4Field As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private Ref5Field As String
    
    ''' <summary>
    ''' An absent value deserializes as zero, so zero cannot be told apart from a missing value. The
    ''' same holds for TasaField.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private SaldoinicialField As Decimal
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private TasaField As Decimal
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private TipoField As String
    
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Categoria() As String
        Get
            Return Me.CategoriaField
        End Get
        Set
            If (Object.ReferenceEquals(Me.CategoriaField, value) <> true) Then
                Me.CategoriaField = value
                Me.RaisePropertyChanged("Categoria")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Conversion() As String
        Get
            Return Me.ConversionField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ConversionField, value) <> true) Then
                Me.ConversionField = value
                Me.RaisePropertyChanged("Conversion")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property FechaInicial() As Date
        Get
            Return Me.FechaInicialField
        End Get
        Set
            ' Date.Equals compares only ticks and ignores Kind. Setting a value with the same
            ' ticks but a different Kind therefore raises nothing and leaves the stored Kind
            ' unchanged.
            If (Me.FechaInicialField.Equals(value) <> true) Then
                Me.FechaInicialField = value
                Me.RaisePropertyChanged("FechaInicial")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property IdCuenta() As String
        Get
            Return Me.IdCuentaField
        End Get
        Set
            If (Object.ReferenceEquals(Me.IdCuentaField, value) <> true) Then
                Me.IdCuentaField = value
                Me.RaisePropertyChanged("IdCuenta")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property IdUsuario() As String
        Get
            Return Me.IdUsuarioField
        End Get
        Set
            If (Object.ReferenceEquals(Me.IdUsuarioField, value) <> true) Then
                Me.IdUsuarioField = value
                Me.RaisePropertyChanged("IdUsuario")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Moneda() As String
        Get
            Return Me.MonedaField
        End Get
        Set
            If (Object.ReferenceEquals(Me.MonedaField, value) <> true) Then
                Me.MonedaField = value
                Me.RaisePropertyChanged("Moneda")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Nombre() As String
        Get
            Return Me.NombreField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NombreField, value) <> true) Then
                Me.NombreField = value
                Me.RaisePropertyChanged("Nombre")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Numero() As String
        Get
            Return Me.NumeroField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NumeroField, value) <> true) Then
                Me.NumeroField = value
                Me.RaisePropertyChanged("Numero")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Ref1() As String
        Get
            Return Me.Ref1Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.Ref1Field, value) <> true) Then
                Me.Ref1Field = value
                Me.RaisePropertyChanged("Ref1")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Ref2() As String
        Get
            Return Me.Ref2Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.Ref2Field, value) <> true) Then
                Me.Ref2Field = value
                Me.RaisePropertyChanged("Ref2")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Ref3() As String
        Get
            Return Me.Ref3Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.Ref3Field, value) <> true) Then
                Me.Ref3Field = value
                Me.RaisePropertyChanged("Ref3")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Ref4() As String
        Get
            Return Me.Ref4Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.Ref4Field, value) <> true) Then
                Me.Ref4Field = value
                Me.RaisePropertyChanged("Ref4")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Ref5() As String
        Get
            Return Me.Ref5Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.Ref5Field, value) <> true) Then
                Me.Ref5Field = value
                Me.RaisePropertyChanged("Ref5")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Saldoinicial() As Decimal
        Get
            Return Me.SaldoinicialField
        End Get
        Set
            ' Decimal.Equals compares numeric value and ignores scale. Example: with 1.0 stored,
            ' assigning 1.00 counts as equal, so the field keeps 1.0 and no event fires. Any
            ' scale-sensitive formatting later keeps the earlier scale.
            If (Me.SaldoinicialField.Equals(value) <> true) Then
                Me.SaldoinicialField = value
                Me.RaisePropertyChanged("Saldoinicial")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Tasa() As Decimal
        Get
            Return Me.TasaField
        End Get
        Set
            ' Same value test as Saldoinicial. Assigning 0.50 over 0.5 is ignored, and 0.51 over
            ' 0.5 is stored and raises PropertyChanged with "Tasa".
            If (Me.TasaField.Equals(value) <> true) Then
                Me.TasaField = value
                Me.RaisePropertyChanged("Tasa")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Tipo() As String
        Get
            Return Me.TipoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.TipoField, value) <> true) Then
                Me.TipoField = value
                Me.RaisePropertyChanged("Tipo")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    ''' <summary>
    ''' Protected, so derived classes can raise notifications for members they add. When no handler
    ''' is attached, the call does nothing.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        Dim handler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
        If (Not (handler) Is Nothing) Then
            handler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class

End Namespace
