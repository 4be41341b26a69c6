' Defines the data contracts exchanged with a remote service under the PrisaDex schema namespace.
' Estructura holds ItemEstructura entries, and each of those holds DetalleItemEstructura entries.
' Respuesta describes a change to one field, VbusuariosSistema is a user record, and DiarioTRX is
' a journal header with an array of DetTRX lines. Each class pairs private backing fields with
' DataMember properties: the DataContractSerializer reads and writes the properties, while
' [Serializable] formatters work on the fields. Each data-member setter stores the value and then
' raises PropertyChanged, but only when its own equality test sees a difference. Members from a
' peer that this contract does not declare are kept in ExtensionData, so they survive a
' read-modify-send round trip.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.ServiceModel.Security
Imports Motor2
Imports PrisaDex

Namespace SRVLorrinix7
    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.Runtime.Serialization.DataContractAttribute(Name:="Estructura", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    Partial Public Class Estructura
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Holds members found in incoming data that this contract does not declare. NonSerialized
        ''' keeps it out of field-based serialization. The DataContractSerializer reaches it through
        ''' IExtensibleDataObject rather than treating it as a data member.
        ''' </summary>
        <System.NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' With OptionalField, field-based deserialization accepts a stream that lacks this field
        ''' and leaves it Nothing; the same applies to each OptionalField below. This array is the
        ''' first of three nesting levels: Estructura.Detalle(i).DEDetalle(j) reaches the innermost
        ''' entries.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private DetalleField() As ItemEstructura

        <System.Runtime.Serialization.OptionalField()> _
        Private ESCodigoField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private ESDescripcionField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private ESLabelField As String

        ''' <summary>
        ''' The serializer fills this on read and writes its contents back on write. Carrying the
        ''' same instance through an edit and re-send is what keeps unknown members. Setting it
        ''' raises no PropertyChanged.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' No Name is given, so the wire element is called Detalle. No Order is set either, so
        ''' members are emitted in ordinal name order: Detalle, ESCodigo, ESDescripcion, ESLabel.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Detalle() As ItemEstructura()
            Get
                ' Returns the stored array itself, not a copy, so replacing its elements in place
                ' changes this object without any PropertyChanged being raised.
                Return Me.DetalleField
            End Get
            Set(value As ItemEstructura())
                ' Compares references, not contents. Assigning the array already held does
                ' nothing, but a new array with identical elements still counts as a change.
                ' Assigning Nothing when the field is already Nothing raises nothing.
                If (Object.ReferenceEquals(Me.DetalleField, value) <> True) Then
                    Me.DetalleField = value
                    ' Raised only after the field is updated, so a handler that reads Detalle sees
                    ' the new array.
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ESCodigo() As String
            Get
                Return Me.ESCodigoField
            End Get
            Set(value As String)
                ' For strings, ReferenceEquals ignores the text. Two separately built strings that
                ' both read "A1" are distinct objects, so swapping one for the other raises an
                ' ESCodigo event even though the value looks unchanged.
                If (Object.ReferenceEquals(Me.ESCodigoField, value) <> True) Then
                    Me.ESCodigoField = value
                    Me.RaisePropertyChanged("ESCodigo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ESDescripcion() As String
            Get
                Return Me.ESDescripcionField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ESDescripcionField, value) <> True) Then
                    Me.ESDescripcionField = value
                    Me.RaisePropertyChanged("ESDescripcion")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ESLabel() As String
            Get
                Return Me.ESLabelField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ESLabelField, value) <> True) Then
                    Me.ESLabelField = value
                    Me.RaisePropertyChanged("ESLabel")
                End If
            End Set
        End Property

        ''' <summary>
        ''' VB's RaiseEvent does nothing when no handler is attached, so RaisePropertyChanged needs
        ''' no null check.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Every setter routes through here with its own property name. A listener that filters on
        ''' PropertyName depends on that string matching the property exactly.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    <System.Serializable(), _
     System.Runtime.Serialization.DataContractAttribute(Name:="ItemEstructura", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
    Partial Public Class ItemEstructura
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Each ItemEstructura has its own extension store, so unknown members of one nested item
        ''' are kept separately from those of its parent and siblings.
        ''' </summary>
        <System.NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' The owning ItemEstructura holds this array by reference. Sharing one array between two
        ''' items means an edit through either shows in both.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private DEDetalleField() As DetalleItemEstructura

        <System.Runtime.Serialization.OptionalField()> _
        Private DEItemField As String

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Under ordinal ordering DEDetalle is written before DEItem, because the names first
        ''' differ at the third character and 'D' sorts before 'I'.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property DEDetalle() As DetalleItemEstructura()
            Get
                Return Me.DEDetalleField
            End Get
            Set(value As DetalleItemEstructura())
                ' Uses the same reference test as Estructura.Detalle. Listeners are told about a
                ' replaced array, not about edits inside the existing one.
                If (Object.ReferenceEquals(Me.DEDetalleField, value) <> True) Then
                    Me.DEDetalleField = value
                    Me.RaisePropertyChanged("DEDetalle")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property DEItem() As String
            Get
                Return Me.DEItemField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.DEItemField, value) <> True) Then
                    Me.DEItemField = value
                    Me.RaisePropertyChanged("DEItem")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Fires synchronously on the thread that called the setter, before the setter returns.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    <System.Serializable(), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="DetalleItemEstructura", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    Partial Public Class DetalleItemEstructura
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Innermost level of the Estructura tree. This class holds no array of its own, so each
        ''' instance is a leaf.
        ''' </summary>
        <System.NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalField()> _
        Private DEIdCapturaField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private DELabelField As String

        ''' <summary>
        ''' DEValor holds its value as text. Nothing here converts or validates it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private DEValorField As String

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Ordinal order on the wire is DEIdCaptura, DELabel, DEValor, which matches the
        ''' declaration order below.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property DEIdCaptura() As String
            Get
                Return Me.DEIdCapturaField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.DEIdCapturaField, value) <> True) Then
                    Me.DEIdCapturaField = value
                    Me.RaisePropertyChanged("DEIdCaptura")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property DELabel() As String
            Get
                Return Me.DELabelField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.DELabelField, value) <> True) Then
                    Me.DELabelField = value
                    Me.RaisePropertyChanged("DELabel")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property DEValor() As String
            Get
                Return Me.DEValorField
            End Get
            Set(value As String)
                ' Setting DEValor to the same text in a new string instance still raises the
                ' event. A listener that only cares about real edits has to compare the text
                ' itself.
                If (Object.ReferenceEquals(Me.DEValorField, value) <> True) Then
                    Me.DEValorField = value
                    Me.RaisePropertyChanged("DEValor")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Same notification helper as the other contracts. Each class declares its own, since they
        ''' share no base type here.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="Respuesta", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"), _
     System.Diagnostics.DebuggerStepThrough()> _
    Partial Public Class Respuesta
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Respuesta pairs a field identifier and its description with an old and a new value. All
        ''' four members are plain strings with no relation enforced between them.
        ''' </summary>
        <System.NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalField()> _
        Private CampoField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private DescCampoField As String

        ''' <summary>
        ''' Nothing here checks that ValorAnterior and ValorCambio differ, or that Campo is set when
        ''' they are.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private ValorAnteriorField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private ValorCambioField As String

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Wire order by ordinal name is Campo, DescCampo, ValorAnterior, ValorCambio.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Campo() As String
            Get
                Return Me.CampoField
            End Get
            Set(value As String)
                ' A null Campo replaced by a non-null string raises the event, and so does the
                ' reverse. Only null over null is skipped.
                If (Object.ReferenceEquals(Me.CampoField, value) <> True) Then
                    Me.CampoField = value
                    Me.RaisePropertyChanged("Campo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property DescCampo() As String
            Get
                Return Me.DescCampoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.DescCampoField, value) <> True) Then
                    Me.DescCampoField = value
                    Me.RaisePropertyChanged("DescCampo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ValorAnterior() As String
            Get
                Return Me.ValorAnteriorField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ValorAnteriorField, value) <> True) Then
                    Me.ValorAnteriorField = value
                    Me.RaisePropertyChanged("ValorAnterior")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ValorCambio() As String
            Get
                Return Me.ValorCambioField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ValorCambioField, value) <> True) Then
                    Me.ValorCambioField = value
                    Me.RaisePropertyChanged("ValorCambio")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raised after each accepted assignment. Setting all four members of a fresh Respuesta
        ''' therefore produces four events, one per member that was previously Nothing.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="VbusuariosSistema", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"), _
     System.Diagnostics.DebuggerStepThrough()> _
    Partial Public Class VbusuariosSistema
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' The extension store here also keeps any user attributes a peer sends beyond the five
        ''' declared ones.
        ''' </summary>
        <System.NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalField()> _
        Private NDocField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private NomPerfilField As String

        ''' <summary>
        ''' Procesos is a single string rather than a list. Any grouping inside it is not
        ''' interpreted by this class.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private ProcesosField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private TDocField As String

        ''' <summary>
        ''' Ordinal ordering puts every lower-case letter after every upper-case one. The wire order
        ''' is therefore NDoc, NomPerfil, Procesos, TDoc, idLorrinix, even though 'i' would come
        ''' before 'T' ignoring case.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private idLorrinixField As String

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property NDoc() As String
            Get
                Return Me.NDocField
            End Get
            Set(value As String)
                ' NDoc and TDoc are independent strings. Nothing here checks that they are set
                ' together.
                If (Object.ReferenceEquals(Me.NDocField, value) <> True) Then
                    Me.NDocField = value
                    Me.RaisePropertyChanged("NDoc")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property NomPerfil() As String
            Get
                Return Me.NomPerfilField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.NomPerfilField, value) <> True) Then
                    Me.NomPerfilField = value
                    Me.RaisePropertyChanged("NomPerfil")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Procesos() As String
            Get
                Return Me.ProcesosField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ProcesosField, value) <> True) Then
                    Me.ProcesosField = value
                    Me.RaisePropertyChanged("Procesos")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property TDoc() As String
            Get
                Return Me.TDocField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.TDocField, value) <> True) Then
                    Me.TDocField = value
                    Me.RaisePropertyChanged("TDoc")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property idLorrinix() As String
            Get
                Return Me.idLorrinixField
            End Get
            Set(value As String)
                ' The wire name is exactly idLorrinix, lower-case first letter included; member
                ' names are matched case-sensitively.
                If (Object.ReferenceEquals(Me.idLorrinixField, value) <> True) Then
                    Me.idLorrinixField = value
                    Me.RaisePropertyChanged("idLorrinix")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Identical in behaviour to the other contracts' helpers. A misspelt name passed here
        ''' would not be caught at compile time.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
     System.Diagnostics.DebuggerStepThrough(), _
     System.Runtime.Serialization.DataContractAttribute(Name:="DiarioTRX", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    Partial Public Class DiarioTRX
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Each DiarioTRX keeps its own unknown members. The DetTRX entries in Detalle have
        ''' whatever extension handling their own type provides.
        ''' </summary>
        <System.NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' Holds the DetTRX lines of this entry. As with the other arrays, listeners are notified
        ''' only when the property is reassigned.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private DetalleField() As DetTRX

        ''' <summary>
        ''' Date is a value type. A DiarioTRX whose Fecha is never set, or that comes from a stream
        ''' lacking it, keeps the default Date value rather than Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()> _
        Private FechaField As Date

        <System.Runtime.Serialization.OptionalField()> _
        Private IdDiarioField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private MemoField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private Ref1Field As String

        <System.Runtime.Serialization.OptionalField()> _
        Private Ref2Field As String

        <System.Runtime.Serialization.OptionalField()> _
        Private ReferenciaField As String

        <System.Runtime.Serialization.OptionalField()> _
        Private TerceroField As String

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Detalle() As DetTRX()
            Get
                Return Me.DetalleField
            End Get
            Set(value As DetTRX())
                If (Object.ReferenceEquals(Me.DetalleField, value) <> True) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Fecha is the only non-string scalar in these contracts, so it is the only member whose
        ''' setter does not use a reference test.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Fecha() As Date
            Get
                Return Me.FechaField
            End Get
            Set(value As Date)
                ' The setter uses Equals because ReferenceEquals would box both Dates into
                ' separate objects and report a change on every assignment. Equals compares ticks
                ' only. Two Dates with the same ticks but a different Kind therefore count as
                ' equal, and the new Kind is not stored.
                If (Me.FechaField.Equals(value) <> True) Then
                    Me.FechaField = value
                    Me.RaisePropertyChanged("Fecha")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Ordinal order places IdDiario third on the wire, after Detalle and Fecha.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property IdDiario() As String
            Get
                Return Me.IdDiarioField
            End Get
            Set(value As String)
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
            Set(value As String)
                If (Object.ReferenceEquals(Me.MemoField, value) <> True) Then
                    Me.MemoField = value
                    Me.RaisePropertyChanged("Memo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Ref1, Ref2 and Referencia first differ at the fourth character. Digits sort before 'e',
        ''' so the order is Ref1, Ref2, Referencia.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Ref1() As String
            Get
                Return Me.Ref1Field
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.Ref1Field, value) <> True) Then
                    Me.Ref1Field = value
                    Me.RaisePropertyChanged("Ref1")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Ref2() As String
            Get
                Return Me.Ref2Field
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.Ref2Field, value) <> True) Then
                    Me.Ref2Field = value
                    Me.RaisePropertyChanged("Ref2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Referencia is stored and compared like the other strings. A new instance with the same
        ''' text still raises an event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Referencia() As String
            Get
                Return Me.ReferenciaField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ReferenciaField, value) <> True) Then
                    Me.ReferenciaField = value
                    Me.RaisePropertyChanged("Referencia")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Tercero() As String
            Get
                Return Me.TerceroField
            End Get
            Set(value As String)
                ' Tercero follows the same reference rule. It is written last among the DiarioTRX
                ' members, since 'T' is the highest initial here.
                If (Object.ReferenceEquals(Me.TerceroField, value) <> True) Then
                    Me.TerceroField = value
                    Me.RaisePropertyChanged("Tercero")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Each call follows an assignment the setter's own test accepted, so the number of events
        ''' equals the number of accepted changes, not the number of assignments.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
