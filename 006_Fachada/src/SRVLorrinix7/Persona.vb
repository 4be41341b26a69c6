' Holds a person record as the base data contract exchanged with the PrisaDex service. It combines
' scalar strings with arrays of IArchivos, Direccion and IReferencias, plus single IFinanciera and
' IOcupacion objects. DataContractSerializer fills it by property name, keeps unknown elements in
' ExtensionData, and resolves a derived type named in the message through the KnownType list. Each
' setter compares the new value with its field by reference, stores it on a difference, and raises
' PropertyChanged through the protected RaisePropertyChanged, which Asociados also calls. Persona
' subscribes to no events of its nested objects, so changes inside them are not reported here.
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Namespace SRVLorrinix7
''' <summary>
''' Each KnownType lets DataContractSerializer read and write that class wherever Persona is
''' declared, marking the element with a type attribute that names the derived contract. A message
''' naming a derived contract missing from this list fails to deserialize. Removing Asociados here
''' would break any Persona-typed member that holds an Asociados.
''' </summary>
<Global.System.SerializableAttribute(),
 Global.System.Runtime.Serialization.KnownTypeAttribute(GetType(PJuridica)),
 Global.System.Runtime.Serialization.DataContractAttribute(Name:="Persona", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),
 Global.System.Runtime.Serialization.KnownTypeAttribute(GetType(Asociados)),
 Global.System.Runtime.Serialization.KnownTypeAttribute(GetType(PNatural)),
 Global.System.Runtime.Serialization.KnownTypeAttribute(GetType(Fondeador))>
Public Class Persona
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Derived classes declare no buffer of their own. Unknown elements in an Asociados message,
    ''' including any beside its own members, all land in this one field.
    ''' </summary>
    <Global.System.NonSerializedAttribute()>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' Arrays are held by reference and the setter copies nothing. The caller and this object
    ''' therefore share one array, and element writes through either are seen by both without any
    ''' event.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ArchivosField() As IArchivos

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CelularField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ClaveField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DDocDaneField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DireccionesField() As Direccion

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DocDaneField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private EmailField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private EstadoField As String

    ''' <summary>
    ''' A single nested contract, Nothing when the message omits it. Nothing is also its value in a
    ''' newly created Persona.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private FinancieroField As IFinanciera

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdLorrinixField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdTerceroField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private IdUsuarioValidadoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NoDocField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NombreField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private OcupacionField As IOcupacion

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private PerfilField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ProcesosField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TNDocField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TipoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TipoDocField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private referenciasField() As IReferencias

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' The wire name is Archivos. With no Order set, the serializer writes Persona's members in
    ''' ordinal name order, so Archivos comes first and lowercase referencias comes after TipoDoc.
    ''' All of them precede the members of Asociados.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Archivos() As IArchivos()
        Get
            Return Me.ArchivosField
        End Get
        Set
            ' This compares array identity, not contents. A new array with identical elements
            ' raises Archivos. Changing Archivos(0) in place, or assigning the same array back,
            ' raises nothing, so bound lists refresh only when a different array is set.
            If (Object.ReferenceEquals(Me.ArchivosField, value) <> True) Then
                Me.ArchivosField = value
                Me.RaisePropertyChanged("Archivos")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Celular() As String
        Get
            Return Me.CelularField
        End Get
        Set
            If (Object.ReferenceEquals(Me.CelularField, value) <> True) Then
                Me.CelularField = value
                Me.RaisePropertyChanged("Celular")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Clave() As String
        Get
            Return Me.ClaveField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ClaveField, value) <> True) Then
                Me.ClaveField = value
                Me.RaisePropertyChanged("Clave")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DDocDane() As String
        Get
            Return Me.DDocDaneField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DDocDaneField, value) <> True) Then
                Me.DDocDaneField = value
                Me.RaisePropertyChanged("DDocDane")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Direcciones() As Direccion()
        Get
            Return Me.DireccionesField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DireccionesField, value) <> True) Then
                Me.DireccionesField = value
                ' Raised for the whole array. Listeners must re-read Direcciones to learn which
                ' elements differ.
                Me.RaisePropertyChanged("Direcciones")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DocDane() As String
        Get
            Return Me.DocDaneField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DocDaneField, value) <> True) Then
                Me.DocDaneField = value
                Me.RaisePropertyChanged("DocDane")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Email() As String
        Get
            Return Me.EmailField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EmailField, value) <> True) Then
                Me.EmailField = value
                Me.RaisePropertyChanged("Email")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Estado() As String
        Get
            Return Me.EstadoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EstadoField, value) <> True) Then
                Me.EstadoField = value
                Me.RaisePropertyChanged("Estado")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Financiero() As IFinanciera
        Get
            Return Me.FinancieroField
        End Get
        Set
            ' Replacing the IFinanciera object raises Financiero. Edits to properties of the
            ' current object never pass through this setter.
            If (Object.ReferenceEquals(Me.FinancieroField, value) <> True) Then
                Me.FinancieroField = value
                Me.RaisePropertyChanged("Financiero")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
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

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IdTercero() As String
        Get
            Return Me.IdTerceroField
        End Get
        Set
            If (Object.ReferenceEquals(Me.IdTerceroField, value) <> True) Then
                Me.IdTerceroField = value
                Me.RaisePropertyChanged("IdTercero")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IdUsuarioValidado() As String
        Get
            Return Me.IdUsuarioValidadoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.IdUsuarioValidadoField, value) <> True) Then
                Me.IdUsuarioValidadoField = value
                Me.RaisePropertyChanged("IdUsuarioValidado")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NoDoc() As String
        Get
            Return Me.NoDocField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NoDocField, value) <> True) Then
                Me.NoDocField = value
                Me.RaisePropertyChanged("NoDoc")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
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

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Ocupacion() As IOcupacion
        Get
            Return Me.OcupacionField
        End Get
        Set
            If (Object.ReferenceEquals(Me.OcupacionField, value) <> True) Then
                Me.OcupacionField = value
                Me.RaisePropertyChanged("Ocupacion")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Perfil() As String
        Get
            Return Me.PerfilField
        End Get
        Set
            If (Object.ReferenceEquals(Me.PerfilField, value) <> True) Then
                Me.PerfilField = value
                Me.RaisePropertyChanged("Perfil")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Procesos() As String
        Get
            Return Me.ProcesosField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ProcesosField, value) <> True) Then
                Me.ProcesosField = value
                Me.RaisePropertyChanged("Procesos")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TNDoc() As String
        Get
            Return Me.TNDocField
        End Get
        Set
            If (Object.ReferenceEquals(Me.TNDocField, value) <> True) Then
                Me.TNDocField = value
                Me.RaisePropertyChanged("TNDoc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Asociados adds a separate decimal TipoAsociado. This string Tipo sits alongside it, each
    ''' with its own wire element and its own change event name.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Tipo() As String
        Get
            Return Me.TipoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.TipoField, value) <> True) Then
                Me.TipoField = value
                Me.RaisePropertyChanged("Tipo")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TipoDoc() As String
        Get
            Return Me.TipoDocField
        End Get
        Set
            If (Object.ReferenceEquals(Me.TipoDocField, value) <> True) Then
                Me.TipoDocField = value
                Me.RaisePropertyChanged("TipoDoc")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the only member whose name starts in lowercase. Its wire element is exactly
    ''' referencias, and the string passed to RaisePropertyChanged keeps that case so name-based
    ''' bindings match.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property referencias() As IReferencias()
        Get
            Return Me.referenciasField
        End Get
        Set
            If (Object.ReferenceEquals(Me.referenciasField, value) <> True) Then
                Me.referenciasField = value
                Me.RaisePropertyChanged("referencias")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A single event serves this class and every derived type. When an Asociados setter raises it,
    ''' handlers receive the Asociados instance as sender.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' Protected so that Asociados setters can raise the shared event. The handler runs inside
        ' the setter after the field already holds the new value, and nothing happens when no
        ' handler is attached.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
