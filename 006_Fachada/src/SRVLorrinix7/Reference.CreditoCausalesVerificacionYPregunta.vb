' Defines five data-contract classes that carry credit, causal, verification and question records
' between this application and a service over WCF. Each class keeps its values in private fields
' and exposes them through DataMember properties, which the DataContractSerializer reads and
' writes. Each setter raises PropertyChanged only when it actually replaces its field. Every class
' also holds an ExtensionDataObject, so elements the other side sends beyond the declared members
' survive a read-then-write round trip. VerificacionT holds an array of Pregunta, and each
' Pregunta in turn carries an Estructura and an array of Respuesta, so a verification travels as
' one nested object graph.
Option Strict On
Option Explicit On


Namespace SRVLorrinix7
    
    ''' <summary>
    ''' Name and Namespace in DataContract set the XML element name and namespace that the
    ''' serializer writes and expects. Renaming the class leaves the wire format unchanged, but
    ''' changing either attribute value stops it from matching the other side. DebuggerStepThrough
    ''' makes the debugger step over these accessors, so stopping inside one needs an explicit
    ''' breakpoint. Serializable lets the class also go through binary serialization.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Credito", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class Credito
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' DataContractSerializer fills this with any incoming elements the class does not declare
        ''' and writes them back out on serialization. NonSerialized keeps it out of binary
        ''' serialization, which therefore drops such extra data.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a binary stream that lacks this field deserialize without error,
        ''' leaving the field at its default: Nothing for String, False for Boolean, zero for
        ''' Integer.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AdministrativosField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CuotaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IncorporacionField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private URLStorageField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLPlanField As String
        
        ''' <summary>
        ''' Browsable(False) hides this from property grids and designers. Unlike the data setters,
        ''' this setter assigns without raising PropertyChanged.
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
        ''' DataMember sits on the property rather than the field, so the serializer goes through
        ''' the getter and setter and uses the property name as the element name. With no Order
        ''' given, members are written in ordinal alphabetical order, which here matches the
        ''' declaration order.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Administrativos() As String
            Get
                Return Me.AdministrativosField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning Nothing over
                ' Nothing is silent, but a newly built "12" assigned over an existing "12" is a
                ' different instance, so it still counts as a change and raises the event.
                If (Object.ReferenceEquals(Me.AdministrativosField, value) <> true) Then
                    Me.AdministrativosField = value
                    ' The field is assigned before the event is raised, so a handler that reads
                    ' Administrativos already sees the new value.
                    Me.RaisePropertyChanged("Administrativos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cuota() As String
            Get
                Return Me.CuotaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CuotaField, value) <> true) Then
                    Me.CuotaField = value
                    Me.RaisePropertyChanged("Cuota")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' When the Incorporacion element is absent from incoming XML, the field keeps its default
        ''' False, so a reader cannot tell "not sent" from an explicit False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Incorporacion() As Boolean
            Get
                Return Me.IncorporacionField
            End Get
            Set
                ' Value types are compared with Equals, so only a real flip between True and False
                ' raises the event; reassigning the same value is silent.
                If (Me.IncorporacionField.Equals(value) <> true) Then
                    Me.IncorporacionField = value
                    Me.RaisePropertyChanged("Incorporacion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property URLStorage() As String
            Get
                Return Me.URLStorageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.URLStorageField, value) <> true) Then
                    Me.URLStorageField = value
                    Me.RaisePropertyChanged("URLStorage")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLPlan() As String
            Get
                Return Me.XMLPlanField
            End Get
            Set
                If (Object.ReferenceEquals(Me.XMLPlanField, value) <> true) Then
                    Me.XMLPlanField = value
                    Me.RaisePropertyChanged("XMLPlan")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' All setters share this one event and pass the property name as a string. Each literal
        ''' passed to RaisePropertyChanged must match its property's name exactly, or bindings
        ''' listening for that name will not refresh.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent in Visual Basic does nothing when no handler is attached, so no null check is
        ''' needed. The serializer calls the setters on a freshly created object that has no
        ''' handlers yet, so deserializing fires nothing that anyone receives. The method is
        ''' Protected, so derived classes can raise notifications too.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Follows the same pattern as Credito but declares a different contract namespace from the
    ''' other four classes. Its elements are therefore qualified differently on the wire, and
    ''' serializing it under another class's namespace would not match.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CompositeType", [Namespace]:="http://schemas.datacontract.org/2004/07/WCFServiceWebRole1"),  _
     System.SerializableAttribute()>  _
    Public Class CompositeType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BoolValueField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StringValueField As String
        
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
        Public Property BoolValue() As Boolean
            Get
                Return Me.BoolValueField
            End Get
            Set
                ' If BoolValue is not sent, the field stays False, and setting False again raises
                ' nothing.
                If (Me.BoolValueField.Equals(value) <> true) Then
                    Me.BoolValueField = value
                    Me.RaisePropertyChanged("BoolValue")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property StringValue() As String
            Get
                Return Me.StringValueField
            End Get
            Set
                ' Reference comparison again: a distinct String instance with the same text is
                ' treated as a change.
                If (Object.ReferenceEquals(Me.StringValueField, value) <> true) Then
                    Me.StringValueField = value
                    Me.RaisePropertyChanged("StringValue")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Causales is the widest record here, with eight String, two Date, two Integer and one Boolean
    ''' member. Each member defaults independently when its element is missing from the incoming
    ''' XML.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Causales", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class Causales
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActividadField As String
        
        ''' <summary>
        ''' Chequeado defaults to False when absent, the same as an unchecked value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ChequeadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetalleField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As String
        
        ''' <summary>
        ''' When the FechaA element is absent, FechaAField keeps Date.MinValue. Date is a value
        ''' type, so code checking whether a date was supplied must compare against that value
        ''' rather than against Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaAField As Date
        
        ''' <summary>
        ''' FechaC has the same default rule as FechaA: Date.MinValue when absent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaCField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDocCreoField As String
        
        ''' <summary>
        ''' NivelEstado defaults to 0 when absent, which cannot be told apart from an explicit 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NivelEstadoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoCausalField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObservacionesField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDocCreoField As String
        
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
        ''' Causales members also serialize in ordinal order, for example NDocCreo before
        ''' NivelEstado before NoCausal, because uppercase "D" sorts before lowercase "i" and "o".
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Actividad() As String
            Get
                Return Me.ActividadField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ActividadField, value) <> true) Then
                    Me.ActividadField = value
                    Me.RaisePropertyChanged("Actividad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Chequeado() As Boolean
            Get
                Return Me.ChequeadoField
            End Get
            Set
                If (Me.ChequeadoField.Equals(value) <> true) Then
                    Me.ChequeadoField = value
                    Me.RaisePropertyChanged("Chequeado")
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
        Public Property Detalle() As String
            Get
                Return Me.DetalleField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DetalleField, value) <> true) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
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
        Public Property FechaA() As Date
            Get
                Return Me.FechaAField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Assigning the same instant
                ' with a different DateTimeKind, such as Local over Unspecified with equal ticks,
                ' counts as no change, so neither the field nor its Kind is updated and no event
                ' is raised.
                If (Me.FechaAField.Equals(value) <> true) Then
                    Me.FechaAField = value
                    Me.RaisePropertyChanged("FechaA")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaC() As Date
            Get
                Return Me.FechaCField
            End Get
            Set
                If (Me.FechaCField.Equals(value) <> true) Then
                    Me.FechaCField = value
                    Me.RaisePropertyChanged("FechaC")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDocCreo() As String
            Get
                Return Me.NDocCreoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NDocCreoField, value) <> true) Then
                    Me.NDocCreoField = value
                    Me.RaisePropertyChanged("NDocCreo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NivelEstado() As Integer
            Get
                Return Me.NivelEstadoField
            End Get
            Set
                ' Integer comparison is by value, so setting NivelEstado from 3 to 3 raises
                ' nothing, while 3 to 4 raises one event.
                If (Me.NivelEstadoField.Equals(value) <> true) Then
                    Me.NivelEstadoField = value
                    Me.RaisePropertyChanged("NivelEstado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoCausal() As Integer
            Get
                Return Me.NoCausalField
            End Get
            Set
                ' NoCausal follows the same rule: only a different number updates the field and
                ' notifies.
                If (Me.NoCausalField.Equals(value) <> true) Then
                    Me.NoCausalField = value
                    Me.RaisePropertyChanged("NoCausal")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Observaciones() As String
            Get
                Return Me.ObservacionesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ObservacionesField, value) <> true) Then
                    Me.ObservacionesField = value
                    Me.RaisePropertyChanged("Observaciones")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDocCreo() As String
            Get
                Return Me.TDocCreoField
            End Get
            Set
                ' Reference comparison: replacing TDocCreo with an equal but separately created
                ' String still raises the event.
                If (Object.ReferenceEquals(Me.TDocCreoField, value) <> true) Then
                    Me.TDocCreoField = value
                    Me.RaisePropertyChanged("TDocCreo")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' VerificacionT holds the header values of a verification plus the Preguntas array. The
    ''' serializer writes the array as a nested list of Pregunta elements, each in Pregunta's own
    ''' contract namespace.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="VerificacionT", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class VerificacionT
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Calificacion is a String here, while Pregunta.Calificacion is a Boolean. Moving a value
        ''' between the two needs an explicit conversion.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CalificacionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdUsuarioField As String
        
        ''' <summary>
        ''' Stays Nothing when the Preguntas element is absent from the incoming XML, so callers
        ''' that loop over it need to handle Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PreguntasField() As Pregunta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SolicitudField As String
        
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
        Public Property Calificacion() As String
            Get
                Return Me.CalificacionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CalificacionField, value) <> true) Then
                    Me.CalificacionField = value
                    Me.RaisePropertyChanged("Calificacion")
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
        Public Property Preguntas() As Pregunta()
            Get
                Return Me.PreguntasField
            End Get
            Set
                ' Arrays are compared by reference. Replacing an item inside the existing array,
                ' as in Preguntas(0) = x, never passes through this setter and raises nothing.
                ' Assigning a different array object raises the event even when its contents equal
                ' the old ones.
                If (Object.ReferenceEquals(Me.PreguntasField, value) <> true) Then
                    Me.PreguntasField = value
                    Me.RaisePropertyChanged("Preguntas")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Solicitud() As String
            Get
                Return Me.SolicitudField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SolicitudField, value) <> true) Then
                    Me.SolicitudField = value
                    Me.RaisePropertyChanged("Solicitud")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Pregunta describes one question. It holds an Estructura object and a Respuesta array by
    ''' reference, so changes made to those objects after assignment do not pass through these
    ''' setters and raise no event on the Pregunta.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Pregunta", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class Pregunta
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' This Boolean Calificacion defaults to False when absent, unlike the String of the same
        ''' name in VerificacionT.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CalificacionField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        ''' <summary>
        ''' Holds a reference, which stays Nothing when the Estructura element is absent. Callers
        ''' must check it before reading its members.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstructuraField As Estructura
        
        ''' <summary>
        ''' NoPregunta defaults to 0 when absent. An actual question number of 0 would look the same
        ''' as a missing one.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoPreguntaField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObservacionesField As String
        
        ''' <summary>
        ''' The Respuestas array follows the same rules as Preguntas: Nothing when absent, replaced
        ''' only as a whole.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RespuestasField() As Respuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoImpField As String
        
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
        Public Property Calificacion() As Boolean
            Get
                Return Me.CalificacionField
            End Get
            Set
                If (Me.CalificacionField.Equals(value) <> true) Then
                    Me.CalificacionField = value
                    Me.RaisePropertyChanged("Calificacion")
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
        Public Property Estructura() As Estructura
            Get
                Return Me.EstructuraField
            End Get
            Set
                ' Reassigning the same Estructura instance is silent. Mutating that instance in
                ' place is invisible to this class.
                If (Object.ReferenceEquals(Me.EstructuraField, value) <> true) Then
                    Me.EstructuraField = value
                    Me.RaisePropertyChanged("Estructura")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoPregunta() As Integer
            Get
                Return Me.NoPreguntaField
            End Get
            Set
                If (Me.NoPreguntaField.Equals(value) <> true) Then
                    Me.NoPreguntaField = value
                    Me.RaisePropertyChanged("NoPregunta")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Observaciones() As String
            Get
                Return Me.ObservacionesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ObservacionesField, value) <> true) Then
                    Me.ObservacionesField = value
                    Me.RaisePropertyChanged("Observaciones")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Respuestas() As Respuesta()
            Get
                Return Me.RespuestasField
            End Get
            Set
                ' Only assigning a different array object triggers the event; editing items in
                ' place does not.
                If (Object.ReferenceEquals(Me.RespuestasField, value) <> true) Then
                    Me.RespuestasField = value
                    Me.RaisePropertyChanged("Respuestas")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoImp() As String
            Get
                Return Me.TipoImpField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoImpField, value) <> true) Then
                    Me.TipoImpField = value
                    Me.RaisePropertyChanged("TipoImp")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As String
            Get
                Return Me.ValorField
            End Get
            Set
                ' Reference comparison: a freshly built Valor string with the same text as the
                ' current one still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.ValorField, value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' This event reports changes to Pregunta's own members only, not to changes inside its
        ''' Estructura or Respuestas.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Called by each Pregunta setter after it stores the new value. It does nothing when no
        ''' handler is subscribed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
