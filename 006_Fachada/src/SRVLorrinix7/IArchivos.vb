' Holds a record of ten strings and two dates as a standalone data contract, which Persona carries
' in its Archivos array. DataContractSerializer fills the properties by name and parks
' unrecognised elements in ExtensionData so they are written back unchanged. After that, every
' setter stores a value only when it differs from its field, then raises PropertyChanged. The
' class owns its event and RaisePropertyChanged separately from Persona, and Persona subscribes to
' neither. A change inside one entry is therefore never reported by the Persona that holds it.
Imports System.ComponentModel
Namespace SRVLorrinix7
''' <summary>
''' The contract name IArchivos and the PrisaDex namespace set the wire identity independently of
''' the VB name. Despite the leading I, this is a concrete class that the serializer creates
''' directly.
''' </summary>
<Global.System.SerializableAttribute(),
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),
 Global.System.Runtime.Serialization.DataContractAttribute(Name:="IArchivos", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")>
Public Class IArchivos
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' NonSerialized keeps the unknown-element buffer out of the [Serializable] formatter path.
    ''' DataContractSerializer still fills and rewrites it through the ExtensionData property below.
    ''' </summary>
    <Global.System.NonSerializedAttribute()>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private AccesoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CtivoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ExtensionField As String

    ''' <summary>
    ''' A Date defaults to DateTime.MinValue. An entry whose message omits Fecha therefore reads
    ''' back as that minimum, and a missing date can only be detected by comparing with MinValue.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private FechaField As Date

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private FechaSubidaField As Date

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private MemoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NProductoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NinternoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NumeroField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NumeroDocumentoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TipoField As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private UbicacionField As String

    ''' <summary>
    ''' DataContractSerializer sets this after reading elements that match no DataMember, and reads
    ''' it when writing. This lets elements unknown to this class survive a read, modify and write
    ''' round trip. The setter raises no PropertyChanged, so listeners never see this buffer change.
    ''' </summary>
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Acceso() As String
        Get
            Return Me.AccesoField
        End Get
        Set
            ' The test is by reference. If the field holds "abc" and a separately built "abc"
            ' arrives, the two are different instances, so the value is stored and Acceso is
            ' raised. Only the same instance, or Nothing replacing Nothing, is skipped.
            If (Object.ReferenceEquals(Me.AccesoField, value) <> True) Then
                Me.AccesoField = value
                Me.RaisePropertyChanged("Acceso")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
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

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Extension() As String
        Get
            Return Me.ExtensionField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ExtensionField, value) <> True) Then
                Me.ExtensionField = value
                Me.RaisePropertyChanged("Extension")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Fecha() As Date
        Get
            Return Me.FechaField
        End Get
        Set
            ' DateTime.Equals compares ticks only and ignores Kind. Replacing a Local value with a
            ' Utc value of the same ticks raises nothing and leaves the old Kind in the field. Two
            ' times one tick apart do count as a change.
            If (Me.FechaField.Equals(value) <> True) Then
                Me.FechaField = value
                Me.RaisePropertyChanged("Fecha")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property FechaSubida() As Date
        Get
            Return Me.FechaSubidaField
        End Get
        Set
            If (Me.FechaSubidaField.Equals(value) <> True) Then
                Me.FechaSubidaField = value
                ' The event is raised after the field is updated, so a handler that reads
                ' FechaSubida sees the new value.
                Me.RaisePropertyChanged("FechaSubida")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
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

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NProducto() As String
        Get
            Return Me.NProductoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NProductoField, value) <> True) Then
                Me.NProductoField = value
                Me.RaisePropertyChanged("NProducto")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Ninterno() As String
        Get
            Return Me.NinternoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NinternoField, value) <> True) Then
                Me.NinternoField = value
                Me.RaisePropertyChanged("Ninterno")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Numero() As String
        Get
            Return Me.NumeroField
        End Get
        Set
            ' Numbers are held as strings, so "007" and "7" are different values here. Neither
            ' text equality nor any numeric meaning is checked.
            If (Object.ReferenceEquals(Me.NumeroField, value) <> True) Then
                Me.NumeroField = value
                Me.RaisePropertyChanged("Numero")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property NumeroDocumento() As String
        Get
            Return Me.NumeroDocumentoField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NumeroDocumentoField, value) <> True) Then
                Me.NumeroDocumentoField = value
                Me.RaisePropertyChanged("NumeroDocumento")
            End If
        End Set
    End Property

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
    Public Property Ubicacion() As String
        Get
            Return Me.UbicacionField
        End Get
        Set
            If (Object.ReferenceEquals(Me.UbicacionField, value) <> True) Then
                Me.UbicacionField = value
                Me.RaisePropertyChanged("Ubicacion")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each handler runs synchronously on the thread that ran the setter, before the setter
    ''' returns.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' RaiseEvent does nothing when no handler is attached. Each call allocates a new
        ' PropertyChangedEventArgs carrying the given name.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
