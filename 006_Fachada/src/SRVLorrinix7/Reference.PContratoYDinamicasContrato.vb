' Two DataContractSerializer data contracts carry a PContrato record and its list of code/value
' pairs between this program and a service. PContrato holds text, date, integer and decimal fields
' plus an array of PDinamicasContrato, each holding one Codigo and one Valor. Both classes keep
' unknown incoming members in ExtensionData, so those members survive a read-modify-send round
' trip. Both raise PropertyChanged from their setters only when the stored value changes. No call
' order is required: the serializer and any data binding read and write through the public
' properties.
Option Strict On
Option Explicit On


Namespace SRVLorrinix7
    
    ''' <summary>
    ''' The serializer matches incoming XML against the contract name and namespace given here, not
    ''' against the VB class name, so changing either breaks the match with the service's payload.
    ''' Serializable also lets field-based formatters such as BinaryFormatter handle the type, which
    ''' is why the private fields below carry their own attributes. DebuggerStepThrough makes the
    ''' debugger step over these accessors.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PContrato", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class PContrato
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds XML members the serializer met but this contract does not declare. NonSerialized
        ''' keeps it out of field-based serialization, so only DataContractSerializer carries it
        ''' back out.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets field-based deserialization accept a stream that lacks this field
        ''' without failing. The field is then left at its default: Nothing for references, zero for
        ''' numbers. The same applies to every field below.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CargoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DireccionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DocEmpresaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmailField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmpresaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EscalafonNivel1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EscalafonNivel2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As String
        
        ''' <summary>
        ''' Date is a value type and cannot be Nothing, so this stays at Date.MinValue until it is
        ''' set or deserialized.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaIngresoField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdKeyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDocEmpresaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObservacionField As String
        
        ''' <summary>
        ''' Nothing when the payload carries no entries, so a loop over it without a Nothing check
        ''' throws NullReferenceException.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PADCNContratoField() As PDinamicasContrato
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PagaduriaField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PagaduriaSField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Tipo1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Tipo2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoContratoField As String
        
        ''' <summary>
        ''' Both decimal totals default to 0 when absent, so a missing total cannot be told apart
        ''' from a real zero.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalDeduccionesField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalIngresosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private nDococumentoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private tDocumentoField As String
        
        ''' <summary>
        ''' BrowsableAttribute(false) hides this property from property grids and designers. Unlike
        ''' the data properties, its setter raises no PropertyChanged.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' The serializer replaces this wholesale on read. Setting it to Nothing drops any
                ' unknown members, so they are not sent back.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' No Name is given, so the element name on the wire is exactly the property name; renaming
        ''' any of these properties changes what is sent and expected.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cargo() As String
            Get
                Return Me.CargoField
            End Get
            Set
                ' Strings are compared by reference, not by text. Assigning a different String
                ' instance with the same text, such as one built by concatenation, still counts as
                ' a change and raises the event. Reassigning the same instance does not. Every
                ' String and array property below uses this same test.
                If (Object.ReferenceEquals(Me.CargoField, value) <> true) Then
                    Me.CargoField = value
                    ' The field is stored before the notification, so a handler that reads Cargo
                    ' already sees the new value.
                    Me.RaisePropertyChanged("Cargo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Direccion() As String
            Get
                Return Me.DireccionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DireccionField, value) <> true) Then
                    Me.DireccionField = value
                    Me.RaisePropertyChanged("Direccion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DocEmpresa() As String
            Get
                Return Me.DocEmpresaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DocEmpresaField, value) <> true) Then
                    Me.DocEmpresaField = value
                    Me.RaisePropertyChanged("DocEmpresa")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Email() As String
            Get
                Return Me.EmailField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EmailField, value) <> true) Then
                    Me.EmailField = value
                    Me.RaisePropertyChanged("Email")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Empresa() As String
            Get
                Return Me.EmpresaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EmpresaField, value) <> true) Then
                    Me.EmpresaField = value
                    Me.RaisePropertyChanged("Empresa")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EscalafonNivel1() As String
            Get
                Return Me.EscalafonNivel1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.EscalafonNivel1Field, value) <> true) Then
                    Me.EscalafonNivel1Field = value
                    Me.RaisePropertyChanged("EscalafonNivel1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EscalafonNivel2() As String
            Get
                Return Me.EscalafonNivel2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.EscalafonNivel2Field, value) <> true) Then
                    Me.EscalafonNivel2Field = value
                    Me.RaisePropertyChanged("EscalafonNivel2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As String
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EstadoField, value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaIngreso() As Date
            Get
                Return Me.FechaIngresoField
            End Get
            Set
                ' Value types use Equals instead of ReferenceEquals. ReferenceEquals would box
                ' each side into a separate object and always return False, so every assignment
                ' would raise the event.
                If (Me.FechaIngresoField.Equals(value) <> true) Then
                    Me.FechaIngresoField = value
                    Me.RaisePropertyChanged("FechaIngreso")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdKey() As String
            Get
                Return Me.IdKeyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdKeyField, value) <> true) Then
                    Me.IdKeyField = value
                    Me.RaisePropertyChanged("IdKey")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDocEmpresa() As String
            Get
                Return Me.NDocEmpresaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NDocEmpresaField, value) <> true) Then
                    Me.NDocEmpresaField = value
                    Me.RaisePropertyChanged("NDocEmpresa")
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
        
        ''' <summary>
        ''' The getter hands out the stored array itself, not a copy. Writing to an element of the
        ''' returned array changes this object without any PropertyChanged for PADCNContrato; only
        ''' assigning a different array instance raises it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PADCNContrato() As PDinamicasContrato()
            Get
                Return Me.PADCNContratoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PADCNContratoField, value) <> true) Then
                    Me.PADCNContratoField = value
                    Me.RaisePropertyChanged("PADCNContrato")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Pagaduria() As Integer
            Get
                Return Me.PagaduriaField
            End Get
            Set
                If (Me.PagaduriaField.Equals(value) <> true) Then
                    Me.PagaduriaField = value
                    Me.RaisePropertyChanged("Pagaduria")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PagaduriaS() As String
            Get
                Return Me.PagaduriaSField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PagaduriaSField, value) <> true) Then
                    Me.PagaduriaSField = value
                    Me.RaisePropertyChanged("PagaduriaS")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo1() As String
            Get
                Return Me.Tipo1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Tipo1Field, value) <> true) Then
                    Me.Tipo1Field = value
                    Me.RaisePropertyChanged("Tipo1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo2() As String
            Get
                Return Me.Tipo2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Tipo2Field, value) <> true) Then
                    Me.Tipo2Field = value
                    Me.RaisePropertyChanged("Tipo2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoContrato() As String
            Get
                Return Me.TipoContratoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoContratoField, value) <> true) Then
                    Me.TipoContratoField = value
                    Me.RaisePropertyChanged("TipoContrato")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalDeducciones() As Decimal
            Get
                Return Me.TotalDeduccionesField
            End Get
            Set
                ' Decimal.Equals compares numeric value, ignoring scale. Setting 100.00 when 100.0
                ' is stored counts as no change and raises nothing, and the stored value keeps the
                ' old scale, 100.0.
                If (Me.TotalDeduccionesField.Equals(value) <> true) Then
                    Me.TotalDeduccionesField = value
                    Me.RaisePropertyChanged("TotalDeducciones")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalIngresos() As Decimal
            Get
                Return Me.TotalIngresosField
            End Get
            Set
                If (Me.TotalIngresosField.Equals(value) <> true) Then
                    Me.TotalIngresosField = value
                    Me.RaisePropertyChanged("TotalIngresos")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' This name and tDocumento start with a lowercase letter and are sent with that exact
        ''' casing. XML name matching is case-sensitive, so they must stay spelled as they are.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property nDococumento() As String
            Get
                Return Me.nDococumentoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.nDococumentoField, value) <> true) Then
                    Me.nDococumentoField = value
                    Me.RaisePropertyChanged("nDococumento")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property tDocumento() As String
            Get
                Return Me.tDocumentoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.tDocumentoField, value) <> true) Then
                    Me.tDocumentoField = value
                    Me.RaisePropertyChanged("tDocumento")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required by INotifyPropertyChanged; it has no subscribers until a binding or caller
        ''' attaches one.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every data setter calls this. It is Protected so a derived class can signal its own
        ''' changes. It passes Me as sender with the given name, and that name must match a property
        ''' name exactly for bindings to refresh that property.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so the setters need no null
            ' check. Handlers run synchronously on the setting thread before the setter returns.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Uses the same contract namespace as PContrato, so the serializer resolves the entries of
    ''' PADCNContrato to this type. Each instance is one Codigo/Valor pair, both held as text.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PDinamicasContrato", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class PDinamicasContrato
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Plays the same round-trip role as in PContrato, kept per entry so unknown members of
        ''' each pair survive too.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Both fields start as Nothing and stay so when the payload omits them.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodigoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Codigo() As String
            Get
                Return Me.CodigoField
            End Get
            Set
                ' A change here raises the event only on this entry, never on the owning
                ' PContrato, so a listener must subscribe to each array element separately to see
                ' edits inside the list.
                If (Object.ReferenceEquals(Me.CodigoField, value) <> true) Then
                    Me.CodigoField = value
                    Me.RaisePropertyChanged("Codigo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Valor is held as text even when it carries a number or a date; any conversion is left to
        ''' the code that reads it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As String
            Get
                Return Me.ValorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ValorField, value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Separate from PContrato's event; only this entry's own setters raise it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Mirrors PContrato's helper: Me is the sender, and the name must match a property of this
        ''' class for bindings to refresh it.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
