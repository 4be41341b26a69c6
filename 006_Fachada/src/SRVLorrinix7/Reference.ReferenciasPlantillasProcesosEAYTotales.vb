' Defines four data contracts, IReferencias, PlantillaxAsociado, ProcesosEA and Totales, that are
' exchanged with a service through DataContractSerializer. Each is a flat container of strings,
' integers, dates and, in Totales, one Double, with no behavior beyond storage. Every property
' setter compares the incoming value with the stored one and, only when they differ, stores it and
' calls the class's own RaisePropertyChanged, which passes the property name to any
' PropertyChanged subscribers so bound views can refresh. Each class also keeps an
' ExtensionDataObject so that incoming elements it does not declare survive a read-then-write
' round trip. The classes share no state and need no particular call order; Option Strict and
' Option Explicit make every conversion between these types explicit.
Option Strict On
Option Explicit On


Namespace SRVLorrinix7
    
    ''' <summary>
    ''' The Name and Namespace given to DataContractAttribute, not the VB class name, are what the
    ''' serializer writes and matches on the wire, so renaming the class is harmless but changing
    ''' either argument stops messages from matching the other side, even though everything still
    ''' compiles. SerializableAttribute also allows field-based formatters to serialize the private
    ''' fields directly. DebuggerStepThroughAttribute makes the debugger step over these accessors
    ''' instead of into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="IReferencias", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class IReferencias
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds incoming elements that match no DataMember of this class, so sending the same
        ''' instance back reproduces them. NonSerialized keeps it out of the field-based path that
        ''' SerializableAttribute enables, which would otherwise try to write this object as an
        ''' ordinary field.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalFieldAttribute lets the field-based path read a stream that lacks this field and
        ''' leave it at its default, here Nothing. The data-contract path is governed instead by the
        ''' DataMemberAttribute on the matching property.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActividadField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CelularReferenciaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CiudadField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DireccionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmailField As String
        
        ''' <summary>
        ''' A Date is a value type, so a missing or never-set value reads as Date.MinValue rather
        ''' than Nothing, and callers cannot tell an absent date from that value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaSolicitudField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdKeyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdRefValidadoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdReferencia1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdReferencia2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Obsv1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Obsv2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ParentescoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ParentescoTextoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TelefonoField As String
        
        ''' <summary>
        ''' Defaults to 0 when the element is missing, so a zero here is indistinguishable from one
        ''' that was never sent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TiempoCField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoReferenciaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoReferenciaTextoField As String
        
        ''' <summary>
        ''' Browsable(false) hides this member from property grids and designers. The setter stores
        ''' without comparing or raising PropertyChanged, so replacing the extension data is never
        ''' seen by subscribers.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no Name argument, DataMemberAttribute uses the property name as the element name.
        ''' With no Order, the serializer writes members alphabetically, which is the order they are
        ''' declared in here. IsRequired defaults to False, so a missing element leaves the field at
        ''' its default instead of failing the read.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Actividad() As String
            Get
                Return Me.ActividadField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning a different String
                ' instance with the same text, for example one just read from an input control,
                ' still stores it and raises PropertyChanged. Assigning the same instance, or
                ' Nothing over Nothing, does nothing. Subscribers must therefore accept
                ' notifications in which the visible text did not change.
                If (Object.ReferenceEquals(Me.ActividadField, value) <> true) Then
                    Me.ActividadField = value
                    ' The literal must match the property name exactly, because binding engines
                    ' use it to choose which bound value to read again; a misspelling leaves views
                    ' stale with no error.
                    Me.RaisePropertyChanged("Actividad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CelularReferencia() As String
            Get
                Return Me.CelularReferenciaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CelularReferenciaField, value) <> true) Then
                    Me.CelularReferenciaField = value
                    Me.RaisePropertyChanged("CelularReferencia")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ciudad() As String
            Get
                Return Me.CiudadField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CiudadField, value) <> true) Then
                    Me.CiudadField = value
                    Me.RaisePropertyChanged("Ciudad")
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
        Public Property FechaSolicitud() As Date
            Get
                Return Me.FechaSolicitudField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Example: with 10:00 stored as
                ' Local, assigning 10:00 marked Utc with the same ticks counts as no change, so
                ' the Local value and its Kind are kept and no event is raised.
                If (Me.FechaSolicitudField.Equals(value) <> true) Then
                    Me.FechaSolicitudField = value
                    Me.RaisePropertyChanged("FechaSolicitud")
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
        Public Property IdRefValidado() As String
            Get
                Return Me.IdRefValidadoField
            End Get
            Set
                ' Like the other String setters, assigning Nothing over a non-Nothing value counts
                ' as a change and notifies, while Nothing over Nothing does not, because
                ' ReferenceEquals(Nothing, Nothing) is True.
                If (Object.ReferenceEquals(Me.IdRefValidadoField, value) <> true) Then
                    Me.IdRefValidadoField = value
                    Me.RaisePropertyChanged("IdRefValidado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdReferencia1() As String
            Get
                Return Me.IdReferencia1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdReferencia1Field, value) <> true) Then
                    Me.IdReferencia1Field = value
                    Me.RaisePropertyChanged("IdReferencia1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdReferencia2() As String
            Get
                Return Me.IdReferencia2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdReferencia2Field, value) <> true) Then
                    Me.IdReferencia2Field = value
                    Me.RaisePropertyChanged("IdReferencia2")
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
        Public Property Obsv1() As String
            Get
                Return Me.Obsv1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Obsv1Field, value) <> true) Then
                    Me.Obsv1Field = value
                    Me.RaisePropertyChanged("Obsv1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Obsv2() As String
            Get
                Return Me.Obsv2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Obsv2Field, value) <> true) Then
                    Me.Obsv2Field = value
                    Me.RaisePropertyChanged("Obsv2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Parentesco() As String
            Get
                Return Me.ParentescoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ParentescoField, value) <> true) Then
                    Me.ParentescoField = value
                    Me.RaisePropertyChanged("Parentesco")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ParentescoTexto() As String
            Get
                Return Me.ParentescoTextoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ParentescoTextoField, value) <> true) Then
                    Me.ParentescoTextoField = value
                    Me.RaisePropertyChanged("ParentescoTexto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Telefono() As String
            Get
                Return Me.TelefonoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TelefonoField, value) <> true) Then
                    Me.TelefonoField = value
                    Me.RaisePropertyChanged("Telefono")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TiempoC() As Integer
            Get
                Return Me.TiempoCField
            End Get
            Set
                ' For Integer, Equals is plain value equality: assigning 5 over 5 raises nothing,
                ' while changing 5 to 6 stores the new value and raises one event.
                If (Me.TiempoCField.Equals(value) <> true) Then
                    Me.TiempoCField = value
                    Me.RaisePropertyChanged("TiempoC")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoReferencia() As String
            Get
                Return Me.TipoReferenciaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoReferenciaField, value) <> true) Then
                    Me.TipoReferenciaField = value
                    Me.RaisePropertyChanged("TipoReferencia")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoReferenciaTexto() As String
            Get
                Return Me.TipoReferenciaTextoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoReferenciaTextoField, value) <> true) Then
                    Me.TipoReferenciaTextoField = value
                    Me.RaisePropertyChanged("TipoReferenciaTexto")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' VB backs this event with a hidden field named PropertyChangedEvent, which is Nothing
        ''' while no handler is attached; RaisePropertyChanged reads that field directly to get the
        ''' current handler list.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so only this class or a subclass can raise notifications. Subscribers receive
        ''' this instance as sender and the name of the changed property in the event arguments.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate into a local first means that a handler removed on another
            ' thread between the Nothing check and the call cannot turn the call into a
            ' NullReferenceException.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers, which includes an instance the serializer has just populated,
            ' nothing is raised and the setter simply stores the value.
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries four optional strings. It follows the same wire rules as IReferencias: the contract
    ''' Name and Namespace, not the class name, identify it to the serializer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PlantillaxAsociado", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class PlantillaxAsociado
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Each instance keeps its own bag of unknown elements, so copying the declared properties
        ''' into a new instance does not carry those elements along.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CampoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        ''' <summary>
        ''' ProcesosEA also has a field named IdLorrinix. The two are separate fields on separate
        ''' contracts, and nothing in this code keeps their values in step.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdLorrinixField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoAsociadoField As String
        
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
        Public Property Campo() As String
            Get
                Return Me.CampoField
            End Get
            Set
                ' Reference comparison means that two separately built strings with equal text
                ' always count as different here, so every such assignment raises PropertyChanged
                ' for Campo.
                If (Object.ReferenceEquals(Me.CampoField, value) <> true) Then
                    Me.CampoField = value
                    Me.RaisePropertyChanged("Campo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Descripcion() As String
            Get
                Return Me.DescripcionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescripcionField, value) <> true) Then
                    Me.DescripcionField = value
                    Me.RaisePropertyChanged("Descripcion")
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
        Public Property TipoAsociado() As String
            Get
                Return Me.TipoAsociadoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoAsociadoField, value) <> true) Then
                    Me.TipoAsociadoField = value
                    Me.RaisePropertyChanged("TipoAsociado")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' This is a separate copy of the same notification helper. The four classes share no base
        ''' class, so any change to how notifications are raised must be repeated in each of them.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Holds identifiers, file names, two dates, two Integer values and an error text. Every member
    ''' is optional on the wire, so a partial message still deserializes, with the missing members
    ''' left at their defaults.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ProcesosEA", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class ProcesosEA
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ArchivoField As String
        
        ''' <summary>
        ''' Integer with default 0. The class applies no range, so any value the message carries is
        ''' accepted as it is.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AvanceField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Data1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrDescField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As String
        
        ''' <summary>
        ''' The two dates are stored independently, and neither setter looks at the other, so any
        ''' ordering between FechaInicio and FechaFinal is left to the code that fills them.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaFinalField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaInicioField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdLorrinixField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdPlantillaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdProcesoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDocField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreArchivoEField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDocField As String
        
        ''' <summary>
        ''' A plain Integer with no validation. An absent element yields 0, the same as an explicit
        ''' 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoArchivoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoProcesoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoServicioField As String
        
        ''' <summary>
        ''' Implementing IExtensibleDataObject.ExtensionData is what makes DataContractSerializer
        ''' keep unknown elements here on read and write them back on the next write; if the getter
        ''' returned Nothing, they would be dropped.
        ''' </summary>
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
        Public Property Archivo() As String
            Get
                Return Me.ArchivoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ArchivoField, value) <> true) Then
                    Me.ArchivoField = value
                    Me.RaisePropertyChanged("Archivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Avance() As Integer
            Get
                Return Me.AvanceField
            End Get
            Set
                ' The setter does not clamp the value. Negative or very large values are stored
                ' unchanged, and only a value different from the current one raises the event.
                If (Me.AvanceField.Equals(value) <> true) Then
                    Me.AvanceField = value
                    Me.RaisePropertyChanged("Avance")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Data1() As String
            Get
                Return Me.Data1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Data1Field, value) <> true) Then
                    Me.Data1Field = value
                    Me.RaisePropertyChanged("Data1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrDesc() As String
            Get
                Return Me.ErrDescField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrDescField, value) <> true) Then
                    Me.ErrDescField = value
                    Me.RaisePropertyChanged("ErrDesc")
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
        Public Property FechaFinal() As Date
            Get
                Return Me.FechaFinalField
            End Get
            Set
                ' Each date raises its own notification, so assigning both FechaInicio and
                ' FechaFinal produces two events, in the order the caller assigns them.
                If (Me.FechaFinalField.Equals(value) <> true) Then
                    Me.FechaFinalField = value
                    Me.RaisePropertyChanged("FechaFinal")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaInicio() As Date
            Get
                Return Me.FechaInicioField
            End Get
            Set
                If (Me.FechaInicioField.Equals(value) <> true) Then
                    Me.FechaInicioField = value
                    Me.RaisePropertyChanged("FechaInicio")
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
        Public Property IdPlantilla() As String
            Get
                Return Me.IdPlantillaField
            End Get
            Set
                ' Setting IdPlantilla here does not look up or validate anything; the class only
                ' stores the text and notifies.
                If (Object.ReferenceEquals(Me.IdPlantillaField, value) <> true) Then
                    Me.IdPlantillaField = value
                    Me.RaisePropertyChanged("IdPlantilla")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdProceso() As String
            Get
                Return Me.IdProcesoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdProcesoField, value) <> true) Then
                    Me.IdProcesoField = value
                    Me.RaisePropertyChanged("IdProceso")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDoc() As String
            Get
                Return Me.NDocField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NDocField, value) <> true) Then
                    Me.NDocField = value
                    Me.RaisePropertyChanged("NDoc")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombreArchivoE() As String
            Get
                Return Me.NombreArchivoEField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreArchivoEField, value) <> true) Then
                    Me.NombreArchivoEField = value
                    Me.RaisePropertyChanged("NombreArchivoE")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDoc() As String
            Get
                Return Me.TDocField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TDocField, value) <> true) Then
                    Me.TDocField = value
                    Me.RaisePropertyChanged("TDoc")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoArchivo() As Integer
            Get
                Return Me.TipoArchivoField
            End Get
            Set
                ' For TipoArchivo, changing 0 to 0 raises nothing, while 0 to 2 raises exactly one
                ' PropertyChanged with the name TipoArchivo.
                If (Me.TipoArchivoField.Equals(value) <> true) Then
                    Me.TipoArchivoField = value
                    Me.RaisePropertyChanged("TipoArchivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoProceso() As String
            Get
                Return Me.TipoProcesoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoProcesoField, value) <> true) Then
                    Me.TipoProcesoField = value
                    Me.RaisePropertyChanged("TipoProceso")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoServicio() As String
            Get
                Return Me.TipoServicioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoServicioField, value) <> true) Then
                    Me.TipoServicioField = value
                    Me.RaisePropertyChanged("TipoServicio")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same pattern as in the other classes. The name passed in is not checked against the real
        ''' properties, so a wrong literal in a setter is never caught here.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' The smallest contract here: a description, a date, a type text and a Double value, with the
    ''' same change-notification and round-trip behavior as the other three.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Totales", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class Totales
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As String
        
        ''' <summary>
        ''' Binary floating point, so decimal amounts are approximate. For example, 0.1 + 0.2 stored
        ''' here is 0.30000000000000004. The default when absent is 0.0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As Double
        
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
        Public Property Descripcion() As String
            Get
                Return Me.DescripcionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescripcionField, value) <> true) Then
                    Me.DescripcionField = value
                    Me.RaisePropertyChanged("Descripcion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fecha() As Date
            Get
                Return Me.FechaField
            End Get
            Set
                ' As in the other Date setters, equality ignores Kind, so re-marking the same
                ' instant as Local or Utc neither stores nor notifies.
                If (Me.FechaField.Equals(value) <> true) Then
                    Me.FechaField = value
                    Me.RaisePropertyChanged("Fecha")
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As Double
            Get
                Return Me.ValorField
            End Get
            Set
                ' Double.Equals differs from =. NaN.Equals(NaN) is True, so assigning NaN over NaN
                ' raises nothing, although NaN = NaN is False. Also 0.0 equals -0.0, so changing
                ' only the sign of zero neither stores the new value nor notifies, and the old
                ' sign remains.
                If (Me.ValorField.Equals(value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Event arguments carry only the property name, not the old or new value, so a subscriber
        ''' that needs the value must read it back from the sender.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
